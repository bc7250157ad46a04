''' <summary>
''' Runs a tray-only status window that never takes focus or shows in the taskbar. On load, it shows
''' a balloon and then starts a one-second timer. Each tick puts the current upload name in the
''' tooltip and switches between the two icons captured in New, so the tray icon blinks. Closing
''' stops the timer and hides the tray icon.
''' </summary>
Public Class TrayStatusForm

    Private tickCount As Integer = 0

    ''' <summary>点滅に使うアイコンの組（New でリソースから設定する）</summary>
    Private ReadOnly f As New TrayIconHolder

    Private Class TrayIconHolder
        Public ReadOnly TrayIconSet As New TrayIconPair
    End Class

    Private Class TrayIconPair
        Public IconNormal As Icon       '通常: リソースの NotifyIcon1.Icon
        Public IconAlternate As Icon    '交互: リソースの $this.Icon
    End Class

    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosing, AddressOf TrayStatusForm_FormClosing
        ' Captured here because Load overwrites TrayIcon.Icon, and each tick swaps it afterwards.
        f.TrayIconSet.IconNormal = TrayIcon.Icon
        f.TrayIconSet.IconAlternate = Me.Icon
    End Sub

    Private Sub TrayStatusForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        '閉じるときはトレイからアイコンを消す
        PollTimer.Stop()
        TrayIcon.Visible = False
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub TrayStatusForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Top = 1
        Me.Left = 1
        ShowInTaskbar = False
        TrayIcon.Icon = f.TrayIconSet.IconNormal
        TrayIcon.BalloonTipIcon = ToolTipIcon.None
        TrayIcon.BalloonTipText = "."
        TrayIcon.BalloonTipTitle = "Fonline"
        TrayIcon.ShowBalloonTip(500)
        TrayIcon.Visible = True
        Application.DoEvents()
        PollTimer.Interval = 1000
        PollTimer.Start()
    End Sub

    Private Sub PollTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PollTimer.Tick
        ShowInTaskbar = False
        ' Names longer than 34 characters are cut to their first 30. A 40-character name shows 30
        ' characters, while a 33-character name shows whole.
        If AppGlobals.CurrentUploadName.Length > 34 Then
            TrayIcon.Text = AppGlobals.CurrentUploadName.Substring(0, 30)
        Else
            TrayIcon.Text = AppGlobals.CurrentUploadName
        End If
        tickCount = tickCount + 1
        ' The reset keeps the counter bounded. Even counts show the alternate icon and odd counts
        ' show the normal one.
        If tickCount > 10000 Then
            tickCount = 0
        End If
        If tickCount Mod 2 = 0 Then
            TrayIcon.Icon = f.TrayIconSet.IconAlternate
        Else
            TrayIcon.Icon = f.TrayIconSet.IconNormal
        End If
    End Sub

End Class
