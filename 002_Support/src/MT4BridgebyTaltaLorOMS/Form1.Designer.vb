Namespace MT4BridgebyTaltaLorOMS
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.AxNSTOrders1 = New AxNSTOrdersAPI.AxNSTOrders()
        Me.TrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        CType(Me.AxNSTOrders1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxNSTOrders1
        '
        Me.AxNSTOrders1.Enabled = True
        Me.AxNSTOrders1.Location = New System.Drawing.Point(282, 225)
        Me.AxNSTOrders1.Name = Support.StringDecoder.GetString(182)
        Me.AxNSTOrders1.OcxState = CType(resources.GetObject(Support.StringDecoder.GetString(207)), System.Windows.Forms.AxHost.State)
        Me.AxNSTOrders1.Size = New System.Drawing.Size(50, 38)
        Me.AxNSTOrders1.TabIndex = 0
        '
        'TrayIcon
        '
        Me.TrayIcon.Icon = CType(resources.GetObject(Support.StringDecoder.GetString(250)), System.Drawing.Icon)
        Me.TrayIcon.Visible = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(0, 0)
        Me.Controls.Add(Me.AxNSTOrders1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject(Support.StringDecoder.GetString(277)), System.Drawing.Icon)
        Me.Name = Support.StringDecoder.GetString(298)
        Me.ShowInTaskbar = False
        Me.Text = Support.StringDecoder.GetString(298)
        CType(Me.AxNSTOrders1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents AxNSTOrders1 As AxNSTOrdersAPI.AxNSTOrders
    Friend WithEvents TrayIcon As System.Windows.Forms.NotifyIcon

End Class
End Namespace
