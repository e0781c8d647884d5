Imports System.Diagnostics
Imports System.IO

Public Class AppTests
    ''' <summary>
    ''' My.Application creates Form1, whose designer stops in StringDecoder's type initializer,
    ''' since the hidden string table did not ship.
    ''' </summary>
    <Fact>
    Public Sub StartCreatesForm1AndStopsInStringDecoder()
        Dim start As New ProcessStartInfo("mono", Path.Combine(FeedProcess.Root, "002_Support", "src", "bin", "Debug", "net48", "App.exe")) With {
            .RedirectStandardError = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        Using app As Process = Process.Start(start)
            Dim errors As String = app.StandardError.ReadToEnd()
            Assert.True(app.WaitForExit(30000))
            Assert.NotEqual(0, app.ExitCode)
            Assert.Contains("The type initializer for 'Support.StringDecoder' threw an exception", errors)
            Assert.Contains("at MT4BridgebyTaltaLorOMS.Form1.InitializeComponent", errors)
        End Using
    End Sub
End Class
