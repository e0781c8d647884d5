' Stand-in for the trading platform's part that starts the data feed and sends it requests. It runs
' DataFeed.exe in this process on an STA thread, waits for the window handle that the feed hands to
' NSTFEED.DLL, and delivers each line of standard input as a text change of that window.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Module NstHost
    <DllImport("NSTFEED.DLL")> _
    Private Function GetDataFeedhwnd() As Long
    End Function

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: NstHost.exe path/to/DataFeed.exe")
            Return 2
        End If
        Dim feed As Assembly = Assembly.LoadFrom(args(0))
        Dim feedThread As New Thread(Sub() feed.EntryPoint.Invoke(Nothing, Nothing))
        feedThread.SetApartmentState(ApartmentState.STA)
        feedThread.IsBackground = True
        feedThread.Start()

        Dim handle As Long = 0
        While handle = 0 AndAlso feedThread.IsAlive
            Thread.Sleep(50)
            handle = GetDataFeedhwnd()
        End While

        Dim input As New Thread(Sub() DeliverRequests(Control.FromHandle(New IntPtr(handle))))
        input.IsBackground = True
        input.Start()
        feedThread.Join()
        Environment.Exit(0)
        Return 0
    End Function

    ''' <summary>
    ''' Each line becomes the window's text on the window's own thread, one at a time, as the
    ''' platform delivers requests. The end of the input ends the host.
    ''' </summary>
    Private Sub DeliverRequests(ByVal window As Control)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso window IsNot Nothing
            Try
                window.Invoke(New MethodInvoker(Sub() window.Text = line))
            Catch ex As Exception
                Console.Error.WriteLine("request failed: " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
        Environment.Exit(0)
    End Sub
End Module
