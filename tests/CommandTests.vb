Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Xunit

Public Class CommandTests
    ''' <summary>
    ''' Product name, version and company come from the assembly that holds md_Commands, so the
    ''' expected banner follows whatever that assembly declares.
    ''' </summary>
    Private Shared ReadOnly Info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(BribeVo.md_Commands).Assembly)

    ' FLAGSTONE as the host runs it: the plug-in started, then the command typed.
    Private Shared Function RunFlagStone(ByVal version As String) As Session
        Application.SetSystemVariable("ACADVER", version)
        Try
            Return Run("", Sub()
                               ' Initialize runs before the command, as the host does on load, so
                               ' its banner and licence setup come before the FLAGSTONE output.
                               Call New BribeVo.PluginStart().Initialize()
                               BribeVo.md_Commands.command_FlagStone()
                           End Sub)
        Finally
            ' The Finally puts ACADVER back to "24.1s" even if the command throws, so later tests,
            ' which share this state and run one at a time, start from the same release.
            Application.SetSystemVariable("ACADVER", "24.1s")
        End Try
    End Function

    <Fact>
    Public Sub StartUpWritesTheBanner()
        Dim session As Session = Run("", Sub() Call New BribeVo.PluginStart().Initialize())
        ' The expected banner is two table strings around the product name and "v" plus version,
        ' then the company and a line feed; Output must equal it exactly.
        Assert.Equal(StringData.StringTable.GetString40() & Info.ProductName & " v" & Info.Version.ToString & StringData.StringTable.GetString42() & Info.CompanyName & vbLf, session.Output)
        Assert.NotNull(AngleGeometry.LicenseManager.License)
    End Sub

    <Fact>
    Public Sub ReleasesAbove25AreRefusedBeforeTheLicence()
        Dim session As Session = RunFlagStone("25.1s")
        ' For 25.1s exactly one window opens, captioned with the warning text, and the
        ' unlicensed-mode text never appears, so the release check comes before the licence check.
        Assert.Equal({My.Resources.const_Warning_s}, session.Captions)
        Assert.DoesNotContain(My.Resources.str_UnlicensedMode, session.Output)
        ' A release that does not start with a number is refused too.
        Application.SetSystemVariable("ACADVER", "R25.")
        ' ValidCadVersion reads ACADVER itself, so with "R25." it returns False.
        Assert.False(BribeVo.md_Commands.ValidCadVersion(25.0))
        Application.SetSystemVariable("ACADVER", "24.1s")
    End Sub

    <Fact>
    Public Sub WithoutALicenceTheCommandEndsAtTheMessage()
        Dim session As Session = RunFlagStone("25.0s")
        ' With 25.0s the release check passes; a single window captioned with the product name
        ' opens.
        Assert.Equal({Info.ProductName}, session.Captions)
        Assert.EndsWith(My.Resources.str_Complete & My.Resources.str_UnlicensedMode, session.Output)
    End Sub
End Class
