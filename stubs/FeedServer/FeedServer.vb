' Stand-in for the feed web service at http://feed.example/bridge/. It answers history.php and
' quotes.php for any host name, computing each answer from the request, the clock and the symbols
' and prices in prices.txt, and prints each request line it serves.
Imports System.Globalization
Imports System.Net
Imports System.Text

Module FeedServer
    Private ReadOnly Prices As New Dictionary(Of String, Double())

    Sub Main(ByVal args() As String)
        For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prices.txt"))
            Dim fields() As String = line.Split("|"c)
            If fields.Length = 3 Then
                Prices(fields(0)) = New Double() {Double.Parse(fields(1), CultureInfo.InvariantCulture), Double.Parse(fields(2), CultureInfo.InvariantCulture)}
            End If
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("LISTEN|" & args(0))
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl)
            Dim body As String = Nothing
            Select Case context.Request.Url.AbsolutePath
                Case "/bridge/history.php"
                    body = History(context.Request.QueryString("symbol"), context.Request.QueryString("offset"), context.Request.QueryString("interval"))
                Case "/bridge/quotes.php"
                    body = Quotes(context.Request.QueryString("s"))
            End Select
            context.Response.StatusCode = If(body Is Nothing, 404, 200)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(If(body, "not found"))
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function IntervalMinutes(ByVal interval As String) As Integer
        Select Case interval
            Case "M1" : Return 1
            Case "M5" : Return 5
            Case "M15" : Return 15
            Case "M30" : Return 30
            Case "H1" : Return 60
            Case "H4" : Return 240
            Case "D1" : Return 1440
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' One bar per interval step from the current step back over offset days, newest first. A
    ''' bar's prices swing around the symbol's bid with the bar's time, so one bar always has the
    ''' same prices.
    ''' </summary>
    Private Function History(ByVal symbol As String, ByVal offset As String, ByVal interval As String) As String
        Dim minutes As Integer = IntervalMinutes(interval)
        Dim days As Integer
        If Not Prices.ContainsKey(symbol) OrElse minutes = 0 OrElse Not Integer.TryParse(offset, days) Then
            Return Nothing
        End If
        Dim bid As Double = Prices(symbol)(0)
        Dim stepTicks As Long = TimeSpan.FromMinutes(minutes).Ticks
        Dim newest As Long = DateTime.Now.Ticks \ stepTicks
        Dim text As New StringBuilder("n|time|close|open|high|low" & vbLf)
        For n As Integer = 0 To days * 1440 \ minutes - 1
            Dim bar As Long = newest - n
            Dim close As Double = Math.Round(bid * (1 + 0.002 * Math.Sin(bar)), 5)
            Dim open As Double = Math.Round(bid * (1 + 0.002 * Math.Sin(bar - 1)), 5)
            Dim high As Double = Math.Round(Math.Max(open, close) * 1.0005, 5)
            Dim low As Double = Math.Round(Math.Min(open, close) * 0.9995, 5)
            text.Append(String.Join("|", n, New DateTime(bar * stepTicks).ToString("yyyy-MM-dd HH:mm:ss"), Number(close), Number(open), Number(high), Number(low)) & vbLf)
        Next
        Return text.ToString()
    End Function

    ''' <summary>
    ''' One row per known symbol asked for, stamped with the current time.
    ''' </summary>
    Private Function Quotes(ByVal symbols As String) As String
        Dim text As New StringBuilder("symbol|bid|ask|time" & vbLf)
        For Each symbol As String In New HashSet(Of String)(If(symbols, "").Split("|"c))
            If Prices.ContainsKey(symbol) Then
                text.Append(String.Join("|", symbol, Prices(symbol)(0).ToString("#,##0.#####", CultureInfo.InvariantCulture), Prices(symbol)(1).ToString("#,##0.#####", CultureInfo.InvariantCulture), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")) & vbLf)
            End If
        Next
        Return text.ToString()
    End Function

    Private Function Number(ByVal value As Double) As String
        Return value.ToString("0.#####", CultureInfo.InvariantCulture)
    End Function
End Module
