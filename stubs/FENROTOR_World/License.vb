' Stand-in for the FENROTOR_World licence library, whose licence server is not to be had here. It
' always refuses: Licensed and TrialOK answer a refusal whatever the key, options or date.
Namespace FENROTOR_World
    Public Class LicenseOptions
        Public Property ProductName As String
        Public Property ProductVersion As Version
        Public Property iCode As String
        Public Property AppPath As String
        Public Property SpecialKey As String
        Public Property TrialMode As License.TrialMode
        Public Property TrialLimit As Integer
    End Class

    Public Class License
        Public Enum TrialMode
            Day
        End Enum

        Private Const Refused As String = "Refused"

        Public Shared Function NewLicense(ByVal options As LicenseOptions, ByVal key As String) As License
            Return New License()
        End Function

        Public Function Licensed(ByVal showDialog As Boolean, ByVal silent As Boolean, ByVal online As Boolean) As String
            Return Refused
        End Function

        Public Function TrialOK(ByVal days As Integer, ByVal showDialog As Boolean) As String
            Return Refused
        End Function
    End Class
End Namespace
