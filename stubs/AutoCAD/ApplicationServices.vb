' Stand-in for the CAD host's application (Autodesk.AutoCAD.ApplicationServices and its Core
' namespace). The host program is not to be had here: it has one document with an editor on the
' console and an in-memory drawing, a table of system variables, and no COM application object.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

Public Class Document
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Editor As Editor
    Friend Sub New()
        Database = New Database()
        Editor = New Editor(Database)
    End Sub
End Class

Public Class DocumentCollection
    Public ReadOnly Property MdiActiveDocument As New Document()
End Class

Public NotInheritable Class Application
    Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
    ''' <summary>
    ''' The host's COM application object. There is no COM here, so there is none.
    ''' </summary>
    Public Shared ReadOnly Property AcadApplication As Object
        Get
            Return Nothing
        End Get
    End Property
    Public Shared Sub ShowModelessDialog(ByVal form As System.Windows.Forms.Form)
        form.Show()
    End Sub
End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

Public NotInheritable Class Application
    Private Shared ReadOnly _variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"ACADVER", "24.1s"}}
    ''' <summary>
    ''' Nothing for a variable this host does not know.
    ''' </summary>
    Public Shared Function GetSystemVariable(ByVal name As String) As Object
        Dim value As Object = Nothing
        _variables.TryGetValue(name, value)
        Return value
    End Function
    Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
        _variables(name) = value
    End Sub
End Class

End Namespace
