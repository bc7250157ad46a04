''' <summary>
''' Shows a wait screen that counts down WaitSeconds, showing the seconds left in the status bar,
''' and then closes itself. The whole countdown runs inside Load, and FormClosing cancels every
''' close until wEndCode is set.
''' </summary>
Public Class WaitForm

    ' **************************************************************
    ' *  共通変数
    ' **************************************************************
    Public WaitSeconds As Integer = 180
    Public Message As String = "暫くお待ち下さい。"
    Dim ElapsedSec As Integer = 100
    Dim wEndCode As Integer = 0

    Dim B_CONVERT As New BackupSettings()

    Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Private Sub WaitForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim wWidth As Integer
        Dim wHeight As Integer

        wWidth = Windows.Forms.SystemInformation.WorkingArea.Width
        wHeight = Windows.Forms.SystemInformation.WorkingArea.Height

        ' Centres the form in the working area: a width of 1920 and a form width of 400 give X =
        ' 760.
        Me.Location = New Point((wWidth - Me.Width) / 2, (wHeight - Me.Height) / 2)

        MessageLabel.Text = Message
        StatusBarLabel.Text = ""

        ElapsedSec = WaitSeconds

        Me.Show()

        Call Proc_１秒カウントダウン()

        wEndCode = 1

        Me.Close()

    End Sub

    Private Sub Proc_１秒カウントダウン()

        Dim wTime As Integer

        wTime = System.Environment.TickCount And Integer.MaxValue

        Do While ElapsedSec > 0

            Dim wDiff As Integer

            ' Whole seconds since the start, rounded by CInt: 2400 ms gives 2, so with 180 seconds
            ' the label shows 178.
            wDiff = CInt(((System.Environment.TickCount And Integer.MaxValue) - wTime) / 1000)

            ElapsedSec = WaitSeconds - wDiff

            If (ElapsedSec <= 0) Then
                Exit Do
            End If

            StatusBarLabel.Text = "残り時間  " & ElapsedSec
            StatusBarLabel.Refresh()

            ' Lets the form repaint and handle input while this loop holds the Load handler.
            Application.DoEvents()

            B_CONVERT.Sleep(1000)

        Loop

        ' Set before Close so that FormClosing lets the close through.
        wEndCode = 1

        Me.Close()

    End Sub

    Private Sub WaitForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' While the countdown runs, any attempt to close the form is refused.
        If wEndCode = 0 Then
            e.Cancel = True
        End If

    End Sub

End Class
