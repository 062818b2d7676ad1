' Plain stand-in for SAP Business One's DI API (SAPbobsCOM), a host program that is not rebuilt here:
' only the members that ratesUpdater calls, with no company database behind them.
Namespace SAPbobsCOM

    Public Enum BoDataServerTypes
        dst_MSSQL2005 = 4
    End Enum

    Public Enum BoObjectTypes
        BoRecordset = 300
        BoBridge = 305
    End Enum

    Public Class Company
        Public Server, CompanyDB, UserName, Password, DbUserName, DbPassword As String
        Public DbServerType As BoDataServerTypes
        Public UseTrusted, Connected As Boolean
        Private lastErrorCode As Integer
        Private lastErrorDescription As String

        ''' <summary>
        ''' Opens no connection: returns 0 once Server, CompanyDB and UserName are set, where the DI
        ''' API logs in to the company database with them.
        ''' </summary>
        Public Function Connect() As Integer
            Connected = Not (String.IsNullOrEmpty(Server) OrElse String.IsNullOrEmpty(CompanyDB) OrElse String.IsNullOrEmpty(UserName))
            If Connected Then Return 0
            lastErrorCode = -1
            lastErrorDescription = "Server, CompanyDB and UserName must be set"
            Return lastErrorCode
        End Function

        Public Sub Disconnect()
            Connected = False
        End Sub

        Public ReadOnly Property CompanyName() As String
            Get
                Return CompanyDB
            End Get
        End Property

        Public Function GetLastErrorCode() As Integer
            Return lastErrorCode
        End Function

        Public Function GetLastErrorDescription() As String
            Return lastErrorDescription
        End Function

        Public Function GetBusinessObject(ByVal objectType As BoObjectTypes) As Object
            If objectType = BoObjectTypes.BoBridge Then Return New SBObob()
            Return New Recordset()
        End Function
    End Class

    Public Class Field
        Public Value As Object
    End Class

    ' No database here: every query gives no records.
    Public Class Recordset
        Public ReadOnly Fields As New Dictionary(Of Object, Field)
        Public ReadOnly RecordCount As Integer = 0
        Public ReadOnly EoF As Boolean = True

        Public Sub DoQuery(ByVal queryString As String)
        End Sub

        Public Sub MoveNext()
        End Sub
    End Class

    Public Class SBObob
        Public Function GetCurrencyRate(ByVal currency As String, ByVal rateDate As Date) As Recordset
            Throw New Exception(String.Format("No rate for {0} on {1:yyyy-MM-dd}", currency, rateDate))
        End Function

        ''' <summary>
        ''' Stores nothing, unlike the DI API, which writes the rate to the company.
        ''' </summary>
        Public Sub SetCurrencyRate(ByVal currency As String, ByVal rateDate As Date, ByVal rate As Double, ByVal overwrite As Boolean)
        End Sub
    End Class

End Namespace
