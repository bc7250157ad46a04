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
    ''' <summary>
    ''' Passed to the validator as the level for both the rule description and the check on OK.
    ''' </summary>
    Public Mode As Integer = 0             '判定レベル（PasswordValidator のレベル）
    Public MinLength As Integer = 0        '最小桁数
    ''' <summary>
    ''' MinLength is enforced on OK only when this is True, but it is passed to the rule description
    ''' in every case.
    ''' </summary>
    Public RequireStrong As Boolean = False '桁数の判定をする
    Public Hint As String = ""             'ヒント

    '　戻り値
    Public Result As Integer = 0           '1 = OK、0 = キャンセル
    ''' <summary>
    ''' Set only by a successful OK, and holds the trimmed password.
    ''' </summary>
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
        MessageLabel.SetBounds(12, 10, 396, 30)
        RuleLabel.SetBounds(12, 44, 396, 30)
        HintLabel.SetBounds(12, 78, 396, 30)
        Me.Controls.AddRange(New Control() {MessageLabel, RuleLabel, HintLabel})
        ' The two input rows start at y 114, below the three 30-pixel labels that end at 108, and
        ' the buttons sit at y 176.
        BuildPasswordForm(Me, New Size(420, 210), 114, 96, 176, {"パスワード", "確認入力"}, {PasswordTextBox, ConfirmTextBox}, OkButton, CancelDialogButton)
    End Sub

    ''' <summary>
    ''' パスワード入力画面の組立て（PasswordDialog も使う）。固定枠の画面に、captions の名前のラベルと
    ''' * で隠す入力欄 boxes の行を top から 28 ずつ下へ並べ、その下 buttonTop の右端に ＯＫ／キャンセルを置く。
    ''' 戻り値は作ったラベル（captions の順）。
    ''' </summary>
    Friend Shared Function BuildPasswordForm(ByVal form As Form, ByVal size As Size, ByVal top As Integer, ByVal labelWidth As Integer, ByVal buttonTop As Integer,
                                             ByVal captions() As String, ByVal boxes() As TextBox, ByVal okButton As Button, ByVal cancelButton As Button) As Label()
        ' One label is made per box, so captions needs at least as many entries as boxes.
        Dim labels(boxes.Length - 1) As Label

        form.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        form.MaximizeBox = False
        form.MinimizeBox = False
        form.StartPosition = FormStartPosition.CenterParent
        form.ClientSize = size
        For i As Integer = 0 To boxes.Length - 1
            labels(i) = New Label With {.Text = captions(i)}
            ' Each row is 28 pixels below the one before it, with the label 3 pixels lower than
            ' its box.
            labels(i).SetBounds(12, top + 28 * i + 3, labelWidth, 20)
            ' A box starts 4 pixels after the label column and ends 12 pixels from the right edge;
            ' with width 420 and labelWidth 96 it spans x 112 to 408.
            boxes(i).SetBounds(labelWidth + 16, top + 28 * i, size.Width - labelWidth - 28, 20)
            boxes(i).PasswordChar = "*"c
            form.Controls.AddRange(New Control() {labels(i), boxes(i)})
        Next
        ' The buttons are 96 wide with 8 pixels between them; with width 420, OK spans 216 to 312
        ' and Cancel 312 to 408, in line with the right edge of the boxes.
        okButton.SetBounds(size.Width - 204, buttonTop, 96, 24)
        okButton.Text = "ＯＫ"
        cancelButton.SetBounds(size.Width - 108, buttonTop, 96, 24)
        cancelButton.Text = "キャンセル"
        ' The Cancel DialogResult closes the dialog without touching Result, which stays 0.
        cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        form.Controls.AddRange(New Control() {okButton, cancelButton})
        ' Enter presses OK and Escape presses Cancel.
        form.AcceptButton = okButton
        form.CancelButton = cancelButton
        Return labels
    End Function

    Private Sub ImportForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rule As String = "", ruleNote As String = ""

        Me.Text = Title
        MessageLabel.Text = Message
        '使える文字と桁数の説明
        _validator.GetRuleDescription(Mode, rule, ruleNote, MinLength)
        ' The two description strings from GetRuleDescription are shown as two lines.
        RuleLabel.Text = rule & vbCrLf & ruleNote
        HintLabel.Text = Hint
        ' Both boxes are emptied on each load, so a form that is shown again starts blank.
        PasswordTextBox.Text = ""
        ConfirmTextBox.Text = ""
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim note As String = ""
        ' Both entries are trimmed, so leading and trailing spaces neither count toward the length
        ' nor get stored.
        Dim password As String = PasswordTextBox.Text.Trim()

        If password <> ConfirmTextBox.Text.Trim() Then
            MessageBox.Show("確認入力が一致しません。", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The length check runs before the validator, so a short password is reported with the
        ' length message.
        If RequireStrong AndAlso password.Length < MinLength Then
            MessageBox.Show(MinLength & " 文字以上、入力して下さい。", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The validator's note explains the failure, and the form stays open for another try.
        If _validator.ValidatePassword(Mode, password, note) = False Then
            MessageBox.Show(note, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        EnteredText = password
        ' Result is set before Close, so the caller sees 1 once ShowDialog returns.
        Result = 1
        Close()
    End Sub

End Class
