' Stand-in for the four rate web sites that ratesUpdater reads (Bank of Israel, Bank Leumi, the IMF and the ECB),
' which can't be reached here. Started as "ratesSites PORT" (0: a free port), it listens on 127.0.0.1:PORT and is
' reached as the library's HTTP proxy (http_proxy=http://127.0.0.1:PORT), so the URLs in the code stay as they are.
' Each answer is computed from the request and rates.txt beside it, for any day up to today. A line of rates.txt
' holds a currency, its units per EUR, its Bank of Israel code and its Bank Leumi flag number ("-" for none).
' Bank Leumi buys cheques at 99% and cash at 98% of the trade rate, and sells them at 101% and 102%.
Imports System.Net
Imports System.IO

Module ratesSites

    Private ReadOnly perEuro As New Dictionary(Of String, Double)
    Private ReadOnly bankOfIsraelCodes As New Dictionary(Of String, String)
    Private ReadOnly bankLeumiFlags As New Dictionary(Of String, String)

    Sub Main(ByVal args As String())
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rates.txt"))
            Dim fields As String() = line.Split(" "c)
            perEuro(fields(0)) = CDbl(fields(1))
            If fields(2) <> "-" Then bankOfIsraelCodes(fields(2)) = fields(0)
            If fields(3) <> "-" Then bankLeumiFlags(fields(0)) = fields(3)
        Next

        ' A plain HTTP proxy's side of the exchange: the request line holds the whole URL
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on {0}", listener.LocalEndpoint)
        Do
            Using client As Sockets.TcpClient = listener.AcceptTcpClient(), stream As Sockets.NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim url As New Uri(reader.ReadLine().Split(" "c)(1))
                Dim session As String = Nothing
                Dim header As String = reader.ReadLine()
                Do While header <> ""
                    If header.StartsWith("Cookie: ERTSession=") Then session = header.Split("="c)(1)
                    header = reader.ReadLine()
                Loop
                Dim headers As String = "HTTP/1.1 200 OK" & vbCrLf
                Dim content As String
                Try
                    content = answer(url, Web.HttpUtility.ParseQueryString(url.Query), session, headers)
                Catch ex As Exception
                    headers = "HTTP/1.1 404 Not Found" & vbCrLf
                    content = ex.Message
                End Try
                Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(String.Format("{0}Content-Length: {1}{2}Connection: close{2}{2}{3}", headers, content.Length, vbCrLf, content))
                stream.Write(bytes, 0, bytes.Length)
            End Using
        Loop
    End Sub

    Private Function answer(ByVal url As Uri, ByVal query As Specialized.NameValueCollection, ByVal session As String, ByRef headers As String) As String
        Dim page As New Text.StringBuilder()
        Select Case Path.GetFileName(url.AbsolutePath)

            Case "currency.xml"
                ' Bank of Israel: the rate of one currency on one day, in ILS
                Dim iso As String = Nothing
                Dim day As Date = Date.ParseExact(query("rdate"), "yyyyMMdd", Nothing)
                If bankOfIsraelCodes.TryGetValue(query("curr"), iso) AndAlso day <= Today Then
                    Return String.Format("<CURRENCIES><LAST_UPDATE>{0:yyyy-MM-dd}</LAST_UPDATE><CURRENCY><CURRENCYCODE>{1}</CURRENCYCODE><RATE>{2:0.0000}</RATE></CURRENCY></CURRENCIES>", day, iso, perEuro("ILS") / perEuro(iso))
                End If
                Return String.Format("<CURRENCIES><ERROR1>No rate</ERROR1><ERROR2>for currency {0}</ERROR2><ERROR3>on {1}</ERROR3></CURRENCIES>", query("curr"), query("rdate"))

            Case "ltrade_new_shaar_muskamim_multilang_vgn_HE.html"
                ' Bank Leumi: today's rates in ILS; name, trade rate, change, % change, cheques purchase and sale, cash purchase and sale
                page.Append("<html><body><table>" & vbCrLf)
                For Each iso As String In bankLeumiFlags.Keys
                    Dim rate As Double = perEuro("ILS") / perEuro(iso)
                    page.AppendFormat("<tr><td><img src=""images/fl{0}.gif"" alt=""""></td><td>{1}</td><td>{2:0.0000}</td><td>0.0000</td><td>0.00%</td><td>{3:0.0000}</td><td>{4:0.0000}</td><td>{5:0.0000}</td><td>{6:0.0000}</td></tr>{7}",
                                      bankLeumiFlags(iso), iso, rate, rate * 0.99, rate * 1.01, rate * 0.98, rate * 1.02, vbCrLf)
                Next
                Return page.Append("</table></body></html>").ToString()

            Case "Report.aspx"
                ' IMF: opens a session for the currency asked for
                headers &= "Set-Cookie: ERTSession=" & query("CU").Trim("'"c) & "; path=/" & vbCrLf
                Return "<html><body>Report ready</body></html>"

            Case "ReportData.aspx"
                ' IMF: the session's currency in SDRs per unit, for each day of the week up to today
                page.Append("<EXCHANGE_RATE_REPORT>")
                For days As Integer = -6 To 0
                    If session Is Nothing Then Exit For
                    page.AppendFormat("<EFFECTIVE_DATE VALUE=""{0:yyyy-MM-dd}"">", Today.AddDays(days))
                    If perEuro.ContainsKey(session) Then page.AppendFormat("<RATE_VALUE ISO_CHAR_CODE=""{0}"">{1:0.000000}</RATE_VALUE>", session, perEuro("XDR") / perEuro(session))
                    page.Append("</EFFECTIVE_DATE>")
                Next
                Return page.Append("</EXCHANGE_RATE_REPORT>").ToString()

            Case "eurofxref-hist-90d.xml"
                ' ECB: units per EUR of each currency, for the 90 days up to today
                page.Append("<Envelope><Cube>")
                For days As Integer = 0 To -89 Step -1
                    page.AppendFormat("<Cube time=""{0:yyyy-MM-dd}"">", Today.AddDays(days))
                    For Each iso As String In perEuro.Keys
                        If iso <> "EUR" Then page.AppendFormat("<Cube currency=""{0}"" rate=""{1}""/>", iso, perEuro(iso))
                    Next
                    page.Append("</Cube>")
                Next
                Return page.Append("</Cube></Envelope>").ToString()

        End Select
        Throw New Exception("No such page: " & url.ToString())
    End Function

End Module
