' Stand-in for the FENROTOR_World licence library, which is not to be had here. It keeps the
' options it is given and refuses every check: no key, date or setting makes it pass.
Namespace FENROTOR_World

Public Class LicenseOptions
    Public Property AppPath As String
    Public Property iCode As String
    Public Property ProductName As String
    Public Property ProductVersion As Version
    Public Property AcadAppCOM As Object
    Public Property SpecialKey As String
    Public Property TrialMode As License.TrialMode
    Public Property TrialLimit As Integer
End Class

Public Class License
    Public Enum TrialMode
        DayLimitAutoCountFromInstallation
    End Enum

    Private ReadOnly _options As LicenseOptions

    Private Sub New(ByVal options As LicenseOptions)
        _options = options
    End Sub
    Public Shared Function NewLicense(ByVal options As LicenseOptions, ByVal key As String) As License
        Return New License(options)
    End Function
    ''' <summary>
    ''' Always refuses: returns the refusal text and sets state to 0, no licence and no trial.
    ''' </summary>
    Public Function CheckLicenseOrTrial(ByVal quiet As Boolean, ByRef state As Integer, ByVal flag As Boolean) As String
        state = 0
        Return "No licence or trial of " & _options.ProductName & " is held on this machine."
    End Function
End Class

End Namespace
