''' <summary>
''' システムのパスワード設定画面。
''' 現在のパスワード（in_PWLable）があるときは、その入力が合っていなければ変更できない。
''' 新しいパスワードは２回入力する。空にするとパスワードなしになる。
''' </summary>
Public Class PasswordDialog
    Inherits Form

    '　引数項目
    Public in_Title As String = ""      '画面のタイトル
    Public in_PWLable As String = ""    '現在のパスワード（空 = 未設定）
    Public in_cmnBt As Integer = 0      'ボタンの種類（0 = ＯＫ／キャンセル）
    Public in_OpenMode As Integer = 0   '画面の使い方（0 = パスワード設定）

    '　戻り値
    Public out_GBack As Integer = 0     '1 = OK、0 = キャンセル
    Public out_NewPW As String = ""     '新しいパスワード

    Friend ReadOnly CurrentTextBox As New TextBox
    Friend ReadOnly NewTextBox As New TextBox
    Friend ReadOnly ConfirmTextBox As New TextBox
    Friend WithEvents OkButton As New Button
    Friend ReadOnly CancelDialogButton As New Button
    Private ReadOnly _currentLabel As New Label

    Public Sub New()
        Dim newLabel As New Label, confirmLabel As New Label

        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(360, 140)

        _currentLabel.SetBounds(12, 15, 120, 20)
        _currentLabel.Text = "現在のパスワード"
        CurrentTextBox.SetBounds(136, 12, 212, 20)
        CurrentTextBox.PasswordChar = "*"c
        newLabel.SetBounds(12, 43, 120, 20)
        newLabel.Text = "新しいパスワード"
        NewTextBox.SetBounds(136, 40, 212, 20)
        NewTextBox.PasswordChar = "*"c
        confirmLabel.SetBounds(12, 71, 120, 20)
        confirmLabel.Text = "確認入力"
        ConfirmTextBox.SetBounds(136, 68, 212, 20)
        ConfirmTextBox.PasswordChar = "*"c
        OkButton.SetBounds(156, 104, 96, 24)
        OkButton.Text = "ＯＫ"
        CancelDialogButton.SetBounds(252, 104, 96, 24)
        CancelDialogButton.Text = "キャンセル"
        CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.Controls.AddRange(New Control() {_currentLabel, CurrentTextBox, newLabel, NewTextBox,
                                            confirmLabel, ConfirmTextBox, OkButton, CancelDialogButton})
        Me.AcceptButton = OkButton
        Me.CancelButton = CancelDialogButton
    End Sub

    Private Sub PasswordDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = in_Title
        '現在のパスワードがなければ、その入力欄は使わない
        _currentLabel.Enabled = (in_PWLable <> "")
        CurrentTextBox.Enabled = (in_PWLable <> "")
        CurrentTextBox.Text = ""
        NewTextBox.Text = ""
        ConfirmTextBox.Text = ""
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        If in_PWLable <> "" AndAlso CurrentTextBox.Text.Trim() <> in_PWLable.Trim() Then
            MessageBox.Show("現在のパスワードが違います。", in_Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If NewTextBox.Text.Trim() <> ConfirmTextBox.Text.Trim() Then
            MessageBox.Show("確認入力が一致しません。", in_Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        out_NewPW = NewTextBox.Text.Trim()
        out_GBack = 1
        Close()
    End Sub

End Class
