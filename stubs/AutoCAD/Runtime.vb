' Stand-in for the CAD host's runtime API (Autodesk.AutoCAD.Runtime and .Internal). The host
' program is not to be had here: these are the attribute and interface by which a host finds a
' plug-in's start and commands, and the display calls, which have no display to act on.
Namespace Autodesk.AutoCAD.Runtime

Public Enum CommandFlags
    Modal
End Enum

<AttributeUsage(AttributeTargets.Method)>
Public NotInheritable Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly Property GroupName As String
    Public ReadOnly Property GlobalName As String
    Public ReadOnly Property Flags As CommandFlags
    Public Sub New(ByVal groupName As String, ByVal globalName As String, ByVal flags As CommandFlags)
        Me.GroupName = groupName
        Me.GlobalName = globalName
        Me.Flags = flags
    End Sub
End Class

''' <summary>
''' The host creates the plug-in's class that implements this and calls Initialize when it loads
''' the plug-in, and Terminate when it closes.
''' </summary>
Public Interface IExtensionApplication
    Sub Initialize()
    Sub Terminate()
End Interface

End Namespace

Namespace Autodesk.AutoCAD.Internal

Public NotInheritable Class Utils
    ''' <summary>
    ''' Redraws what changed. The drawing here is not displayed, so there is nothing to redraw.
    ''' </summary>
    Public Shared Sub FlushGraphics()
    End Sub
    ''' <summary>
    ''' Shows or hides the text window. The console here is the text window and always shows.
    ''' </summary>
    Public Shared Sub ShowHideTextWindow(ByVal show As Boolean)
    End Sub
End Class

End Namespace
