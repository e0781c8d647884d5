' Connects a native feed library to a remote HTTP price service. Commands arrive as text written
' into a hidden text box whose window handle is given to the library. A load command sets up a
' stream, downloads its history and writes each bar, then counts the symbol and negated period in
' PendingCounts. A two-second timer asks for current quotes for every pending symbol and writes
' the bid/ask midpoint to each matching stream. IsBusy stays raised during a load so that timer
' ticks skip writing until it ends.
Imports System.Net
Imports System.Net.WebClient
Imports System.Threading
Imports System.Convert
Imports System.Math
Module DataFeedModule
    ''' <summary>
    ''' Native entry points. The code calls them in this order: set up a stream with NSTSETUPDATA,
    ''' label its columns with NSTSETLABEL, then for each row set values per column with NSTSETVALUE
    ''' and commit with NSTCOMMITROW.
    ''' </summary>
    Private Declare Function NSTSETUPDATA Lib "NSTFEED.DLL" (ByVal StrSymbol As String, ByVal StrDescription As String, ByVal FltDecimalPlaces As Single, ByVal IntRowCount As Integer, ByVal StrSourceName As String, ByVal DaySerialNumber As Double) As Integer
    Private Declare Function NSTSETLABEL Lib "NSTFEED.DLL" (ByVal StrSymbol As String, ByVal FltDecimalPlaces As Single, ByVal IntRow As Integer, ByVal StrLabel As String) As Integer
    Private Declare Function NSTSETVALUE Lib "NSTFEED.DLL" (ByVal StrSymbol As String, ByVal FltDecimalPlaces As Single, ByVal IntRow As Integer, ByVal Value As Double) As Integer
    Private Declare Function NSTCOMMITROW Lib "NSTFEED.DLL" (ByVal StrSymbol As String, ByVal FltDecimalPlaces As Single) As Integer
    Private Declare Sub SetDataFeedhwnd Lib "NSTFEED.DLL" (ByVal hwnd As Long)
    Private Declare Sub UpdatePercent Lib "NSTFEED.DLL" (ByVal percent As Long)

    Public Const UnloadExeCommand As String = "UnloadEXE" ' This commands the program to stop sending new data and exit
    Public Const UserCredentialsKey As String = "UserIDPassword" ' not really used right now but allows you to see what the user ID and password is
    Public Const RemoveTickerCommand As String = "RemoveTicker"
    ''' <summary>
    ''' Separates command fields. A load command needs at least six: ticker, description, source,
    ''' period, start date and a comma list.
    ''' </summary>
    Public Const DelimiterToken As String = "!@#"

    Private Const SymbolDecimalPlaces As Integer = 6

    Private Const MDFMessageDispatchTimerPeriod As String = "MDFMessageDispatchTimerPeriod"

    Private Const TickerUpdateTimeInterval As Single = 1440

    Private Const MinuteDecimalPlaces As Single = 5

    ''' <summary>
    ''' Longer descriptions are cut to this many characters before setup.
    ''' </summary>
    Private Const MaxDescriptionLength As Integer = 40

    ''' <summary>
    ''' Hidden text box used as the command channel. Each change to its text raises
    ''' InputBox_TextChanged.
    ''' </summary>
    Friend WithEvents InputBox As System.Windows.Forms.TextBox

    Public IsFeedActive As Boolean = False

    Private BOOL_FIRST_LOAD As Boolean = False

    ' This holds a reference count for each pending ticker, keyed by the symbol and the period
    Public PendingCounts As Hashtable = New Hashtable

    ''' <summary>
    ''' True while a history load runs. ProcessDownloadedRows returns without writing while it is
    ''' set.
    ''' </summary>
    Public IsBusy As Boolean = False

    ''' <summary>
    ''' Starts when the module is first used. It first fires after two seconds and then every two
    ''' seconds on a thread-pool thread, not the UI thread.
    ''' </summary>
    Private DispatchTimer As System.Threading.Timer = New System.Threading.Timer(AddressOf OnTimerTick, Nothing, 2000, 2000)

    ''' <summary>
    ''' A failure is rethrown as a general Exception that carries the input text, with the parse
    ''' error kept as the inner exception.
    ''' </summary>
    Public Function ParseDate(ByVal strDate As String) As DateTime
        Try
            Return DateTime.Parse(strDate)
        Catch ex As Exception
            Throw New Exception("Wrong string format: " & strDate, ex)
        End Try
    End Function


    ''' <summary>
    ''' Reading Handle creates the window, so its handle exists before the library is given it. Call
    ''' this before any command is expected.
    ''' </summary>
    Public Sub InitializeHandle()
        InputBox = New TextBox()
        Call SetDataFeedhwnd(InputBox.Handle.ToInt32())

    End Sub

    ''' <summary>
    ''' The balloon asks for a five-second timeout. The icon stays visible until HideNotification is
    ''' called.
    ''' </summary>
    Public Sub ShowNotification(ByVal strNotification As String, ByVal Icon As System.Windows.Forms.ToolTipIcon)
        My.Forms.NotifyHost.UserNotify.Visible = True
        My.Forms.NotifyHost.UserNotify.ShowBalloonTip(5000, "MetaTrader4 MDF Datastream", strNotification, Icon)
    End Sub

    Public Sub HideNotification()
        My.Forms.NotifyHost.UserNotify.Visible = False
    End Sub
    ''' <summary>
    ''' Period is converted to Integer implicitly. Values outside the table fall back to "M1"; for
    ''' example, "2" gives "M1" and "240" gives "H4".
    ''' </summary>
    Public Function GetIntervalName(ByVal Period As String) As String

        Dim var_period_number As Integer = Period
        Dim str_return As String = ""
        'M1,M5,M15,M30,H1,H4,D1
        Select Case var_period_number
            Case 1
                str_return = "M1"
            Case 5
                str_return = "M5"
            Case 15
                str_return = "M15"
            Case 30
                str_return = "M30"
            Case 60
                str_return = "H1"
            Case 240
                str_return = "H4"
            Case 1440
                str_return = "D1"
            Case Else
                str_return = "M1"

        End Select
        Return str_return

    End Function

    ''' <summary>
    ''' Chooses a branch from the text. It is a load when the delimiter is present and the text does
    ''' not start with RemoveTicker; otherwise it is a removal or an unload, in that order.
    ''' </summary>
    Private Sub InputBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InputBox.TextChanged

        If InStr(InputBox.Text, DelimiterToken) AndAlso Not InputBox.Text.StartsWith(RemoveTickerCommand) Then

            Try
                Dim input() As String = Split(InputBox.Text, DelimiterToken)
                Dim str_ticker As String = input(0)
                Dim PeriodText As String = ""
                Dim strDescription As String = input(1)

                Dim datasource As String = input(2)
                Dim intervalName As String = input(3)

                ' The period is negated and then passed wherever the native calls take decimal
                ' places. For example, "5" becomes -5, so every call for this stream passes the
                ' symbol with -5.
                Dim dblPeriod As Single = Single.Parse(input(3)) * -1
                Dim InputDateTime As DateTime
                InputDateTime = ParseDate(input(4))
                Dim StrMeta As String = input(5)
                Dim Meta() As String = StrMeta.Split(",")


                Dim columns As New Collection
                intervalName = GetIntervalName(intervalName) ' translates the period into something like M5 M30 H1 etc

                columns.Add("Open", Nothing, Nothing)
                columns.Add("Low", Nothing, Nothing)
                columns.Add("High", Nothing, Nothing)

                ' Raised before setup so that timer ticks do not write to the stream while history
                ' is loading.
                IsBusy = True

                SetupTickerData(str_ticker, strDescription, dblPeriod, columns, datasource, InputDateTime.ToOADate)


                ' Offset is the number of whole days back plus one. A start date three days before
                ' today gives 3 + 1 = 4.
                Dim days_shift As TimeSpan = DateTime.Today.Subtract(InputDateTime.Date)

                Dim dayOffset As Integer = CInt(days_shift.TotalDays) + 1
                Dim history As String = FetchRemoteData(str_ticker, dayOffset, intervalName)


                BOOL_FIRST_LOAD = True
                AddContentsToDataStream(PeriodText, str_ticker, strDescription, datasource, columns, InputDateTime, dblPeriod, history, dblPeriod)
                UpdatePercent(100)
                ' Blocks for eight seconds while the balloon stays up. IsBusy remains true during
                ' that time.
                Threading.Thread.Sleep(8000)
                HideNotification()
                Try
                    ' Key is the ticker, "|" and the negated period, for example "EURUSD|-5".
                    ' Timer updates start only once the key exists, which is after the history is
                    ' written. Repeat loads raise the count.
                    If PendingCounts.ContainsKey(str_ticker & "|" & dblPeriod) = True Then
                        PendingCounts(str_ticker & "|" & dblPeriod) += 1

                    Else
                        PendingCounts.Add(str_ticker & "|" & dblPeriod, 1)
                    End If
                Catch countEx As Exception

                End Try

                IsBusy = False
            Catch ex As Exception
                IsBusy = False
                ' Only a period that is not a number shows the "not found" balloon. Missing fields
                ' and ParseDate's wrapped error end here silently.
                If TypeOf ex Is FormatException Then
                    ShowNotification("Data Stream not found.", System.Windows.Forms.ToolTipIcon.Error)
                    UpdatePercent(100)
                    Application.DoEvents()
                    Threading.Thread.Sleep(8000)
                    HideNotification()
                End If

            End Try

            BOOL_FIRST_LOAD = False

        ElseIf InStr(InputBox.Text, RemoveTickerCommand) Then

            Dim input() As String = Split(InputBox.Text, DelimiterToken)
            ' Only the part before the first "&" is used as the ticker.
            Dim ticker As String = Split(input(1), "&")(0)


            ' did user ask us to remove it

            Dim PeriodValue As Single = Single.Parse(input(2)) * -1

            ' Reference-counted removal. Counts above one drop by one. At one the key is removed,
            ' so the timer stops requesting that symbol for that period. Unknown keys are ignored.
            If PendingCounts.ContainsKey(ticker & "|" & PeriodValue) = True Then
                ' refrence count it
                If PendingCounts(ticker & "|" & PeriodValue) > 1 Then

                    PendingCounts(ticker & "|" & PeriodValue) -= 1
                Else
                    PendingCounts.Remove(ticker & "|" & PeriodValue)
                End If
            End If
        ElseIf InStr(InputBox.Text, UnloadExeCommand) Then
            ' commands this program to stop sending data and shut down
            SetDataFeedhwnd(0)
            ' The handle is cleared first, so the library stops addressing the text box before the
            ' process exits.
            Application.Exit()

        End If

    End Sub
    ''' <summary>
    ''' Uses the same symbol and decimal-places value for setup and labels. Each label's index
    ''' matches its position in columns.
    ''' </summary>
    Private Sub SetupTickerData(ByVal strSymbol As String, ByVal strDescription As String, ByVal decimalPlaces As Single, ByRef columns As Collection, ByVal source As String, ByVal serialDate As Double)


        If strDescription.Length > MaxDescriptionLength Then
            strDescription = strDescription.Remove(MaxDescriptionLength)
        End If

        Dim result As Integer
        ' A failing setup call is retried once. A second failure propagates to the caller's
        ' handler.
        Try
            result = NSTSETUPDATA(strSymbol, strDescription, decimalPlaces, columns.Count, source, serialDate)
        Catch ex As Exception
            Try
                result = NSTSETUPDATA(strSymbol, strDescription, decimalPlaces, columns.Count, source, serialDate)
            Catch exs As Exception
                Throw exs
            End Try
        End Try

        ' Collection indexes start at 1, so labels go to rows 1 through Count: Open, Low, High.
        For i As Integer = 1 To columns.Count
            result = NSTSETLABEL(strSymbol, decimalPlaces, i, columns(i))
        Next

    End Sub

    ''' <summary>
    ''' Shows an info balloon, then downloads synchronously. "^" is removed from the symbol and
    ''' interval before the query string is built. Network errors propagate to the caller.
    ''' </summary>
    Public Function FetchRemoteData(ByVal symbol_id As String, ByVal mOffset As String, ByVal interval As String) As String

        Dim strMessage As String

        strMessage = "Importing history, offset: " + mOffset + " bars " + interval + " " + symbol_id
        ShowNotification(strMessage, ToolTipIcon.Info)

        Dim strURL As String = "http://feed.example/bridge/history.php?symbol=" + symbol_id.Replace("^", "") + "&offset=" + mOffset + "&interval=" + interval.Replace("^", "")
        Dim strData As String
        Dim client As Net.WebClient = New Net.WebClient
        strData = client.DownloadString(strURL)


        Return strData

    End Function
    ''' <summary>
    ''' Splits the history into newline rows of "|" fields. Field 1 is the date, 2 is close, 3 is
    ''' open, 4 is high and 5 is low.
    ''' </summary>
    Private Sub AddContentsToDataStream(ByVal strPeriod As String, ByVal strSymbol As String, ByVal strDescription As String, ByVal strSource As String, ByRef columns As Collection, ByVal tsLastUpdate As DateTime, ByVal PosValue As Single, ByVal history As String, ByVal keyPeriod As String)

        IsBusy = True

        Dim key As String = strSymbol

        Dim rows() As String = history.Split(vbLf)

        Dim i As Integer
        ' Walks from the last row down to index 1, so row 0 is never read. Any row that fails to
        ' convert is skipped by the empty catch.
        For i = rows.Length - 1 To 1 Step -1
            Try

                Dim strData() As String = rows(i).Split("|")
                Dim close As Double = CDbl(strData(2))
                Dim open As Double = CDbl(strData(3))
                Dim high As Double = CDbl(strData(4))
                Dim low As Double = CDbl(strData(5))
                Dim Date1 As DateTime

                ' If the date does not parse, Date1 stays at DateTime.MinValue. The check below
                ' then filters it out.
                Date.TryParse(strData(1), Date1)
                Dim serial_date As Double = Date1.ToOADate
                ' Only bars strictly later than the requested start time are written. A bar
                ' exactly at that time is skipped.
                If ((Date1 - tsLastUpdate).TotalSeconds) > 0 Then


                    ' to add the date to the Metadata
                    Dim result As Integer

                    ' 1 is reserved for DateTime

                    result = NSTSETVALUE(key, PosValue, 1, serial_date)
                    ' Each bar becomes four committed rows with the same timestamp, in the order
                    ' close, open, high, low. Position 2 holds the price and position 3 is written
                    ' as 0.
                    result = NSTSETVALUE(key, PosValue, 2, close)

                    ' to add the MetaData

                    result = NSTSETVALUE(key, PosValue, 3, 0)
                    result = NSTCOMMITROW(key, PosValue)


                    ' to add the date to the Metadata

                    result = NSTSETVALUE(key, PosValue, 1, serial_date)
                    result = NSTSETVALUE(key, PosValue, 2, open)

                    ' to add the MetaData

                    result = NSTSETVALUE(key, PosValue, 3, 0)
                    result = NSTCOMMITROW(key, PosValue)


                    ' to add the date to the Metadata
                    result = NSTSETVALUE(key, PosValue, 1, serial_date)
                    result = NSTSETVALUE(key, PosValue, 2, high)

                    ' to add the MetaData

                    result = NSTSETVALUE(key, PosValue, 3, 0)
                    result = NSTCOMMITROW(key, PosValue)


                    ' to add the date to the Metadata
                    result = NSTSETVALUE(key, PosValue, 1, serial_date)
                    result = NSTSETVALUE(key, PosValue, 2, low)

                    ' to add the MetaData

                    result = NSTSETVALUE(key, PosValue, 3, 0)
                    result = NSTCOMMITROW(key, PosValue)
                End If
            Catch ex As Exception
                ' do nothing because of an error
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Fetches quotes for all pending symbols and hands any non-empty reply on for writing. The
    ''' reply is discarded if a load is in progress.
    ''' </summary>
    Public Sub OnTimerTick(ByVal state As Object)
        Dim strResponse As String = FetchPendingQuotes()
        If strResponse <> "" Then
            ProcessDownloadedRows(strResponse)
        End If
    End Sub

    Public Function GetFirstField(ByVal strKey As String) As String
        Dim parts() As String
        parts = strKey.Split("|")
        Return parts(0)
    End Function

    ''' <summary>
    ''' Joins the first field of every key with "|". A symbol pending under two periods appears
    ''' twice. Any error, or having no keys at all, returns an empty string.
    ''' </summary>
    Public Function FetchPendingQuotes() As String
        Dim strSymbols As String
        Try
            Dim bHasKeys As Boolean = False
            Dim bFirst As Boolean
            bFirst = False
            For Each strKey As String In PendingCounts.Keys
                If Not bFirst Then
                    strSymbols = GetFirstField(strKey)
                    bHasKeys = True
                    bFirst = True
                Else
                    strSymbols = strSymbols & "|" & GetFirstField(strKey)
                End If
            Next
            If bHasKeys Then
                Dim strData As String
                Dim strURL As String = "http://feed.example/bridge/quotes.php?s=" & strSymbols
                Dim client As Net.WebClient = New Net.WebClient
                strData = client.DownloadString(strURL)
                Return strData
            End If
        Catch ex As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Row 0 of the reply is skipped. Each later row is symbol|bid|ask|date.
    ''' </summary>
    Public Sub ProcessDownloadedRows(ByVal strData As String)
        If IsBusy Then
            Return
        End If

        Dim rows() As String
        Dim i As Integer
        Dim fields() As String
        Dim strAsk As String
        Dim serial_date As Double
        Dim strBid As String
        Dim price As Double
        Dim symbol As String
        Dim result As Integer
        Dim strDate As String
        Dim rowDate As DateTime
        Dim keyParts() As String
        Dim objKey As Object
        Dim period As Single

        rows = strData.Split(vbLf)
        For i = 1 To rows.Length - 1
            Try
                fields = rows(i).Split("|")
                symbol = fields(0)
                strBid = fields(1)
                strAsk = fields(2)
                strDate = fields(3)
                ' Rows whose date does not parse are skipped without writing anything.
                If Not DateTime.TryParse(strDate, rowDate) Then Continue For
                serial_date = rowDate.ToOADate
                ' Thousands separators are removed before Val. For example, bid "1,234.5" and ask
                ' "1,235.5" give (1234.5 + 1235.5) / 2 = 1235.
                price = Val(strBid.Replace(",", "")) + Val(strAsk.Replace(",", ""))
                price /= 2
                For Each objKey In PendingCounts.Keys
                    keyParts = objKey.ToString.Split("|")
                    ' The row is written under the symbol from the response, once for each of
                    ' its pending periods.
                    If symbol = keyParts(0) Then
                        ' The period is read back from the key text, for example "-5" from
                        ' "EURUSD|-5". This matches the value used when the stream was set up.
                        period = CSng(keyParts(1))
                        result = NSTSETVALUE(symbol, period, 1, serial_date)
                        result = NSTSETVALUE(symbol, period, 2, price)
                        result = NSTSETVALUE(symbol, period, 3, 0)
                        result = NSTCOMMITROW(symbol, period)
                    End If
                Next
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Pairs a symbol with a single-precision value.
    ''' </summary>
    Public Structure TickerRow
        Public Symbol As String
        Public Value As Single
    End Structure

End Module
