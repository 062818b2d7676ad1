Imports System.Net
Imports NUnit.Framework
Imports rateClick

' Jobs 3-6: Get_Rate from each source, with the rate web sites' stand-in as the HTTP proxy. Rates per EUR in its rates.txt:
' USD 1.08, GBP 0.85, ILS 3.9, XDR 0.8.
<TestFixture>
Public Class Get_RateTests

    Private Const ilsPerUsd As Double = 3.9 / 1.08
    Private sites As Process

    <OneTimeSetUp>
    Public Sub startSites()
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "ratesSites.exe") & """ 0")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        sites = Process.Start(start)
        Dim listening As String = sites.StandardOutput.ReadLine()
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CInt(listening.Substring(listening.LastIndexOf(":"c) + 1)))
    End Sub

    <OneTimeTearDown>
    Public Sub stopSites()
        sites.Kill()
    End Sub

    Private Function getRate(ByVal rateSource As ratesUpdater.rateSourceEnum, ByVal ISOBaseCode As String, ByVal ISOCode As String, ByVal valueDate As DateTime, ByRef rate As Double) As String
        Dim updater As New ratesUpdater()
        updater.rateSource = rateSource
        ' Get_Rate returns Nothing on success with the rate in its ByRef argument, and otherwise
        ' returns the error text.
        Return updater.Get_Rate(ISOBaseCode, "$", ISOCode, valueDate, rate)
    End Function

    <Test>
    Public Sub bankOfIsrael()
        Dim rate As Double
        Assert.IsNull(getRate(ratesUpdater.rateSourceEnum.bankOfIsrael, "ILS", "USD", Now, rate))
        Assert.AreEqual(ilsPerUsd, rate, 0.0001)
        Assert.AreEqual("Currency CNY has no Bank of Israel currency code", getRate(ratesUpdater.rateSourceEnum.bankOfIsrael, "ILS", "CNY", Now, rate))
    End Sub

    <Test>
    Public Sub bankLeumi()
        Dim rate As Double
        Assert.IsNull(getRate(ratesUpdater.rateSourceEnum.bankLeumi_tradeRate, "ILS", "USD", Now, rate))
        Assert.AreEqual(ilsPerUsd, rate, 0.0001)
        Assert.IsNull(getRate(ratesUpdater.rateSourceEnum.bankLeumi_chequesPurchaseRate, "ILS", "USD", Now, rate))
        Assert.AreEqual(ilsPerUsd * 0.99, rate, 0.0001)
        Assert.AreEqual("Currency DKK not supported at Bank Leumi", getRate(ratesUpdater.rateSourceEnum.bankLeumi_tradeRate, "ILS", "DKK", Now, rate))
        ' The Bank Leumi page has only today's rates, so yesterday's date is refused.
        StringAssert.StartsWith("Can only take present currency rates", getRate(ratesUpdater.rateSourceEnum.bankLeumi_tradeRate, "ILS", "USD", Now.AddDays(-1), rate))
    End Sub

    <Test>
    Public Sub imf()
        Dim rate As Double
        Assert.IsNull(getRate(ratesUpdater.rateSourceEnum.imf, "ILS", "USD", Now, rate))
        Assert.AreEqual(ilsPerUsd, rate, 0.0001)
    End Sub

    <Test>
    Public Sub ecb()
        Dim rate As Double
        Assert.IsNull(getRate(ratesUpdater.rateSourceEnum.bankOfIsrael, "GBP", "USD", Now, rate))
        ' 1.08 / 0.85 ≈ 1.2706 is the ratio of USD's to GBP's units per EUR, and CNY is absent
        ' from rates.txt.
        Assert.AreEqual(1.08 / 0.85, rate, 0.000001)
        StringAssert.StartsWith("Cannot find EUR exchange rate for currency CNY", getRate(ratesUpdater.rateSourceEnum.bankOfIsrael, "GBP", "CNY", Now, rate))
    End Sub

End Class
