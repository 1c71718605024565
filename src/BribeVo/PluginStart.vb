Namespace BribeVo
''' <summary>
''' The host creates this when it loads the plug-in, so the licence exists before FLAGSTONE reads it.
''' </summary>
Public Class PluginStart
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        AngleGeometry.LicenseManager.Startup()
    End Sub
    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub
End Class
End Namespace
