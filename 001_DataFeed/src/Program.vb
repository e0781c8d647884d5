Module Program
    ''' <summary>
    ''' Hands the feed's window handle to NSTFEED.DLL, then runs the message loop, with no window
    ''' shown, until UnloadEXE calls Application.Exit.
    ''' </summary>
    <STAThread()> _
    Sub Main()
        InitializeHandle()
        Application.Run()
    End Sub
End Module
