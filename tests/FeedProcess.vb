Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the data feed through the README's start command, stubs/start-feed, and collects the lines
''' that NSTFEED.DLL and FeedServer print.
''' </summary>
Public NotInheritable Class FeedProcess
    Implements IDisposable

    ''' <summary>
    ''' Found once and shared by every instance and by AppTests; it is the first folder, walking up
    ''' from the test binaries, that holds stubs/start-feed.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Mod binds before +, so process ID 4321 gives a base of 18070 + 321 = 18391, and the first
    ''' feed of that run listens on 18392.
    ''' </summary>
    Private Shared NextPort As Integer = 18070 + Environment.ProcessId Mod 1000
    ''' <summary>
    ''' Interlocked.Increment gives feeds built at the same time on parallel threads distinct ports.
    ''' </summary>
    Public ReadOnly Port As Integer = Interlocked.Increment(NextPort)
    Public ReadOnly Process As Process
    ''' <summary>
    ''' Filled on the output-reading thread, so every read or write of it holds its lock.
    ''' </summary>
    Private ReadOnly Received As New List(Of String)

    Public Sub New()
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs", "start-feed")) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        ' The port reaches the start script only through the FEED_PORT environment variable.
        start.Environment("FEED_PORT") = Port.ToString()
        Process = Process.Start(start)
        ' The handler is attached before BeginOutputReadLine so no early line is lost; a null Data
        ' marks the end of output and is dropped.
        AddHandler Process.OutputDataReceived, Sub(sender, e)
                                                   If e.Data IsNot Nothing Then SyncLock Received : Received.Add(e.Data) : End SyncLock
                                               End Sub
        Process.BeginOutputReadLine()
        ' The constructor returns only once the server prints LISTEN and the feed prints its
        ' WINDOW line; if either is missing after 30 seconds, WaitFor throws TimeoutException.
        WaitFor(Function(line) line.StartsWith("LISTEN|"))
        WaitFor(Function(line) line.StartsWith("WINDOW|"))
    End Sub

    Public Shared Function FindRoot() As String
        Dim folder As String = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "stubs", "start-feed"))
            ' BaseDirectory ends in a separator, and GetDirectoryName on "a/b/" only strips it to
            ' "a/b", so TrimEnd is what makes each pass go up one level.
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Public Sub Send(ByVal request As String)
        Process.StandardInput.WriteLine(request)
        ' Flushing sends the request to the feed at once rather than leaving it in the writer's
        ' buffer.
        Process.StandardInput.Flush()
    End Sub

    Public ReadOnly Property Lines As List(Of String)
        Get
            SyncLock Received
                ' Callers get a snapshot copy, so they can index and search it while new lines
                ' keep arriving.
                Return Received.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits for the first line from index 'after' on that fits, and gives its index.</summary>
    Public Function WaitFor(ByVal fits As Func(Of String, Boolean), Optional ByVal after As Integer = 0, Optional ByVal seconds As Integer = 30) As Integer
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            ' Searching starts at index after; an after equal to the count is allowed and finds
            ' nothing, which lets tests wait for lines not yet printed.
            Dim found As Integer = Lines.FindIndex(after, Function(line) fits(line))
            If found >= 0 Then Return found
            If DateTime.Now > deadline Then Throw New TimeoutException("no fitting line in:" & vbLf & String.Join(vbLf, Lines))
            Thread.Sleep(100)
        Loop
    End Function

    Public Shared Function HistoryRequest(ByVal symbol As String, ByVal period As String, ByVal daysBack As Integer, Optional ByVal description As String = "Test") As String
        ' Fields are joined by "!@#": symbol, description, "MDF", period, the start date daysBack
        ' days before today, and "meta".
        Return String.Join("!@#", symbol, description, "MDF", period, DateTime.Today.AddDays(-daysBack).ToString("yyyy-MM-dd"), "meta")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree the start script launched, not just the script.
        If Not Process.HasExited Then Process.Kill(True)
        Process.Dispose()
    End Sub
End Class
