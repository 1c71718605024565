' Stand-in for the CAD host's command line (Autodesk.AutoCAD.EditorInput). The host program is not
' to be had here: prompts are written to the console and answers are read from Console.In, one
' line each.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

Public Enum PromptStatus
    OK
    None
    Cancel
    [Error]
End Enum

Public Class PromptResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property StringResult As String
    Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = Nothing)
        Me.Status = status
        StringResult = text
    End Sub
End Class

Public Class PromptKeywordOptions
    Friend Message As String
    Friend Keywords As String() = {}
    Public Property AppendKeywordsToMessage As Boolean
    Public Property AllowNone As Boolean
    Public Property AllowArbitraryInput As Boolean
    Public Sub New(ByVal message As String)
        Me.Message = message
    End Sub
    ''' <summary>
    ''' globalKeywords lists the keywords separated by spaces.
    ''' </summary>
    Public Sub SetMessageAndKeywords(ByVal messageAndKeywords As String, ByVal globalKeywords As String)
        Message = messageAndKeywords
        Keywords = globalKeywords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Sub
End Class

Public Class PromptSelectionOptions
    Public Property MessageForAdding As String
    Public Property RejectObjectsOnLockedLayers As Boolean
End Class

Public Class SelectionFilter
    Friend ReadOnly Values As TypedValue()
    Public Sub New(ByVal values As TypedValue())
        Me.Values = values
    End Sub
End Class

Public Class SelectionSet
    Private ReadOnly _ids As ObjectId()
    Friend Sub New(ByVal ids As ObjectId())
        _ids = ids
    End Sub
    Public Function GetObjectIds() As ObjectId()
        Return CType(_ids.Clone(), ObjectId())
    End Function
End Class

Public Class PromptSelectionResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property Value As SelectionSet
    Friend Sub New(ByVal status As PromptStatus, ByVal value As SelectionSet)
        Me.Status = status
        Me.Value = value
    End Sub
End Class

Public Class Editor
    Private ReadOnly _database As Database
    Friend Sub New(ByVal database As Database)
        _database = database
    End Sub

    Public Sub WriteMessage(ByVal message As String)
        Console.Write(message)
    End Sub

    ''' <summary>
    ''' An empty line gives None, a keyword or an unambiguous start of one (any case) gives OK with
    ''' that keyword, other text gives OK with the text when arbitrary input is allowed and asks
    ''' again when not. The end of input cancels.
    ''' </summary>
    Public Function GetKeywords(ByVal options As PromptKeywordOptions) As PromptResult
        Dim prompt As String = options.Message
        If options.AppendKeywordsToMessage AndAlso Not prompt.Contains("[") Then prompt &= " [" & String.Join("/", options.Keywords) & "]: "
        Do
            Console.Write(prompt)
            Dim answer As String = Console.In.ReadLine()
            If answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
            answer = answer.Trim()
            If answer = "" Then Return New PromptResult(PromptStatus.None)
            Dim matches As String() = options.Keywords.Where(Function(k) k.StartsWith(answer, StringComparison.OrdinalIgnoreCase)).ToArray()
            Dim exact As String = options.Keywords.FirstOrDefault(Function(k) String.Equals(k, answer, StringComparison.OrdinalIgnoreCase))
            If exact IsNot Nothing Then Return New PromptResult(PromptStatus.OK, exact)
            If matches.Length = 1 Then Return New PromptResult(PromptStatus.OK, matches(0))
            If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, answer)
            Console.WriteLine("Invalid option keyword.")
        Loop
    End Function

    ''' <summary>
    ''' Reads entity handles (hexadecimal, separated by spaces) or ALL, and keeps the entities whose
    ''' DXF name is in the filter's group 0 list. An empty pick or the end of input is not OK.
    ''' </summary>
    Public Function GetSelection(ByVal options As PromptSelectionOptions, ByVal filter As SelectionFilter) As PromptSelectionResult
        Console.Write(options.MessageForAdding)
        Dim answer As String = Console.In.ReadLine()
        If answer Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
        Dim allowed As New List(Of String)
        For Each value As TypedValue In filter.Values
            If value.TypeCode = 0 Then allowed.AddRange(value.Value.ToString().ToUpperInvariant().Split(","c))
        Next
        Dim picked As New List(Of ObjectId)
        Using trans As New Transaction(_database)
            Dim space As BlockTableRecord = trans.GetObject(_database.CurrentSpaceId, OpenMode.ForRead)
            For Each word As String In answer.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' A word that is not a handle parses to 0, the null handle, which no entity has.
                Dim handle As Long
                Long.TryParse(word, Globalization.NumberStyles.HexNumber, Nothing, handle)
                Dim all As Boolean = word.ToUpperInvariant() = "ALL"
                For Each id As ObjectId In space
                    If all OrElse handle = id.Handle Then
                        Dim entity As Entity = trans.GetObject(id, OpenMode.ForRead)
                        If (allowed.Count = 0 OrElse allowed.Contains(entity.DxfName)) AndAlso Not picked.Contains(id) Then picked.Add(id)
                    End If
                Next
            Next
        End Using
        If picked.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
        Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(picked.ToArray()))
    End Function
End Class

End Namespace
