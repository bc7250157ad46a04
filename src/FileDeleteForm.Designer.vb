<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileDeleteForm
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.StatusBarLabel = New System.Windows.Forms.Label
        Me.CancelButton = New System.Windows.Forms.Button
        Me.ExecuteButton = New System.Windows.Forms.Button
        Me.TitleLabel = New System.Windows.Forms.Label
        Me.DeleteFileLabel = New System.Windows.Forms.Label
        Me.DeleteFileCaptionLabel = New System.Windows.Forms.Label
        Me.ServerNameLabel = New System.Windows.Forms.Label
        Me.AllStorageCheckBox = New System.Windows.Forms.CheckBox
        Me.NoteLabel = New System.Windows.Forms.Label
        Me.GuideLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'StatusBarLabel
        '
        Me.StatusBarLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusBarLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StatusBarLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.StatusBarLabel.ForeColor = System.Drawing.Color.Blue
        Me.StatusBarLabel.Location = New System.Drawing.Point(3, 177)
        Me.StatusBarLabel.Name = "lblStatusBar"
        Me.StatusBarLabel.Size = New System.Drawing.Size(302, 21)
        Me.StatusBarLabel.TabIndex = 2064
        Me.StatusBarLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Location = New System.Drawing.Point(386, 180)
        Me.CancelButton.Name = "btnキャンセル"
        Me.CancelButton.Size = New System.Drawing.Size(57, 21)
        Me.CancelButton.TabIndex = 2066
        Me.CancelButton.Text = "ｷｬﾝｾﾙ"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'ExecuteButton
        '
        Me.ExecuteButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExecuteButton.Location = New System.Drawing.Point(305, 180)
        Me.ExecuteButton.Name = "btn実行"
        Me.ExecuteButton.Size = New System.Drawing.Size(80, 21)
        Me.ExecuteButton.TabIndex = 2069
        Me.ExecuteButton.Text = "削除実行"
        Me.ExecuteButton.UseVisualStyleBackColor = True
        '
        'TitleLabel
        '
        Me.TitleLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TitleLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TitleLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TitleLabel.ForeColor = System.Drawing.Color.Blue
        Me.TitleLabel.Location = New System.Drawing.Point(0, 0)
        Me.TitleLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.TitleLabel.Name = "lblTitle"
        Me.TitleLabel.Size = New System.Drawing.Size(446, 26)
        Me.TitleLabel.TabIndex = 2075
        Me.TitleLabel.Text = "ファイル削除処理"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'DeleteFileLabel
        '
        Me.DeleteFileLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeleteFileLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DeleteFileLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DeleteFileLabel.ForeColor = System.Drawing.Color.Black
        Me.DeleteFileLabel.Location = New System.Drawing.Point(68, 96)
        Me.DeleteFileLabel.Name = "LblDeleteFile"
        Me.DeleteFileLabel.Size = New System.Drawing.Size(373, 56)
        Me.DeleteFileLabel.TabIndex = 2076
        Me.DeleteFileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DeleteFileCaptionLabel
        '
        Me.DeleteFileCaptionLabel.AutoSize = True
        Me.DeleteFileCaptionLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.DeleteFileCaptionLabel.Location = New System.Drawing.Point(4, 100)
        Me.DeleteFileCaptionLabel.Name = "Label4"
        Me.DeleteFileCaptionLabel.Size = New System.Drawing.Size(63, 12)
        Me.DeleteFileCaptionLabel.TabIndex = 2079
        Me.DeleteFileCaptionLabel.Text = "削除ファイル"
        '
        'ServerNameLabel
        '
        Me.ServerNameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ServerNameLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ServerNameLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ServerNameLabel.ForeColor = System.Drawing.Color.Black
        Me.ServerNameLabel.Location = New System.Drawing.Point(68, 76)
        Me.ServerNameLabel.Name = "LblServerName"
        Me.ServerNameLabel.Size = New System.Drawing.Size(373, 20)
        Me.ServerNameLabel.TabIndex = 2081
        Me.ServerNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AllStorageCheckBox
        '
        Me.AllStorageCheckBox.AutoSize = True
        Me.AllStorageCheckBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.AllStorageCheckBox.Location = New System.Drawing.Point(68, 156)
        Me.AllStorageCheckBox.Name = "ChkAllFG"
        Me.AllStorageCheckBox.Size = New System.Drawing.Size(257, 16)
        Me.AllStorageCheckBox.TabIndex = 2080
        Me.AllStorageCheckBox.Text = "他の同期しているオンラインストレージも削除する。"
        Me.AllStorageCheckBox.UseVisualStyleBackColor = True
        '
        'NoteLabel
        '
        Me.NoteLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.NoteLabel.Location = New System.Drawing.Point(68, 52)
        Me.NoteLabel.Name = "Label3"
        Me.NoteLabel.Size = New System.Drawing.Size(360, 20)
        Me.NoteLabel.TabIndex = 2078
        Me.NoteLabel.Text = "注意) 削除されたファイルは、バックアップとして、残っています。"
        '
        'GuideLabel
        '
        Me.GuideLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.GuideLabel.Location = New System.Drawing.Point(68, 32)
        Me.GuideLabel.Name = "Label2"
        Me.GuideLabel.Size = New System.Drawing.Size(272, 20)
        Me.GuideLabel.TabIndex = 2077
        Me.GuideLabel.Text = "オンラインストレージから、ファイルを削除します。"
        '
        'FileDeleteForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(445, 202)
        Me.Controls.Add(Me.ServerNameLabel)
        Me.Controls.Add(Me.AllStorageCheckBox)
        Me.Controls.Add(Me.DeleteFileCaptionLabel)
        Me.Controls.Add(Me.NoteLabel)
        Me.Controls.Add(Me.GuideLabel)
        Me.Controls.Add(Me.DeleteFileLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.ExecuteButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.StatusBarLabel)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "Frm_FileDelete"
        Me.Text = "Form2"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusBarLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ExecuteButton As System.Windows.Forms.Button
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents DeleteFileLabel As System.Windows.Forms.Label
    Friend WithEvents DeleteFileCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents ServerNameLabel As System.Windows.Forms.Label
    Friend WithEvents AllStorageCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents NoteLabel As System.Windows.Forms.Label
    Friend WithEvents GuideLabel As System.Windows.Forms.Label
End Class
