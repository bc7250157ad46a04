<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrayStatusForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TrayStatusForm))
        Me.LblStatusBar = New System.Windows.Forms.Label()
        Me.LblStatusFileName = New System.Windows.Forms.Label()
        Me.PollTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.SuspendLayout()
        '
        'LblStatusBar
        '
        Me.LblStatusBar.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LblStatusBar.Font = New System.Drawing.Font("ＭＳ ゴシック", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblStatusBar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblStatusBar.Location = New System.Drawing.Point(0, 36)
        Me.LblStatusBar.Name = "LblStatusBar"
        Me.LblStatusBar.Size = New System.Drawing.Size(268, 40)
        Me.LblStatusBar.TabIndex = 0
        Me.LblStatusBar.Text = "バックグランド  作業中。。。。"
        Me.LblStatusBar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblStatusFileName
        '
        Me.LblStatusFileName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LblStatusFileName.Font = New System.Drawing.Font("ＭＳ ゴシック", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblStatusFileName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblStatusFileName.Location = New System.Drawing.Point(0, 0)
        Me.LblStatusFileName.Name = "LblStatusFileName"
        Me.LblStatusFileName.Size = New System.Drawing.Size(268, 32)
        Me.LblStatusFileName.TabIndex = 1
        Me.LblStatusFileName.Text = "バックグランド  作業中。。。。"
        Me.LblStatusFileName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PollTimer
        '
        '
        'TrayIcon
        '
        Me.TrayIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.TrayIcon.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.TrayIcon.Text = "NotifyIcon1"
        Me.TrayIcon.Visible = True
        '
        'TrayStatusForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(269, 73)
        Me.Controls.Add(Me.LblStatusFileName)
        Me.Controls.Add(Me.LblStatusBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Frm_Dmy"
        Me.Opacity = 0R
        Me.Text = "FonlineB"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LblStatusBar As System.Windows.Forms.Label
    Friend WithEvents LblStatusFileName As System.Windows.Forms.Label
    Friend WithEvents PollTimer As System.Windows.Forms.Timer
    Friend WithEvents TrayIcon As System.Windows.Forms.NotifyIcon
End Class
