' Stand-in for the maker's licence server client (ONC.applicationLicense). There is no licence server here:
' it always refuses, so the status stays notExist whatever it is asked.
Namespace ONC

    Public Class applicationLicense

        Public Enum statusEnum
            notExist
            expired
        End Enum

        Public status As statusEnum
        Public expirationDate As Date

        Public Sub New(ByVal status As statusEnum)
            Me.status = status
        End Sub

        Public Sub getLicenseFromServer(ByVal applicationName As String, ByVal server As String, ByVal companyDB As String, ByVal companyName As String, ByVal options As Object)
            status = statusEnum.notExist
        End Sub

    End Class

End Namespace
