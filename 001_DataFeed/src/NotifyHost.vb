''' <summary>
''' The feed's own hidden form, holding the tray icon whose balloons show the feed's status.
''' </summary>
Public Class NotifyHost
    Inherits Form

    Friend WithEvents UserNotify As NotifyIcon

    Public Sub New()
        UserNotify = New NotifyIcon()
        UserNotify.Icon = SystemIcons.Application
    End Sub
End Class
