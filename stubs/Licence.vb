' Stand-in for the maker's licence library, which can't be had. It always refuses: whatever it
' is asked, it answers a status other than the licensed one, and no key, setting or date changes
' that.
Namespace FENROTOR_World

    Public Class LicenseOptions
        Public AppPath As String
        Public iCode As String
        Public ProductName As String
        Public ProductVersion As Version
        Public AcadAppCOM As Object
        Public SpecialKey As String
        Public TrialLimit As Integer
        Public TrialMode As License.TrialMode
    End Class

    Public Class License
        Private Const Refused As String = "Not licensed"

        Public Enum TrialMode
            SharedIni
        End Enum

        Public Shared Function NewLicense(options As LicenseOptions, productName As String) As License
            Return New License
        End Function

        Public Function CheckLicenseOrTrial(ParamArray arguments() As Object) As String
            Return Refused
        End Function

        Public Function Licensed(ParamArray arguments() As Object) As String
            Return Refused
        End Function

        Public Function EnterActivationKey(ParamArray arguments() As Object) As String
            Return Refused
        End Function
    End Class
End Namespace
