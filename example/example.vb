' The caller's part: the rateClick service creates a ratesUpdater, loads its settings and updates every company's rates.
Module example

    Sub Main()
        Dim updater As New rateClick.ratesUpdater()
        updater.logOption = rateClick.ratesUpdater.logOptionEnum.enabled
        updater.logFileName = "rateClick.log"
        updater.exceptionHandling = rateClick.ratesUpdater.exceptionHandlingEnum.throwExceptions
        Try
            updater.loadConfigurations()
            Console.WriteLine("Settings loaded: {0} companies, runs at {1:00}:{2:00}.", updater.companies.Count, updater.runHour, updater.runMinute)
            updater.updateAllRatesInAllCompanies()
            Console.WriteLine("Rates updated in all companies.")
        Catch ex As Exception
            Console.WriteLine("Failed: " & ex.Message)
        End Try
        Console.WriteLine("Log: " & IO.Path.GetFullPath(updater.logFileName))
    End Sub

End Module
