Namespace AppHost
    ''' <summary>
    ''' The feed's own hidden form, holding the tray icon whose balloons show the feed's status.
    ''' </summary>
    Public Class NotifyHost
        Inherits Form

        Friend WithEvents UsrNotfy As NotifyIcon

        Public Sub New()
            UsrNotfy = New NotifyIcon()
            UsrNotfy.Icon = SystemIcons.Application
        End Sub
    End Class

    ''' <summary>
    ''' Gives one shared instance of each of the feed's forms, as My.Forms gives a default instance.
    ''' </summary>
    Public Module MainForms
        Private NotifyHostInstance As Global.DataFeed.AppHost.NotifyHost

        Public ReadOnly Property NotifyHost() As Global.DataFeed.AppHost.NotifyHost
            Get
                If NotifyHostInstance Is Nothing Then
                    NotifyHostInstance = New Global.DataFeed.AppHost.NotifyHost()
                End If
                Return NotifyHostInstance
            End Get
        End Property
    End Module
End Namespace
