' Shows a password prompt whose description text the caller sets before display. Load copies that
' text into the labels and clears the box. OK, Return or Escape stores the entry and sets
' IsConfirmed, which the caller reads after the form closes.
Partial Public Class PasswordForm

    Public FirstDescription As String = ""
    Public SecondDescription As String = "パスワードを入力して下さい。"
    Public EnteredPassword As String = ""
    ''' <summary>
    ''' Becomes 1 only on the OK click or key-press paths. Cancel leaves it at 0.
    ''' </summary>
    Public IsConfirmed As Integer = 0

    Private DF1 As New BackupSettings()

    Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' CancelButton_Click has no Handles clause, so it is attached here once the designer
        ' controls exist.
        AddHandler CancelButton.Click, AddressOf CancelButton_Click

    End Sub

    Private Sub PasswordForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call DF1.CenterForm(Me, 1)

        Me.Text = "パスワード入力"
        DescriptionLabel1.Text = FirstDescription
        DescriptionLabel2.Text = SecondDescription
        PasswordTextBox.Text = ""

    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        ' Surrounding spaces are dropped, so a blank entry returns an empty string; the entry is compared in upper case.
        EnteredPassword = PasswordTextBox.Text.Trim().ToUpper()
        IsConfirmed = 1

        Close()

    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' IsConfirmed stays 0.
        Close()

    End Sub

    Private Sub PasswordTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles PasswordTextBox.KeyPress

        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Or e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Escape) Then

            ' Marks the key as handled so the text box does not process it.
            e.Handled = True

            EnteredPassword = PasswordTextBox.Text.Trim().ToUpper()
            IsConfirmed = 1

            Close()

        End If

    End Sub

End Class
