<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PasswordForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CancelButton = New System.Windows.Forms.Button
        Me.OkButton = New System.Windows.Forms.Button
        Me.PasswordTextBox = New System.Windows.Forms.TextBox
        Me.PasswordLabel = New System.Windows.Forms.Label
        Me.DescriptionLabel1 = New System.Windows.Forms.Label
        Me.DescriptionLabel2 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(216, 76)
        Me.CancelButton.Name = "btnキャンセル"
        Me.CancelButton.Size = New System.Drawing.Size(68, 20)
        Me.CancelButton.TabIndex = 2057
        Me.CancelButton.Text = "キャンセル"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(8, 76)
        Me.OkButton.Name = "btn実行"
        Me.OkButton.Size = New System.Drawing.Size(208, 20)
        Me.OkButton.TabIndex = 2058
        Me.OkButton.Text = "ＯＫ"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.AllowDrop = True
        Me.PasswordTextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.PasswordTextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.PasswordTextBox.Location = New System.Drawing.Point(92, 48)
        Me.PasswordTextBox.Name = "txtAppPssWard"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(196, 20)
        Me.PasswordTextBox.TabIndex = 2055
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.PasswordLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.PasswordLabel.Location = New System.Drawing.Point(8, 52)
        Me.PasswordLabel.Name = "Label1"
        Me.PasswordLabel.Size = New System.Drawing.Size(77, 13)
        Me.PasswordLabel.TabIndex = 2060
        Me.PasswordLabel.Text = "パスワード"
        Me.PasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DescriptionLabel1
        '
        Me.DescriptionLabel1.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DescriptionLabel1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.DescriptionLabel1.Location = New System.Drawing.Point(8, 0)
        Me.DescriptionLabel1.Name = "Lbl説明1"
        Me.DescriptionLabel1.Size = New System.Drawing.Size(280, 21)
        Me.DescriptionLabel1.TabIndex = 2061
        Me.DescriptionLabel1.Text = "パスワード"
        Me.DescriptionLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'DescriptionLabel2
        '
        Me.DescriptionLabel2.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DescriptionLabel2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.DescriptionLabel2.Location = New System.Drawing.Point(8, 24)
        Me.DescriptionLabel2.Name = "Lbl説明2"
        Me.DescriptionLabel2.Size = New System.Drawing.Size(280, 21)
        Me.DescriptionLabel2.TabIndex = 2062
        Me.DescriptionLabel2.Text = "パスワード"
        Me.DescriptionLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Frm_パスワード
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(294, 101)
        Me.Controls.Add(Me.DescriptionLabel2)
        Me.Controls.Add(Me.DescriptionLabel1)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.PasswordTextBox)
        Me.Name = "Frm_パスワード"
        Me.Text = "Form2"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel1 As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel2 As System.Windows.Forms.Label
End Class
