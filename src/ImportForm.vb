''' <summary>
''' 新しいパスワードの入力画面。
''' パスワードを２回入力し、Mode のレベルで PasswordValidator が判定する。
''' 判定に通らないときは、その理由を表示して入力に戻る。
''' </summary>
Public Class ImportForm
    Inherits Form

    '　引数項目
    Public Title As String = ""            '画面のタイトル
    Public Message As String = ""          '説明文
    Public Mode As Integer = 0             '判定レベル（PasswordValidator のレベル）
    Public MinLength As Integer = 0        '最小桁数
    Public RequireStrong As Boolean = False '桁数の判定をする
    Public Hint As String = ""             'ヒント

    '　戻り値
    Public Result As Integer = 0           '1 = OK、0 = キャンセル
    Public EnteredText As String = ""      '入力されたパスワード

    Private ReadOnly _validator As New PasswordValidator

    Friend ReadOnly MessageLabel As New Label
    Friend ReadOnly RuleLabel As New Label
    Friend ReadOnly HintLabel As New Label
    Friend ReadOnly PasswordTextBox As New TextBox
    Friend ReadOnly ConfirmTextBox As New TextBox
    Friend WithEvents OkButton As New Button
    Friend ReadOnly CancelDialogButton As New Button

    Public Sub New()
        Dim passwordLabel As New Label, confirmLabel As New Label

        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(420, 210)

        MessageLabel.SetBounds(12, 10, 396, 30)
        RuleLabel.SetBounds(12, 44, 396, 30)
        HintLabel.SetBounds(12, 78, 396, 30)
        passwordLabel.SetBounds(12, 117, 96, 20)
        passwordLabel.Text = "パスワード"
        PasswordTextBox.SetBounds(112, 114, 296, 20)
        PasswordTextBox.PasswordChar = "*"c
        confirmLabel.SetBounds(12, 145, 96, 20)
        confirmLabel.Text = "確認入力"
        ConfirmTextBox.SetBounds(112, 142, 296, 20)
        ConfirmTextBox.PasswordChar = "*"c
        OkButton.SetBounds(216, 176, 96, 24)
        OkButton.Text = "ＯＫ"
        CancelDialogButton.SetBounds(312, 176, 96, 24)
        CancelDialogButton.Text = "キャンセル"
        CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.Controls.AddRange(New Control() {MessageLabel, RuleLabel, HintLabel, passwordLabel, PasswordTextBox,
                                            confirmLabel, ConfirmTextBox, OkButton, CancelDialogButton})
        Me.AcceptButton = OkButton
        Me.CancelButton = CancelDialogButton
    End Sub

    Private Sub ImportForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rule As String = "", ruleNote As String = ""

        Me.Text = Title
        MessageLabel.Text = Message
        '使える文字と桁数の説明
        _validator.GetRuleDescription(Mode, rule, ruleNote, MinLength)
        RuleLabel.Text = rule & vbCrLf & ruleNote
        HintLabel.Text = Hint
        PasswordTextBox.Text = ""
        ConfirmTextBox.Text = ""
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim note As String = ""
        Dim password As String = PasswordTextBox.Text.Trim()

        If password <> ConfirmTextBox.Text.Trim() Then
            MessageBox.Show("確認入力が一致しません。", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If RequireStrong AndAlso password.Length < MinLength Then
            MessageBox.Show(MinLength & " 文字以上、入力して下さい。", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If _validator.ValidatePassword(Mode, password, note) = False Then
            MessageBox.Show(note, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        EnteredText = password
        Result = 1
        Close()
    End Sub

End Class
