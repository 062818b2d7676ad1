Imports Microsoft.Win32
Imports NUnit.Framework
Imports rateClick

' Jobs 1 and 2: the settings in a registry of the test's own, then the update of every company, which the licence stops.
<TestFixture>
Public Class ratesUpdaterTests

    Private Const mainKey As String = "Software\brameVik\rateClick"

    <OneTimeSetUp>
    Public Sub useOwnRegistry()
        ' Points Mono's registry at a new temporary folder before any registry call, so the keys
        ' written below touch no real machine settings.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
    End Sub

    Private Function loadedUpdater() As ratesUpdater
        ' False lets the delete pass when the key is absent, so each load starts from exactly
        ' these values.
        Registry.LocalMachine.DeleteSubKeyTree(mainKey, False)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(mainKey)
        ' These are checked below: "07:45" gives runHour 7 and runMinute 45, ILSRateSource 6 gives
        ' rateSource 6, and roundExists 1 makes roundRates true.
        key.SetValue("RunTime", "07:45")
        key.SetValue("ILSRateSource", 6)
        key.SetValue("roundExists", 1)
        key.SetValue("SQLServer", "localhost")
        key.SetValue("SQLUseTrusted", 0)
        key.SetValue("SQLUserName", "sa")
        key.SetValue("SQLPassword", "secret")
        key.SetValue("SQLServerType", 4)
        ' Each subkey under Companies is one company, found afterwards by its name in
        ' updater.companies.
        Dim company As RegistryKey = key.CreateSubKey("Companies\sbodemo")
        company.SetValue("UserName", "manager")
        company.SetValue("Password", "1234")
        company.SetValue("LocalCurr", "ILS")
        company.Close()
        key.Close()
        Dim updater As New ratesUpdater()
        updater.loadConfigurations()
        Return updater
    End Function

    <Test>
    Public Sub loadConfigurationsReadsSettingsAndCompanies()
        Dim updater As ratesUpdater = loadedUpdater()
        Assert.IsTrue(updater.configurationLoaded)
        ' No noRateAction value is written above, so the expected 1 comes from ratesUpdater
        ' itself.
        Assert.AreEqual({7, 45, 6, 1}, {updater.runHour, updater.runMinute, updater.rateSource, updater.noRateAction})
        Assert.IsTrue(updater.roundRates And Not updater.useTrusted)
        Assert.AreEqual("sa/secret", updater.dbUserName & "/" & updater.dbPassword)
        Assert.AreEqual("ILS", updater.companies("sbodemo").localCurrency)
        Assert.AreEqual("1234", updater.companies("sbodemo").password)

        ' With the settings gone, a second load must throw the corrupt-settings message.
        Registry.LocalMachine.DeleteSubKeyTree(mainKey, False)
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() updater.loadConfigurations())
        Assert.AreEqual("Corrupt Settings. Please run the configuration tool", ex.Message)
    End Sub

    <Test>
    Public Sub updateAllRatesInAllCompaniesStopsAtTheLicence()
        Dim updater As ratesUpdater = loadedUpdater()
        ' The stub Company connects because the server, database and user are set, and the stub
        ' licence reports notExist, so the run throws; "localhost: sbodemo" joins SQLServer and
        ' the company.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() updater.updateAllRatesInAllCompanies())
        Assert.AreEqual("Application license for localhost: sbodemo does not exist", ex.Message)

        updater.logFileName = IO.Path.GetTempFileName()
        updater.logOption = ratesUpdater.logOptionEnum.enabled
        ' With logging on and exceptions ignored, the same failure is written to the log after the
        ' login line instead of being thrown.
        updater.exceptionHandling = ratesUpdater.exceptionHandlingEnum.ignoreExceptions
        updater.updateAllRatesInAllCompanies()
        Dim log As String = IO.File.ReadAllText(updater.logFileName)
        StringAssert.Contains(" Success  : Login to sbodemo Successful." & vbCrLf, log)
        StringAssert.Contains(" Exception: Application license for localhost: sbodemo does not exist" & vbCrLf, log)

        ' An empty user name makes the stub's Connect return -1, which is logged with its code.
        updater.companies("sbodemo").userName = ""
        updater.updateAllRatesInAllCompanies()
        StringAssert.Contains(" Exception: Connection Failed (-1: ", IO.File.ReadAllText(updater.logFileName))
    End Sub

End Class
