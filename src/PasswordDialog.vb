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
    Private ReadOnly _currentLabel As Label

    Public Sub New()
        ' Lays out the three labelled boxes and the two buttons on this form, and keeps element 0
        ' of the returned array as the label that Load enables or disables together with the
        ' current-password box.
        _currentLabel = ImportForm.BuildPasswordForm(Me, New Size(360, 140), 12, 120, 104, {"現在のパスワード", "新しいパスワード", "確認入力"},
                                                     {CurrentTextBox, NewTextBox, ConfirmTextBox}, OkButton, CancelDialogButton)(0)
    End Sub

    ''' <summary>
    ''' Load reads in_Title and in_PWLable, so the caller must set them before showing the form; the
    ''' three boxes are cleared on every load, so a reused dialog never shows earlier input.
    ''' </summary>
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
        ' Both sides are trimmed, so surrounding spaces never decide the match; when in_PWLable is
        ' empty this check is skipped and any text is accepted.
        If in_PWLable <> "" AndAlso CurrentTextBox.Text.Trim() <> in_PWLable.Trim() Then
            MessageBox.Show("現在のパスワードが違います。", in_Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Two empty boxes count as a match, so out_NewPW becomes "" and the password is removed.
        If NewTextBox.Text.Trim() <> ConfirmTextBox.Text.Trim() Then
            MessageBox.Show("確認入力が一致しません。", in_Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' This is the only place out_GBack becomes 1; closing any other way leaves it 0, and
        ' out_NewPW is meaningful only when it is 1.
        out_NewPW = NewTextBox.Text.Trim()
        out_GBack = 1
        Close()
    End Sub

End Class
