' Stand-in for the licence library the plug-in uses (License / LicenseOptions; not the real
' library): it always answers unlicensed, so it never returns a code the program accepts.

Namespace FENROTOR_World

Public Class LicenseOptions
    Public AppPath As String
    Public iCode As String
    Public ProductName As String
    Public ProductVersion As Version
    Public AcadAppCOM As Object
    Public SpecialKey As String
    Public TrialMode As License.TrialMode
    Public TrialLimit As Integer
End Class

Public Class License
    Public Enum TrialMode
        He_Ras_Trial
    End Enum

    Private Const Unlicensed As String = "UNLICENSED"

    Private Sub New()
    End Sub

    Public Shared Function NewLicense(options As LicenseOptions, activationCode As String) As License
        Return New License()
    End Function

    ''' <summary>Never licensed, whatever is asked.</summary>
    Public Function Licensed(showMessage As Boolean, allowTrial As Boolean, silent As Boolean) As String
        Return Unlicensed
    End Function

    ''' <summary>Refuses every key: there is no licence server here.</summary>
    Public Function EnterActivationKey(key As String, mode As Integer) As String
        Return Unlicensed
    End Function
End Class

End Namespace
