' Dialog that confirms and runs a deletion of one file on one configured server, and reports the
' result to its caller through public fields. The caller sets SelectedIndex and TargetFileName
' before showing it; Load reads them to fill the labels and restores the saved window position.
' The execute button confirms, then passes the index, file name and all-storage checkbox to
' RemoteFileOps.w_FileDelete. It sets DeleteSucceeded from the returned status; Cancel sets it to
' 0. Every close, from either button or the window frame, asks for confirmation again and saves
' the window position.
Partial Public Class FileDeleteForm

    ''' <summary>
    ''' Index into StartupModule.Ini.Settings.Servers; it must be in range when Load runs, or
    ''' reading the server name fails.
    ''' </summary>
    Public SelectedIndex As Integer = 0
    Public TargetFileName As String = ""
    Public DeleteSucceeded As Integer = 0
    Public AppName As String = My.Application.Info.AssemblyName
    ''' <summary>
    ''' Used together with AppName as the key for both loading and saving the window position, so
    ''' both calls find the same stored entry.
    ''' </summary>
    Private Const wnd As String = "_DeleteFile"  '画面名用
    Dim TextHelper As New BackupSettings

    Public Sub New()
        InitializeComponent()
        AddHandler Me.KeyDown, AddressOf FileDeleteForm_KeyDown
    End Sub

    Private Sub FileDeleteForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer = 0
        Me.Text = "ファイル削除処理"
        'フォーム位置の復元
        StartupModule.Sync.LoadFormSettings(Me, AppName, wnd, 460, 240, 0, 0)

        ' Lets the form see key events before the focused control, so the Enter handlers below
        ' apply to every field.
        Me.KeyPreview = True                              'キー入力

        Me.ServerNameLabel.Text = StartupModule.Ini.Settings.Servers(Me.SelectedIndex).DisplayName
        Me.DeleteFileLabel.Text = Me.TargetFileName

        ' Checked by default, so all storages are targeted unless the user clears it; the value
        ' becomes the third argument to w_FileDelete.
        Me.AllStorageCheckBox.Checked = True
    End Sub

    Private Sub FileDeleteForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim mdButton As DialogResult

        ' Answering No cancels the close and skips saving the position; this also happens when
        ' Execute or Cancel calls Close.
        mdButton = MessageBox.Show("閉じますか?", "確認", MessageBoxButtons.YesNo)
        If mdButton = DialogResult.No Then
            e.Cancel = True
            Exit Sub
        End If

        'フォーム位置の保存
        StartupModule.Sync.SaveFormSettings(Me, AppName, wnd)

        Me.Hide()
    End Sub

    Private Sub FileDeleteForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        'Enter で次の項目へ（Shift+Enter で前へ）
        If e.KeyCode = Keys.Enter Then

            Select Case Me.ActiveControl.Name

                Case "txt特記事項xxx"
                    Exit Sub

                Case "txt住棟メモxxx"
                    Exit Sub

                Case Else
                    ' Moves forward unless the modifiers are exactly Shift. Shift+Enter goes back,
                    ' while Ctrl+Enter still goes forward; wrapping is on, so it cycles through
                    ' the controls.
                    Me.SelectNextControl(Me.ActiveControl, e.Modifiers <> Keys.Shift, True, True, True)
                    e.Handled = True

            End Select
        End If

    End Sub

    Private Sub FileDeleteForm_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        If e.KeyChar = Chr(&HD) Then    'Enter:改行

            Select Case Me.ActiveControl.Name

                Case "txt特記事項xxx"
                    Exit Sub

                Case "txt住棟メモxxx"
                    Exit Sub

                Case Else
                    ' Marking the carriage return handled stops it from reaching the focused
                    ' control after KeyDown has moved focus.
                    e.Handled = True      '改行コード入力処理済

            End Select
        End If

    End Sub

    Private Sub btn実行_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Dim mdButton As Integer
        Dim mFileName As String = Me.DeleteFileLabel.Text, Sts As Integer = 0

        mdButton = MessageBox.Show("ファイルを削除しますか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If mdButton <> DialogResult.Yes Then
            Exit Sub
        End If

        Me.StatusBarLabel.Text = "削除処理開始。。"
        Sts = RemoteFileOps.w_FileDelete(Me.SelectedIndex, Me.TargetFileName, Me.AllStorageCheckBox.Checked, Nothing, Nothing)

        ' Only a positive status counts as success; zero or a negative status shows no message and
        ' leaves DeleteSucceeded at 0.
        If Sts > 0 Then
            MessageBox.Show("論理削除  完了。" + vbNewLine + vbNewLine + "注意）" +
                            "オンラインストレージには、残しています。" + vbNewLine + vbNewLine +
                            "         後で、戻すことが可能です。",
                            "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Me.DeleteSucceeded = If(Sts > 0, 1, 0)
        Me.Close()
    End Sub

    'ｷｬﾝｾﾙ
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DeleteSucceeded = 0
        Me.Close()
    End Sub
End Class
