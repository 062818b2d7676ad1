Imports ONC
Imports System.Text.RegularExpressions
Imports System.Xml
Imports SAPbobsCOM
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO
Imports Microsoft.Win32


Public Class ratesUpdater

    ''' <summary>
    ''' Application name passed to the license lookup in updateAllRates.
    ''' </summary>
    Private Const applicationName As String = "rateClick"
    ''' <summary>
    ''' Path under HKEY_LOCAL_MACHINE that loadConfigurations reads; if the key is missing, loading
    ''' throws.
    ''' </summary>
    Private Const registry_main As String = "Software\brameVik\rateClick"
    ''' <summary>
    ''' Each subkey under this one is named after a company database, and that name becomes the key
    ''' in the companies dictionary.
    ''' </summary>
    Private Const registry_companiesSubKey As String = "Companies\"


#Region "Properties"

    ''' <summary>
    ''' Filled from the RunTime registry value in "hour:minute" form; defaults of 1 and 0 stay when
    ''' the value is absent or a part is not numeric.
    ''' </summary>
    Public runHour As Integer = 1
    Public runMinute As Integer = 0
    ''' <summary>
    ''' Used when Get_Rate returns an error: copyFromYesterday reuses the rate the company already
    ''' holds for the previous day.
    ''' </summary>
    Public noRateAction As Integer = noRateActionEnum.copyFromYesterday
    ''' <summary>
    ''' With doNothing, currencies that already have a rate for today are skipped; with overWrite,
    ''' the rate is always fetched and written with the overwrite flag set to True.
    ''' </summary>
    Public rateExistsAction As Integer = rateExistsEnum.doNothing
    ''' <summary>
    ''' Holds a rateSourceEnum value. For the bank sources, the numeric value also serves as a
    ''' column index into the page (see Get_Rate).
    ''' </summary>
    Public rateSource As Integer = rateSourceEnum.bankOfIsrael
    ''' <summary>
    ''' Applied only to fetched rates, before the multiplier. Constant rates are never rounded.
    ''' </summary>
    Public roundRates As Boolean = False
    Public roundType As Integer = roundTypeEnum.up
    Public roundDigits As Integer = 0

    ''' <summary>
    ''' Database connection settings shared by every company. loadConfigurations reads them as
    ''' required registry values.
    ''' </summary>
    Public server As String = Nothing
    Public useTrusted As Boolean = True
    Public dbUserName As String = Nothing
    Public dbPassword As String = Nothing
    Public dbServerType As Integer = BoDataServerTypes.dst_MSSQL2005

    ''' <summary>
    ''' Keyed by company database name. loadConfigurations assigns by key, so calling it again
    ''' replaces existing entries instead of adding duplicates.
    ''' </summary>
    Public companies As New Dictionary(Of String, companyConfiguration)

    ''' <summary>
    ''' Not read from the registry here. With throwExceptions, the first failing currency aborts its
    ''' company and also stops the companies that come after it.
    ''' </summary>
    Public exceptionHandling As Integer = exceptionHandlingEnum.throwExceptions
    ''' <summary>
    ''' Not read from the registry here. Some Log calls check this flag and others do not (see Log).
    ''' </summary>
    Public logOption As Integer = logOptionEnum.disabled
    ''' <summary>
    ''' Not read from the registry here. While it is Nothing, Log writes nothing at all.
    ''' </summary>
    Public logFileName As String = Nothing
    Private _configutaionLoadad As Boolean = False
    ''' <summary>
    ''' True only after loadConfigurations has run to its end without throwing.
    ''' </summary>
    Public ReadOnly Property configurationLoaded() As Boolean
        Get
            Return _configutaionLoadad
        End Get
    End Property

#End Region

#Region "Structures"

    Public Enum exceptionHandlingEnum
        throwExceptions
        ignoreExceptions
    End Enum

    Public Enum logOptionEnum
        disabled
        enabled
    End Enum

    Public Enum logTypeEnum
        ltSuccess
        ltFail
        ltInfo
        ltException
    End Enum

    Public Enum noRateActionEnum
        doNothing
        copyFromYesterday
    End Enum

    Public Enum rateExistsEnum
        doNothing
        overWrite
    End Enum


    ''' <summary>
    ''' Values are compared numerically. The bank entries run from 1 to 5 and are reused directly as
    ''' the position of the rate column counted from the left.
    ''' </summary>
    Public Enum rateSourceEnum
        bankOfIsrael
        bankLeumi_tradeRate
        bankLeumi_chequesPurchaseRate
        bankLeumi_chequesSaleRate
        bankLeumi_cashPurchaseRate
        bankLeumi_cashSaleRate
        imf
    End Enum

    ''' <summary>
    ''' Selects the Ceiling, Floor or Math.Round path in updateAllRates. Any other stored number
    ''' makes that currency fail with a rounding error.
    ''' </summary>
    Public Enum roundTypeEnum
        up
        down
        mathematicvally
    End Enum

    ''' <summary>
    ''' Appends one timestamped, labelled line to logFileName. Callers that check logOption first
    ''' log only when it is enabled; direct calls, such as those in the rate fetchers, write
    ''' whenever logFileName is set.
    ''' </summary>
    Private Sub Log(ByVal message As String, ByVal logType As logTypeEnum)


        ' Leaving the file name unset turns every call into a no-op.
        If logFileName Is Nothing Then Exit Sub
        Dim fileOutput As String

        fileOutput = Now.ToString("yyyy-MM-dd HH:mm:ss")

        Select Case logType
            Case ratesUpdater.logTypeEnum.ltFail
                fileOutput = fileOutput & " Failure  : " & message

            Case ratesUpdater.logTypeEnum.ltInfo
                fileOutput = fileOutput & " Info     : " & message

            Case ratesUpdater.logTypeEnum.ltSuccess
                fileOutput = fileOutput & " Success  : " & message

            Case ratesUpdater.logTypeEnum.ltException
                fileOutput = fileOutput & " Exception: " & message
            ' An unknown log type leaves only the timestamp, so the message itself is dropped from
            ' the line.
            Case Else

                Exit Select
        End Select

        fileOutput = fileOutput & vbCrLf

        ' AppendAllText creates the file if needed and opens and closes it on every call, so no
        ' handle is held between entries.
        System.IO.File.AppendAllText(logFileName, fileOutput)

    End Sub

    ''' <summary>
    ''' Reads global options, SQL connection settings and per-company logins from the registry into
    ''' the public fields. It must run before updateAllRatesInAllCompanies, which only iterates the
    ''' companies dictionary filled here.
    ''' </summary>
    Public Sub loadConfigurations()

        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(registry_main, False)

        ' OpenSubKey returns Nothing when the key does not exist, so a missing setup is reported
        ' here instead of failing later.
        If regKey Is Nothing Then
            Throw New Exception("Corrupt Settings. Please run the configuration tool")
        End If

        ' "02:30" splits into {"02","30"}, giving runHour 2 and runMinute 30. The value must
        ' contain a colon, because the second element is indexed without a check.
        If Not regKey.GetValue("RunTime") Is Nothing Then
            Dim runTime As String = regKey.GetValue("RunTime").ToString()
            Dim timeComponents As String() = runTime.Split(New Char() {":"c})

            If IsNumeric(timeComponents(0)) Then runHour = CInt(timeComponents(0))
            If IsNumeric(timeComponents(1)) Then runMinute = CInt(timeComponents(1))
        End If

        ' These optional values keep their field defaults when absent. When present, they are
        ' converted with CInt, so non-numeric text throws.
        If Not regKey.GetValue("NoRateAction") Is Nothing Then noRateAction = CInt(regKey.GetValue("NoRateAction"))
        If Not regKey.GetValue("RateExistsAction") Is Nothing Then rateExistsAction = CInt(regKey.GetValue("RateExistsAction"))
        If Not regKey.GetValue("ILSRateSource") Is Nothing Then rateSource = CInt(regKey.GetValue("ILSRateSource"))
        ' Only a stored 1 turns rounding on; any other number leaves it off.
        If Not regKey.GetValue("roundExists") Is Nothing Then roundRates = CInt(regKey.GetValue("roundExists")) = 1
        If Not regKey.GetValue("roundType") Is Nothing Then roundType = CInt(regKey.GetValue("roundType"))
        If Not regKey.GetValue("roundDigits") Is Nothing Then roundDigits = CInt(regKey.GetValue("roundDigits"))

        ' Unlike the options above, these values are read without a Nothing check, so each must
        ' exist or ToString throws.
        server = regKey.GetValue("SQLServer").ToString()
        useTrusted = regKey.GetValue("SQLUseTrusted").ToString() = "1"
        dbUserName = regKey.GetValue("SQLUserName").ToString()
        dbPassword = regKey.GetValue("SQLPassword").ToString()
        dbServerType = CInt(regKey.GetValue("SQLServerType"))


        ' The Companies subkey must exist; a Nothing result fails on the GetSubKeyNames call. Each
        ' child key must hold UserName, Password and LocalCurr.
        Dim submKey As RegistryKey = Registry.LocalMachine.OpenSubKey(registry_main & "\" & registry_companiesSubKey, False)

        Dim subKeyNames As String() = submKey.GetSubKeyNames()

        For Each subKeyName As String In subKeyNames

            Dim companyRegKey As RegistryKey = submKey.OpenSubKey(subKeyName, False)

            Dim companyConfig As New rateClick.ratesUpdater.companyConfiguration()

            companyConfig.userName = companyRegKey.GetValue("UserName").ToString()
            companyConfig.password = companyRegKey.GetValue("Password").ToString()
            companyConfig.localCurrency = companyRegKey.GetValue("LocalCurr").ToString()

            ' Assigning through Item adds the company or replaces an existing entry with the same
            ' database name.
            companies.Item(subKeyName) = companyConfig
            companyRegKey.Close()
        Next
        submKey.Close()

        regKey.Close()

        ' Set last, so the flag stays False if any read above throws.
        _configutaionLoadad = True

    End Sub

    ''' <summary>
    ''' Central error policy: the message is logged when logging is enabled, then either rethrown or
    ''' swallowed, depending on exceptionHandling.
    ''' </summary>
    Private Sub handleException(ByRef ex As Exception)
        If logOption = logOptionEnum.enabled Then Log(ex.Message, logTypeEnum.ltException)
        If exceptionHandling = ratesUpdater.exceptionHandlingEnum.throwExceptions Then Throw ex
    End Sub

    ''' <summary>
    ''' Updates companies one after another in dictionary order. A rethrown error from one company
    ''' ends the loop, and the error is logged and handled a second time here.
    ''' </summary>
    Public Sub updateAllRatesInAllCompanies()
        Try
            For Each db As String In companies.Keys
                updateAllRates(db)
            Next
        Catch ex As Exception
            handleException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a DI API session for one company, checks the application license, then walks the
    ''' currency table: it skips or fetches each rate, derives the value to store, and writes it for
    ''' today. Every COM object and the connection are released in the outer Finally.
    ''' </summary>
    Private Sub updateAllRates(ByVal companyDB As String)

        ' ================================================================================================================================ '
        ' Declare variables                                                                                                                '
        ' ================================================================================================================================ '
        Dim SBOCompany As SAPbobsCOM.Company = Nothing
        ' The indexer throws if companyDB is not a key loaded by loadConfigurations.
        Dim SBOCompanyConfiguration As companyConfiguration = Me.companies(companyDB)
        Dim SBOObob As SAPbobsCOM.SBObob = Nothing
        Dim RSQueryResults As SAPbobsCOM.Recordset = Nothing
        Dim RSsetRateQuery As SAPbobsCOM.Recordset = Nothing

        Try
            ' ================================================================================================================================ '
            ' Connect to DI API                                                                                                                '
            ' ================================================================================================================================ '
            SBOCompany = New SAPbobsCOM.Company()
            SBOCompany.Server = server
            SBOCompany.DbServerType = dbServerType

            ' Trusted mode uses the process's Windows identity; otherwise the stored SQL
            ' credentials are sent.
            If useTrusted = True Then
                ' If connection was set to work with "Windows NT"
                SBOCompany.UseTrusted = True
            Else
                ' If connection was set to work with "Standard"
                SBOCompany.DbUserName = dbUserName
                SBOCompany.DbPassword = dbPassword
            End If

            SBOCompany.CompanyDB = companyDB
            SBOCompany.UserName = SBOCompanyConfiguration.userName
            SBOCompany.Password = SBOCompanyConfiguration.password
            ' Connect returns 0 on success. Any other code is turned into an exception carrying
            ' the DI error, with both passwords masked.
            If SBOCompany.Connect() <> 0 Then
                Throw New Exception(String.Format("Connection Failed ({0}: {1}): Server: {2}, DbServerType: {3}, DbUserName: {4}, SQLPassword: {5}, Company: {6}, UserName: {7}, Password: {8}, ", _
                                                  SBOCompany.GetLastErrorCode(), SBOCompany.GetLastErrorDescription(), server, dbServerType, dbUserName, "********", companyDB, SBOCompanyConfiguration.userName, "********"))
            End If

            If logOption = logOptionEnum.enabled Then Log(String.Format("Login to {0} Successful.", companyDB), logTypeEnum.ltSuccess)

            Dim lic As New ONC.applicationLicense(ONC.applicationLicense.statusEnum.notExist)

            ' Only the expired and notExist statuses stop the run below; any other status lets the
            ' update proceed.
            lic.getLicenseFromServer(ratesUpdater.applicationName, server, companyDB, SBOCompany.CompanyName, Nothing)

            ' Check app license
            If lic.status = ONC.applicationLicense.statusEnum.expired Then Throw New Exception(String.Format("Application license for {0}: {1} expired on {2:yyyyMMdd}", server, companyDB, lic.expirationDate))
            If lic.status = ONC.applicationLicense.statusEnum.notExist Then Throw New Exception(String.Format("Application license for {0}: {1} does not exist", server, companyDB))

            RSQueryResults = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SBOObob = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

            ' ================================================================================================================================ '
            ' Get currencies with correct ISO code                                                                                             '
            ' ================================================================================================================================ '
            Dim currenciesWithISOcode As String = "Select Code, U_ISOCode, U_Mult, U_Const From [@ONC_RATE_CURRENCIES] Where (U_ISOCode <> '' and U_ISOCode <> '-') or isnull(U_Const, 0) <> 0 "
            Dim SBOCurrencyCode As String
            Dim ISOCurrencyCode As String
            Dim currencyMultiplier As String
            Dim currencyConstant As String
            Dim rate As Double


            ' Selects currencies that have a usable ISO code, meaning one that is neither empty
            ' nor "-", or a nonzero constant. A currency with only a constant is therefore
            ' included even without an ISO code.
            RSQueryResults.DoQuery(currenciesWithISOcode)
            Dim totalCurrenciesToUpdate As Integer = RSQueryResults.RecordCount
            Dim totalCurrenciesTried As Integer = 0
            Dim successfulUpdates As Integer = 0

            ' Each currency runs in its own Try, so with ignoreExceptions one failure is logged
            ' and the loop moves on to the next row.
            Do While Not RSQueryResults.EoF
                Try
                    SBOCurrencyCode = RSQueryResults.Fields.Item("Code").Value.ToString().Trim()
                    ISOCurrencyCode = RSQueryResults.Fields.Item("U_ISOCode").Value.ToString().Trim()
                    currencyMultiplier = RSQueryResults.Fields.Item("U_Mult").Value.ToString().Trim()
                    currencyConstant = RSQueryResults.Fields.Item("U_Const").Value.ToString().Trim()

                    ' Check is rate exist
                    If rateExistsAction = rateExistsEnum.doNothing Then
                        ' GetCurrencyRate throws when the company has no rate for the date, so a
                        ' normal return means a rate exists and the currency is skipped. The empty
                        ' Catch is the path that continues to fetching.
                        Try
                            RSsetRateQuery = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Marshal.ReleaseComObject(RSsetRateQuery)
                            RSsetRateQuery = Nothing
                            RSsetRateQuery = SBOObob.GetCurrencyRate(SBOCurrencyCode, Now)
                            If logOption = logOptionEnum.enabled Then Log(String.Format("Skipping updating of rate for currency {0}, since rate already exists ({1}).", SBOCurrencyCode, RSsetRateQuery.Fields.Item(0).Value), logTypeEnum.ltInfo)
                            ' Continue Do still runs the inner Finally, which releases the
                            ' recordset, and the outer Finally, which calls MoveNext. Skipped
                            ' currencies are not counted in totalCurrenciesTried.
                            Continue Do
                        Catch ex As Exception
                            ' No rate exists, so update it
                        Finally
                            ' Releasing the COM recordset right away, followed by GC.Collect,
                            ' keeps DI objects from piling up across loop iterations.
                            If Not RSsetRateQuery Is Nothing Then
                                Marshal.ReleaseComObject(RSsetRateQuery)
                                RSsetRateQuery = Nothing
                                GC.Collect()
                            End If
                        End Try
                    End If

                    ' Counts only currencies that reached the fetch stage, so the summary line can
                    ' differ from RecordCount.
                    totalCurrenciesTried += 1
                    rate = 0
                    Dim errorGettingrate As String = Nothing
                    ' A nonzero constant replaces any lookup; rounding and the multiplier are not
                    ' applied to it. For example, U_Const 3.5 stores exactly 3.5.
                    If IsNumeric(currencyConstant) AndAlso CType(currencyConstant, Double) <> 0 Then

                        ' Should this currency be linked to another one by constant?
                        rate = CType(currencyConstant, Double)

                    Else

                        ' Get rate                   
                        errorGettingrate = Get_Rate(SBOCompanyConfiguration.localCurrency, SBOCurrencyCode, ISOCurrencyCode, Now(), rate)
                        ' Trimmed to five decimals before any configured rounding. For example,
                        ' 3.7123456 becomes 3.71235.
                        rate = Math.Round(rate, 5)
                        Log(String.Format("Got rate: {0}", rate), logTypeEnum.ltInfo)

                        If errorGettingrate Is Nothing Then

                            ' Round rate if we were commanded to
                            If roundRates Then

                                ' Example with roundDigits 2: factor is 100, so 3.71234 rounds up
                                ' to 3.72, down to 3.71, and mathematically to 3.71.
                                Dim ratedRounded As Double = 0
                                Dim factor As Double = Math.Pow(10, roundDigits)

                                If roundType = roundTypeEnum.up Then
                                    ratedRounded = Math.Ceiling(rate * factor) / factor
                                ElseIf roundType = roundTypeEnum.down Then
                                    ratedRounded = Math.Floor(rate * factor) / factor
                                ElseIf roundType = roundTypeEnum.mathematicvally Then
                                    ratedRounded = Math.Round(rate, roundDigits)
                                Else
                                    Throw New Exception("Rounding error, please run setup")
                                End If

                                Log(String.Format("Rounded rate {0} to {1}", rate, ratedRounded), logTypeEnum.ltInfo)

                                rate = ratedRounded

                            End If

                            'Multiply rate if needed
                            If IsNumeric(currencyMultiplier) AndAlso CType(currencyMultiplier, Double) <> 0 Then
                                ' Applied after rounding. For example, rate 3.72 with U_Mult 100
                                ' stores 372. A zero or non-numeric multiplier is ignored.
                                Dim multiplier As Double = CType(currencyMultiplier, Double)

                                Dim ratedmultiplied As Double = rate * multiplier

                                Log(String.Format("Multiplied rate {0} to {1}", rate, ratedmultiplied), logTypeEnum.ltInfo)
                                rate = ratedmultiplied
                            End If
                        Else

                            If logOption = logOptionEnum.enabled Then Log(errorGettingrate, logTypeEnum.ltFail)

                            ' This lookup has no Catch. If yesterday has no rate, the exception
                            ' goes to the per-currency handler and nothing is written.
                            If noRateAction = noRateActionEnum.copyFromYesterday Then
                                Try
                                    RSsetRateQuery = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Marshal.ReleaseComObject(RSsetRateQuery)
                                    RSsetRateQuery = Nothing
                                    RSsetRateQuery = SBOObob.GetCurrencyRate(SBOCurrencyCode, Now.AddDays(-1))

                                    ' Field 0 of the returned recordset holds the stored rate for
                                    ' the previous day.
                                    rate = RSsetRateQuery.Fields.Item(0).Value

                                Finally
                                    If Not RSsetRateQuery Is Nothing Then
                                        Marshal.ReleaseComObject(RSsetRateQuery)
                                        RSsetRateQuery = Nothing
                                        GC.Collect()
                                    End If
                                End Try
                            End If
                        End If
                    End If

                    ' A zero rate would mean nothing was obtained from any path, so the currency
                    ' fails instead of storing zero.
                    If rate = 0 Then
                        Throw New Exception(String.Format("No exchange rate to be updated for currency {0}", SBOCurrencyCode))
                    End If

                    ' Set the rate

                    If rateExistsAction = rateExistsEnum.overWrite Then
                        ' The rate is always written for today's date, and the fourth argument is
                        ' True only when the overwrite option is chosen.
                        SBOObob.SetCurrencyRate(SBOCurrencyCode, Now, rate, True)
                    Else
                        SBOObob.SetCurrencyRate(SBOCurrencyCode, Now, rate, False)
                    End If


                    ' Reached only when SetCurrencyRate returned without throwing.
                    successfulUpdates = successfulUpdates + 1

                    If logOption = logOptionEnum.enabled Then Log(String.Format("Updated exchange rate for {0} ({1})", SBOCurrencyCode, rate), logTypeEnum.ltSuccess)

                Catch ex As Exception
                    handleException(ex)

                Finally
                    ' MoveNext sits in Finally so the recordset advances after success, skip or
                    ' failure alike, and the loop cannot spin on one row.
                    RSQueryResults.MoveNext()
                End Try
            Loop

            ' Example summary: "Found 5 ... 3 are to be updated, 2 successfully updated" means two
            ' currencies were skipped as already rated and one failed.
            If logOption = logOptionEnum.enabled Then Log(String.Format("Found {0} currencies in the company, {1} are to be updated, {2} successfully updated.", totalCurrenciesToUpdate, totalCurrenciesTried, successfulUpdates), logTypeEnum.ltInfo)
        Finally
            ' ================================================================================================================================ '
            ' End! Release COM objects                                                                                                         '
            ' ================================================================================================================================ '
            If Not RSQueryResults Is Nothing Then
                ' Cleanup runs even when Connect or the license check threw, so every object is
                ' tested for Nothing first.
                Marshal.ReleaseComObject(RSQueryResults)
                RSQueryResults = Nothing
            End If

            If (Not SBOObob Is Nothing) Then
                Marshal.ReleaseComObject(SBOObob)
                SBOObob = Nothing
            End If

            ' Disconnect is called only on a live session; Connected is False when Connect failed.
            If Not SBOCompany Is Nothing AndAlso SBOCompany.Connected Then
                SBOCompany.Disconnect()
            End If
            SBOCompany = Nothing
            GC.Collect()

        End Try

    End Sub

    ''' <summary>
    ''' Fetches the rate of ISOCode expressed against the local currency ISOBaseCode into the ByRef
    ''' rate. It returns Nothing on success or the exception message on failure, so callers test the
    ''' return value rather than catching.
    ''' </summary>
    Function Get_Rate(ByVal ISOBaseCode As String, ByVal SBOCode As String, ByVal ISOCode As String, ByVal valueDate As DateTime, ByRef rate As Double) As String

        Get_Rate = Nothing

        Try

            If rateSource = rateSourceEnum.imf Then

                ' The IMF path is taken before the local-currency switch and uses the previous
                ' day. The result is the ratio of the two IMF values; for example, 1.2 for the
                ' currency over 4.8 for the base gives 0.25.
                Dim baseRate As Double = getRateFromIMF(ISOBaseCode, valueDate.AddDays(-1))
                rate = getRateFromIMF(ISOCode, valueDate.AddDays(-1)) / baseRate

                Log(String.Format("{0}/{1} rate, for {2:yyyy-MM-dd}, is {3}", ISOBaseCode, ISOCode, valueDate.AddDays(-1), rate), logTypeEnum.ltSuccess)

                Return Nothing

            End If

            ' Only a local currency of ILS uses the Israeli bank sources. Every other local
            ' currency goes through the euro reference rates.
            Select Case ISOBaseCode
                Case "ILS"

                    ' If the questionned local currency is ILS,
                    ' This is an ILS currency, so retrieve the rate 
                    ' from the Israeli Banks (hard coded)

                    If rateSource = rateSourceEnum.bankOfIsrael Then

                        ' Currencies outside the code table return Nothing and fail here with the
                        ' resource message.
                        Dim IlsCurrencyCode As String = GetIsraeliBankCurrencyCode(ISOCode)

                        If IlsCurrencyCode Is Nothing Then Throw New Exception(String.Format(My.Resources.exBankCodeNotFound, ISOCode))

                        If logOption = logOptionEnum.enabled Then Log(String.Format("Getting rate for currency {0} ({1}, {2}) from Bank of Israel...", ISOCode, SBOCode, IlsCurrencyCode), logTypeEnum.ltInfo)

                        ' The rate is requested for the day before valueDate, with the date
                        ' written as yyyyMMdd.
                        Dim url As String = String.Format("http://www.boi.org.il/currency.xml?curr={0}&rdate={1:yyyyMMdd}", IlsCurrencyCode, valueDate.AddDays(-1))
                        Dim xml As String = Get_Web_Page(url)

                        If logOption = logOptionEnum.enabled Then Log(String.Format("Got XML: {0}", xml), logTypeEnum.ltInfo)

                        Dim error1 As String = Nothing
                        Dim xmlDoc As New XmlDocument()
                        ' With no resolver, any external DTD or entity referenced by the
                        ' downloaded XML is not fetched while loading.
                        xmlDoc.XmlResolver = Nothing
                        xmlDoc.LoadXml(xml)
                        ' Walks the root's children; only CURRENCY elements can supply a rate.
                        For Each xmlDocElmt As XmlNode In xmlDoc.DocumentElement
                            Select Case xmlDocElmt.Name

                                ' For each node named "CURRENCY"
                                Case "CURRENCY"
                                    ' Reset for each CURRENCY element, so a code from one element
                                    ' cannot pair with the rate of another.
                                    Dim currencyCode As String = Nothing

                                    ' We have to sub-level to look for "CURRENCYCODE"
                                    ' and "RATE"
                                    For Each currencyNode As XmlNode In xmlDocElmt.ChildNodes

                                        Select Case currencyNode.Name
                                            Case "RATE"
                                                ' The text is converted to Double implicitly, and
                                                ' non-numeric text throws into the Catch below.
                                                ' CURRENCYCODE must come before RATE inside the
                                                ' element, or the comparison below sees no code and
                                                ' the element is passed over.
                                                rate = currencyNode.InnerText

                                                If currencyCode = ISOCode Then
                                                    ' We already have the current currency code
                                                    If logOption = logOptionEnum.enabled Then Log(String.Format("Got exchange rate from Bank of Israel: {0}.", rate), logTypeEnum.ltInfo)
                                                    If rate = 0 Then Throw New Exception(String.Format("Got 0 rate from Israel Bank.", DateString, SBOCode))
                                                    Return Nothing
                                                End If

                                            Case "CURRENCYCODE"
                                                currencyCode = currencyNode.InnerText

                                        End Select
                                    Next

                                Case "ERROR1"
                                    error1 = error1 & xmlDocElmt.InnerText & " "
                                Case "ERROR2"
                                    error1 = error1 & xmlDocElmt.InnerText & " "

                                Case "ERROR3"
                                    error1 = error1 & xmlDocElmt.InnerText

                                Case Else

                            End Select
                        Next

                        ' Reached when no CURRENCY element had both a matching code and a rate.
                        Throw New Exception(String.Format("No exchange rate found at Bank of Israel on {0} for currency {1}.", DateString, SBOCode))

                    ElseIf rateSource >= rateSourceEnum.bankLeumi_tradeRate OrElse rateSource <= rateSourceEnum.bankLeumi_cashSaleRate Then

                        Dim url As String = "http://www.bankleumi.co.il/vgnprod/ltrade_new_shaar_muskamim_multilang_vgn_HE.html"

                        ' Only the page as it stands now is read, so any other date fails before
                        ' the download.
                        If valueDate.Date <> Now.Date Then Throw New Exception("Can only take present currency rates from Bank Leumi - no historic rates supported")

                        Dim webPage As String = Get_Web_Page(url)
                        ' Line breaks are stripped because "." in the pattern below does not match
                        ' newlines without the Singleline option.
                        webPage = webPage.Replace(vbCrLf, Nothing)


                        Dim ISOPeg As String = Nothing
                        ' Each supported code maps to an image path that marks its row on the
                        ' page. The dot is escaped for use inside the regex; other codes are
                        ' rejected.
                        Select Case ISOCode

                            Case "USD"
                                ISOPeg = "images/fl1\.gif"

                            Case "EUR"
                                ISOPeg = "images/fl49\.gif"

                            Case "GBP"
                                ISOPeg = "images/fl19\.gif"

                            Case "JPY"
                                ISOPeg = "images/fl12\.gif"

                            Case "CHF"
                                ISOPeg = "images/fl3\.gif"

                            Case "AUD"
                                ISOPeg = "images/fl18\.gif"

                            Case "CAD"
                                ISOPeg = "images/fl15\.gif"

                            Case "ZAR"
                                ISOPeg = "images/fl13\.gif"

                            Case "SEK"
                                ISOPeg = "images/fl5\.gif"

                            Case Else
                                Throw New Exception(String.Format("Currency {0} not supported at Bank Leumi", ISOCode))

                        End Select

                        ' After the marker image, the pattern skips to the end of that cell, then
                        ' lazily captures the inner text of the next eight cells up to the end of
                        ' the row, giving groups 1 to 8.
                        Dim rateRegEx As String = String.Format("<img src=""{0}"".*?</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?<td.*?>(.*?)</td>.*?</tr>", ISOPeg)
                        ' The enum value doubles as the position of the wanted column among the
                        ' numeric cells; for example, bankLeumi_cashPurchaseRate is 4.
                        Dim rateIndex As Integer = rateSource
                        Dim rateMatches As Match = New Regex(rateRegEx).Match(webPage)
                        ' Group 0 is the whole match, so this fires whenever any part of the row
                        ' contains "%". An index above 1 then moves one column further; for
                        ' example, 4 becomes 5.
                        For I As Integer = 0 To rateMatches.Groups.Count - 1
                            ' Have to skip % fluctuation column
                            If rateMatches.Groups(I).Value.Contains("%") Then
                                If rateIndex > 1 Then rateIndex = rateIndex + 1
                                Exit For
                            End If
                        Next


                        ' Counts only groups that look numeric and takes the one whose count
                        ' equals rateIndex. When the pattern does not match, only the empty group
                        ' 0 exists and the loop finds nothing.
                        Dim numericCounterResults As Integer = 0
                        For I As Integer = 0 To rateMatches.Groups.Count - 1
                            Log(String.Format("{0} group {1}: {2}", IIf(IsNumeric(rateMatches.Groups(I).Value), "looked at", "ignored non-numeric"), I, rateMatches.Groups(I).Value), logTypeEnum.ltInfo)
                            If IsNumeric(rateMatches.Groups(I).Value) Then
                                numericCounterResults = numericCounterResults + 1
                                If numericCounterResults = rateIndex Then
                                    Log(String.Format("Used value {0} as rate.", rateMatches.Groups(I).Value), logTypeEnum.ltInfo)

                                    rate = CType(rateMatches.Groups(I).Value, Double)
                                    Return Nothing
                                End If
                            End If
                        Next

                        ' Reached when the row is missing or has fewer numeric cells than
                        ' rateIndex.
                        Throw New Exception("Got non-numeric rate from Bank Leumi")

                    Else
                        Throw New Exception("Wrong ILS rate source selected")
                    End If

                Case Else

                    ' If the questionned local currency is not ILS, retrieve the rate against EUR
                    Dim ExchangeRate_Base As Double = Get_Rate_Against_Euro(ISOBaseCode, valueDate)
                    ' Both values are euro rates for the same day. For example, local USD at 1.10
                    ' per euro and target GBP at 0.85 per euro give 0.85 / 1.10 ≈ 0.7727.
                    rate = Get_Rate_Against_Euro(ISOCode, valueDate) / ExchangeRate_Base

            End Select

        Catch ex As Exception
            ' Every failure in the fetchers above ends here as a message string, and the ByRef
            ' rate is left holding whatever had been assigned before the failure.
            Get_Rate = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Maps an ISO code to the code used in the Bank of Israel request. It returns Nothing for any
    ''' code not listed.
    ''' </summary>
    Function GetIsraeliBankCurrencyCode(ByVal ISOCode As String) As String

        Dim myCode As String = Nothing

        Select Case ISOCode
            Case "USD"
                myCode = "01"

            Case "GBP"
                myCode = "02"

            Case "SEK"
                myCode = "03"

            Case "CHF"
                myCode = "05"

            Case "CAD"
                myCode = "06"

            Case "DKK"
                myCode = "12"

            Case "ZAR"
                myCode = "17"

            Case "AUD"
                myCode = "18"

            Case "EUR"
                myCode = "27"

            Case "NOK"
                myCode = "28"

            Case "JPY"
                myCode = "31"

            Case "JOD"
                myCode = "69"

            Case "LBP"
                myCode = "70"

            Case "EGP"
                myCode = "79"

            Case Else
        End Select

        Return myCode

    End Function

    ''' <summary>
    ''' Downloads a URL as text. Passing the same cookie container to successive calls lets them
    ''' share session cookies.
    ''' </summary>
    Private Function Get_Web_Page(ByVal URL As String, Optional ByRef cookiesContainer As System.Net.CookieContainer = Nothing) As String

        Dim webPageContent As String

        Try

            Dim URLRequest As System.Net.HttpWebRequest = WebRequest.Create(URL)
            If Not cookiesContainer Is Nothing Then URLRequest.CookieContainer = cookiesContainer

            Dim URLResponse As System.Net.HttpWebResponse = URLRequest.GetResponse()
            ' ASCII decoding turns any byte above 127 into "?", so only the ASCII content of the
            ' page survives intact.
            Dim URLResponseReader As New StreamReader(URLResponse.GetResponseStream(), System.Text.Encoding.ASCII)

            webPageContent = URLResponseReader.ReadToEnd()
            URLResponseReader.Close()
        Catch ex As Exception
            ' Wraps any failure with the URL while keeping the original exception as the inner
            ' one.
            Throw New Exception(String.Format("Error petching {0}: {1}", URL, ex.Message), ex)
        End Try

        Return webPageContent

    End Function

    ''' <summary>
    ''' Returns units of ISOCode per euro for the day before ValueDate, taken from the 90-day ECB
    ''' history file, which is downloaded again on every call.
    ''' </summary>
    Private Function Get_Rate_Against_Euro(ByVal ISOCode As String, ByVal ValueDate As DateTime) As Double

        ' The euro is its own base, so no download is needed for it.
        If ISOCode = "EUR" Then
            Return 1
        Else

            ' Get back issues
            Dim exchangeURL As String = "http://www.ecb.europa.eu/stats/eurofxref/eurofxref-hist-90d.xml"
            Dim backIssues As String = Get_Web_Page(exchangeURL)

            ' Dates in the file are in yyyy-MM-dd form. A day with no entry in the file ends in
            ' the exception below.
            Dim requiredDateString As String = ValueDate.AddDays(-1).ToString("yyyy-MM-dd")

            Dim backIssuesXML As New XmlDocument()
            backIssuesXML.XmlResolver = Nothing

            Dim currencyNode As XmlNode = Nothing

            backIssuesXML.LoadXml(backIssues)

            ' Search each currency node against ISO code
            For Each element As XmlNode In backIssuesXML.DocumentElement

                ' The rates sit in nested Cube elements: the outer one, then one per day holding a
                ' time attribute, then one per currency with currency and rate attributes.
                If element.Name <> "Cube" Then Continue For

                For Each dayNode As XmlNode In element.ChildNodes
                    If dayNode.Attributes("time").Value = requiredDateString Then
                        ' 1st search: the day node of the required date
                        For Each currencyNode In dayNode.ChildNodes
                            ' 2nd search: the currency node of the current day node
                            If currencyNode.Attributes("currency").Value = ISOCode Then
                                ' The attribute text is converted to the Double return type
                                ' implicitly.
                                Return currencyNode.Attributes("rate").Value
                            End If
                        Next
                    End If
                Next
            Next

            ' Reached when either the day or the currency is absent from the downloaded file.
            Throw New Exception(String.Format("Cannot find EUR exchange rate for currency {0}, for date {1:dd/MM/yyyy}", ISOCode, ValueDate))

        End If

    End Function

    ''' <summary>
    ''' Loads a one-week IMF report for one currency and returns its value for valueDate. The value
    ''' is returned as a number and is only meaningful as a ratio with another currency's value,
    ''' which is how Get_Rate uses it.
    ''' </summary>
    Private Function getRateFromIMF(ByVal isoCurrencyCode As String, ByVal valueDate As DateTime) As Double

        Dim imfURL As String = String.Format("http://www.imf.org/external/np/fin/ert/GUI/Pages/Report.aspx?CU='{0}'&EX=SDRC&P=OneWeek&CF=UnCompressed&CUF=Period&DS=Ascending&DT=Blank", isoCurrencyCode)
        Dim myCookieContainer As New CookieContainer()
        Dim ertPage As String = Get_Web_Page(imfURL, myCookieContainer)
        imfURL = "http://www.imf.org/external/np/fin/ert/GUI/Pages/ReportData.aspx?Type=XML"
        ' This request carries no currency in its URL and shares the cookie container with the
        ' first one, so it must come second.
        ertPage = Get_Web_Page(imfURL, myCookieContainer)

        Log(String.Format("Got xml from IMF:{0}", ertPage), logTypeEnum.ltInfo)

        Dim x As New XmlDocument()
        x.XmlResolver = Nothing
        x.LoadXml(ertPage)

        ' Each EFFECTIVE_DATE element holds a VALUE date attribute and a RATE_VALUE child; only
        ' the date part is compared.
        For Each xn As XmlNode In x.SelectNodes("EXCHANGE_RATE_REPORT/EFFECTIVE_DATE")

            Dim xs As String = xn.Attributes("VALUE").Value
            Dim curDate As DateTime = DateTime.Parse(xs)

            ' Comparing rebuilt year, month and day values ignores any time of day on either side.
            If New DateTime(valueDate.Year, valueDate.Month, valueDate.Day) = New DateTime(curDate.Year, curDate.Month, curDate.Day) Then

                Log(String.Format("Found rate for date {0:yyyy-MM-dd}", curDate), logTypeEnum.ltInfo)

                Dim rateNode As XmlNode = xn.SelectSingleNode("RATE_VALUE")

                If rateNode Is Nothing Then Throw New Exception("rate node is non-existant")

                Dim curcode As String = rateNode.Attributes("ISO_CHAR_CODE").Value

                ' Guards against a report returned for a different currency than the one
                ' requested. The comparison ignores case.
                If curcode.ToUpper <> isoCurrencyCode.ToUpper Then Throw New Exception(String.Format("Not correct ISO code. We need {0} and got {1}", isoCurrencyCode, curcode))

                Dim rate As String = rateNode.InnerText
                ' Checked as text first, so a blank or placeholder value fails with a clear
                ' message instead of failing at conversion.
                If Not IsNumeric(rate) Then Throw New Exception(String.Format("Got non-numeric rate: {0}", rate))

                Return rate

            Else

                Log(String.Format("Skipping rate for date {0:yyyy-MM-dd}, we are looking for {1:yyyy-MM-dd}", curDate, valueDate), logTypeEnum.ltInfo)

            End If

        Next

        ' Reached when the week in the report does not include valueDate.
        Throw New Exception(String.Format("Cannot find exchange rate for currency {0}, for date {1:dd/MM/yyyy} using IMF", isoCurrencyCode, valueDate))

    End Function


#End Region


#Region "Classes"

    ''' <summary>
    ''' Per-company DI login and local ISO currency, filled from one registry subkey each by
    ''' loadConfigurations.
    ''' </summary>
    Public Class companyConfiguration
        Public userName As String = Nothing
        Public password As String = Nothing
        Public localCurrency As String = Nothing
    End Class



#End Region


End Class
