' Stand-in for the JTBW_AutoCAD helper library, which is not to be had here: shortcuts to the
' active document, its editor and drawing, and to the current space through a transaction.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace JTBW_AutoCAD

Public Module Commons1
    ''' <summary>
    ''' The default of an optional text: callers compare an argument or a report with it.
    ''' </summary>
    Public Const str_GetString_defaultFlag As String = ""

    ''' <summary>
    ''' The real library unlocks itself with the key. This stand-in has nothing to unlock.
    ''' </summary>
    Public Sub Activate(ByVal key As String)
    End Sub
    Public Function ThisDocument() As Document
        Return Application.DocumentManager.MdiActiveDocument
    End Function
    Public Function ThisEditor() As Editor
        Return ThisDocument().Editor
    End Function
    Public Function ThisDatabase() As Database
        Return ThisDocument().Database
    End Function
    ''' <summary>
    ''' Starts a transaction on the given drawing, or on the active one for Nothing.
    ''' </summary>
    Public Function NewTrans(ByVal database As Database) As Transaction
        Return New Transaction(If(database, ThisDatabase()))
    End Function
End Module

Public Class AcadDrawing
    Private ReadOnly _database As Database
    Private ReadOnly _transaction As Transaction
    Public Sub New(ByVal database As Database, ByVal transaction As Transaction)
        _database = database
        _transaction = transaction
    End Sub
    Public Function CurSpace(ByVal mode As OpenMode) As BlockTableRecord
        Return _transaction.GetObject(_database.CurrentSpaceId, mode)
    End Function
End Class

End Namespace
