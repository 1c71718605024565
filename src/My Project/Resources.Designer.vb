' The plug-in's strings, read from My Project/Resources.resx.
Namespace My.Resources
Friend Module Resources
    Private _resourceManager As Global.System.Resources.ResourceManager
    Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
        Get
            If _resourceManager Is Nothing Then _resourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
            Return _resourceManager
        End Get
    End Property
    Friend ReadOnly Property const_Warning_s As String
        Get
            Return ResourceManager.GetString("const_Warning_s")
        End Get
    End Property
    Friend ReadOnly Property msg_CadVersionNotSupported As String
        Get
            Return ResourceManager.GetString("msg_CadVersionNotSupported")
        End Get
    End Property
    Friend ReadOnly Property str_AnyOutputX1 As String
        Get
            Return ResourceManager.GetString("str_AnyOutputX1")
        End Get
    End Property
    Friend ReadOnly Property str_AnyOutputX2 As String
        Get
            Return ResourceManager.GetString("str_AnyOutputX2")
        End Get
    End Property
    Friend ReadOnly Property str_AvailFlagStoneSizes As String
        Get
            Return ResourceManager.GetString("str_AvailFlagStoneSizes")
        End Get
    End Property
    Friend ReadOnly Property str_CalcNeeded_Colon As String
        Get
            Return ResourceManager.GetString("str_CalcNeeded_Colon")
        End Get
    End Property
    Friend ReadOnly Property str_Cancel As String
        Get
            Return ResourceManager.GetString("str_Cancel")
        End Get
    End Property
    Friend ReadOnly Property str_CheckPolyExtent As String
        Get
            Return ResourceManager.GetString("str_CheckPolyExtent")
        End Get
    End Property
    Friend ReadOnly Property str_Complete As String
        Get
            Return ResourceManager.GetString("str_Complete")
        End Get
    End Property
    Friend ReadOnly Property str_countKind As String
        Get
            Return ResourceManager.GetString("str_countKind")
        End Get
    End Property
    Friend ReadOnly Property str_iCode As String
        Get
            Return ResourceManager.GetString("str_iCode")
        End Get
    End Property
    Friend ReadOnly Property str_KeywordPromptMsg As String
        Get
            Return ResourceManager.GetString("str_KeywordPromptMsg")
        End Get
    End Property
    Friend ReadOnly Property str_licKey As String
        Get
            Return ResourceManager.GetString("str_licKey")
        End Get
    End Property
    Friend ReadOnly Property str_nothing2 As String
        Get
            Return ResourceManager.GetString("str_nothing2")
        End Get
    End Property
    Friend ReadOnly Property str_OK As String
        Get
            Return ResourceManager.GetString("str_OK")
        End Get
    End Property
    Friend ReadOnly Property str_PleaseAlsoWriteBack As String
        Get
            Return ResourceManager.GetString("str_PleaseAlsoWriteBack")
        End Get
    End Property
    Friend ReadOnly Property str_PrintTileContrac As String
        Get
            Return ResourceManager.GetString("str_PrintTileContrac")
        End Get
    End Property
    Friend ReadOnly Property str_SelectClosedPoly As String
        Get
            Return ResourceManager.GetString("str_SelectClosedPoly")
        End Get
    End Property
    Friend ReadOnly Property str_SelectFlagStoneAvail As String
        Get
            Return ResourceManager.GetString("str_SelectFlagStoneAvail")
        End Get
    End Property
    Friend ReadOnly Property str_StandardTileContrac As String
        Get
            Return ResourceManager.GetString("str_StandardTileContrac")
        End Get
    End Property
    Friend ReadOnly Property str_StandardTileContrac_NoWay As String
        Get
            Return ResourceManager.GetString("str_StandardTileContrac_NoWay")
        End Get
    End Property
    Friend ReadOnly Property str_TileExec As String
        Get
            Return ResourceManager.GetString("str_TileExec")
        End Get
    End Property
    Friend ReadOnly Property str_UnlicensedMode As String
        Get
            Return ResourceManager.GetString("str_UnlicensedMode")
        End Get
    End Property
    Friend ReadOnly Property str_Yes As String
        Get
            Return ResourceManager.GetString("str_Yes")
        End Get
    End Property
End Module
End Namespace
