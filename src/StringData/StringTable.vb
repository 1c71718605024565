' The program hides these strings from a reader, and their text is not here. Each entry returns a
' marker that names it, distinct and not empty, in place of its text. No text is guessed or decoded.
Namespace StringData
''' <summary>
''' Every member is Shared and takes no argument, so callers read a text as StringTable.GetStringN()
''' without an instance. Friend keeps them within this assembly.
''' </summary>
Friend NotInheritable Class StringTable
    Public Shared Function GetString12() As String
        ' The marker is the function's own name in square brackets, so repeated calls return equal
        ' text and no two functions return the same marker. GetString12 always gives
        ' "[GetString12]".
        Return "[GetString12]"
    End Function
    Public Shared Function GetString13() As String
        Return "[GetString13]"
    End Function
    Public Shared Function GetString14() As String
        Return "[GetString14]"
    End Function
    Public Shared Function GetString15() As String
        Return "[GetString15]"
    End Function
    Public Shared Function GetString16() As String
        Return "[GetString16]"
    End Function
    Public Shared Function GetString17() As String
        Return "[GetString17]"
    End Function
    Public Shared Function GetString18() As String
        Return "[GetString18]"
    End Function
    Public Shared Function GetString19() As String
        Return "[GetString19]"
    End Function
    Public Shared Function GetString20() As String
        Return "[GetString20]"
    End Function
    Public Shared Function GetString21() As String
        Return "[GetString21]"
    End Function
    Public Shared Function GetString22() As String
        Return "[GetString22]"
    End Function
    Public Shared Function GetString23() As String
        Return "[GetString23]"
    End Function
    Public Shared Function GetString24() As String
        Return "[GetString24]"
    End Function
    Public Shared Function GetString25() As String
        Return "[GetString25]"
    End Function
    Public Shared Function GetString26() As String
        Return "[GetString26]"
    End Function
    Public Shared Function GetString27() As String
        Return "[GetString27]"
    End Function
    Public Shared Function GetString28() As String
        Return "[GetString28]"
    End Function
    Public Shared Function GetString29() As String
        Return "[GetString29]"
    End Function
    Public Shared Function GetString30() As String
        Return "[GetString30]"
    End Function
    Public Shared Function GetString31() As String
        Return "[GetString31]"
    End Function
    Public Shared Function GetString32() As String
        Return "[GetString32]"
    End Function
    Public Shared Function GetString33() As String
        Return "[GetString33]"
    End Function
    Public Shared Function GetString34() As String
        Return "[GetString34]"
    End Function
    Public Shared Function GetString35() As String
        Return "[GetString35]"
    End Function
    Public Shared Function GetString36() As String
        Return "[GetString36]"
    End Function
    Public Shared Function GetString37() As String
        Return "[GetString37]"
    End Function
    Public Shared Function GetString39() As String
        Return "[GetString39]"
    End Function
    Public Shared Function GetString40() As String
        Return "[GetString40]"
    End Function
    Public Shared Function GetString42() As String
        Return "[GetString42]"
    End Function
    Public Shared Function GetString44() As String
        Return "[GetString44]"
    End Function
End Class
End Namespace
