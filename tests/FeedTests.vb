Imports System.Globalization
Imports System.Net.Http
Imports System.Threading

''' <summary>
''' The data feed's jobs, each through the program as the README's start command runs it.
''' </summary>
Public Class FeedTests

    ''' <summary>
    ''' The tests always ask for period "60", which the feed writes as -60 in its SETUP, LABEL and
    ''' ROW lines.
    ''' </summary>
    Private Shared Function IsQuoteRow(ByVal symbol As String) As Func(Of String, Boolean)
        Return Function(line) line.StartsWith("ROW|" & symbol & "|-60|")
    End Function

    <Fact>
    Public Sub StartHandsTheWindowHandleToNstFeed()
        Using feed As New FeedProcess()
            ' Unload makes the feed print WINDOW|0, so any other value shows start handed over a
            ' real handle.
            Assert.NotEqual("WINDOW|0", feed.Lines.First(Function(line) line.StartsWith("WINDOW|")))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryLoadWritesFourRowsForEachBarAfterTheStart()
        Using feed As New FeedProcess()
            feed.Send(FeedProcess.HistoryRequest("EURUSD", "60", 2, "Euro"))
            Dim setup As Integer = feed.WaitFor(Function(line) line.StartsWith("SETUP|"))
            ' Searching from the SETUP index ties this PERCENT|100 to the same load.
            Dim percent As Integer = feed.WaitFor(Function(line) line = "PERCENT|100", setup)
            ' Midnight two days back, matching daysBack 2, in the bar-time format so ordinal
            ' comparison orders them by time.
            Dim start As String = DateTime.Today.AddDays(-2).ToString("yyyy-MM-dd HH:mm:ss")
            Dim lines As List(Of String) = feed.Lines
            Assert.Equal({"SETUP|EURUSD|-60|3|MDF|Euro|" & start, "LABEL|EURUSD|-60|1|Open", "LABEL|EURUSD|-60|2|Low", "LABEL|EURUSD|-60|3|High"}, lines.Skip(setup).Take(4))

            ' Fetches the same bars straight from FeedServer: period 60 becomes H1 and days back 2
            ' become offset 3, as the GET lines in the last test show; the proxy is skipped so the
            ' request reaches the local port.
            Dim history As String = New HttpClient(New HttpClientHandler With {.UseProxy = False}).GetStringAsync("http://127.0.0.1:" & feed.Port & "/bridge/history.php?symbol=EURUSD&offset=3&interval=H1").Result
            Dim expected As New List(Of String)
            ' A bar that began between the feed's download and this one is not the feed's.
            Dim newest As String = lines(percent - 1).Split("|"c)(3)
            ' The header and the empty text after the final line feed are dropped, and Reverse
            ' turns FeedServer's newest-first order into oldest-first.
            For Each bar As String() In history.Split(vbLf).Skip(1).Where(Function(row) row <> "").Select(Function(row) row.Split("|"c)).Reverse()
                ' A bar stamped exactly at the start time is excluded; only bars strictly after it
                ' count.
                If String.CompareOrdinal(bar(1), start) > 0 AndAlso String.CompareOrdinal(bar(1), newest) <= 0 Then
                    ' Each of the bar's four prices becomes one row with a round-trip "R" number,
                    ' so a price of 1.0842 gives "ROW|EURUSD|-60|" plus the time, "|1.0842|0".
                    expected.AddRange(bar.Skip(2).Select(Function(price) "ROW|EURUSD|-60|" & bar(1) & "|" & Double.Parse(price, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture) & "|0"))
                End If
            Next
            ' Only rows written before the load reached 100 percent are compared.
            Assert.Equal(expected, lines.Take(percent).Where(Function(line) line.StartsWith("ROW|")))
        End Using
    End Sub

    <Fact>
    Public Sub LiveQuotesWriteTheMidpointForThePendingSymbol()
        Using feed As New FeedProcess()
            feed.Send(FeedProcess.HistoryRequest("BTCUSD", "60", 1))
            Dim percent As Integer = feed.WaitFor(Function(line) line = "PERCENT|100")
            ' FeedServer quotes BTCUSD at 43,250.5 / 43,275.5.
            Dim quote As Integer = feed.WaitFor(IsQuoteRow("BTCUSD"), percent)
            ' The midpoint is (43,250.5 + 43,275.5) / 2 = 43,263, written with no decimals.
            Assert.EndsWith("|43263|0", feed.Lines(quote))
            Assert.Contains("GET http://feed.example/bridge/quotes.php?s=BTCUSD", feed.Lines)

            ' A history download that fails (FeedServer knows no ZZZZZZ) leaves the quotes going.
            feed.Send(FeedProcess.HistoryRequest("ZZZZZZ", "60", 1))
            feed.WaitFor(Function(line) line.StartsWith("GET http://feed.example/bridge/history.php?symbol=ZZZZZZ"))
            ' The pause lets rows already on their way arrive; the wait then asks for a fresh
            ' BTCUSD row after them within 10 seconds.
            Thread.Sleep(3000)
            feed.WaitFor(IsQuoteRow("BTCUSD"), feed.Lines.Count, 10)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveTakesOneCountAndStopsQuotesAtZero()
        Using feed As New FeedProcess()
            feed.Send(FeedProcess.HistoryRequest("EURUSD", "60", 1, "first"))
            feed.Send(FeedProcess.HistoryRequest("EURUSD", "60", 1, "second"))
            ' The second PERCENT|100 is searched from one past the first, with 40 seconds allowed
            ' for two loads.
            Dim percent As Integer = feed.WaitFor(Function(line) line = "PERCENT|100", feed.WaitFor(Function(line) line = "PERCENT|100") + 1, 40)
            feed.WaitFor(IsQuoteRow("EURUSD"), percent)

            ' The symbol was requested twice, so after one RemoveTicker quote rows must still
            ' come.
            feed.Send("RemoveTicker!@#EURUSD&1!@#60")
            Thread.Sleep(3000)
            feed.WaitFor(IsQuoteRow("EURUSD"), feed.Lines.Count, 10)

            feed.Send("RemoveTicker!@#EURUSD&2!@#60")
            Thread.Sleep(3000)
            ' After the second removal and a 3-second settle, five quiet seconds must pass with no
            ' new line of any kind.
            Dim stopped As Integer = feed.Lines.Count
            Thread.Sleep(5000)
            Assert.Empty(feed.Lines.Skip(stopped))
        End Using
    End Sub

    <Fact>
    Public Sub UnloadHandsAZeroHandleAndEnds()
        Using feed As New FeedProcess()
            feed.Send("UnloadEXE")
            feed.WaitFor(Function(line) line = "WINDOW|0")
            ' Unload must end the process itself within 10 seconds, before Dispose would kill it.
            Assert.True(feed.Process.WaitForExit(10000))
        End Using
    End Sub

    <Fact>
    Public Sub PeriodThatIsNotANumberSetsNothingUp()
        Using feed As New FeedProcess()
            feed.Send(FeedProcess.HistoryRequest("EURUSD", "hourly", 2))
            ' A non-numeric period still ends in PERCENT|100, but there must be no SETUP line and
            ' no request to the web service.
            feed.WaitFor(Function(line) line = "PERCENT|100")
            Assert.DoesNotContain(feed.Lines, Function(line) line.StartsWith("SETUP|") OrElse line.StartsWith("GET "))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryRequestNamesTheIntervalAndCountsTheOffset()
        Using feed As New FeedProcess()
            feed.Send(FeedProcess.HistoryRequest("GBPUSD", "240", 5))
            feed.Send(FeedProcess.HistoryRequest("USDJPY", "7", 0))
            ' Period 240 maps to H4 and 5 days back to offset 6; period 7 maps to M1 and 0 days to
            ' offset 1. Each wait searches from the start, so the two requests may be served in
            ' either order.
            feed.WaitFor(Function(line) line = "GET http://feed.example/bridge/history.php?symbol=GBPUSD&offset=6&interval=H4")
            feed.WaitFor(Function(line) line = "GET http://feed.example/bridge/history.php?symbol=USDJPY&offset=1&interval=M1")
        End Using
    End Sub
End Class
