<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackFileDownloadForm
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatusBarLabel = New System.Windows.Forms.Label()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ExecuteButton = New System.Windows.Forms.Button()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.FileGrid = New System.Windows.Forms.DataGridView()
        Me.ServerNameLabel = New System.Windows.Forms.Label()
        Me.DownloadLabel = New System.Windows.Forms.Label()
        Me.DeleteFileLabel = New System.Windows.Forms.Label()
        Me.FileLabel = New System.Windows.Forms.Label()
        Me.PollTimer = New System.Windows.Forms.Timer(Me.components)
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.NoteLabel = New System.Windows.Forms.Label()
        CType(Me.FileGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusBarLabel
        '
        Me.StatusBarLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusBarLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StatusBarLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.StatusBarLabel.ForeColor = System.Drawing.Color.Blue
        Me.StatusBarLabel.Location = New System.Drawing.Point(3, 229)
        Me.StatusBarLabel.Name = "lblStatusBar"
        Me.StatusBarLabel.Size = New System.Drawing.Size(226, 34)
        Me.StatusBarLabel.TabIndex = 2064
        Me.StatusBarLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Location = New System.Drawing.Point(297, 233)
        Me.CancelButton.Name = "btnキャンセル"
        Me.CancelButton.Size = New System.Drawing.Size(53, 32)
        Me.CancelButton.TabIndex = 2066
        Me.CancelButton.Text = "ｷｬﾝｾﾙ"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'ExecuteButton
        '
        Me.ExecuteButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExecuteButton.Location = New System.Drawing.Point(233, 233)
        Me.ExecuteButton.Name = "btn実行"
        Me.ExecuteButton.Size = New System.Drawing.Size(64, 32)
        Me.ExecuteButton.TabIndex = 2069
        Me.ExecuteButton.Text = "実行"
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
        Me.TitleLabel.Size = New System.Drawing.Size(354, 26)
        Me.TitleLabel.TabIndex = 2075
        Me.TitleLabel.Text = "過去＆削除ファイル  ダウンロード"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FileGrid
        '
        Me.FileGrid.AllowUserToDeleteRows = False
        Me.FileGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FileGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.FileGrid.Location = New System.Drawing.Point(4, 128)
        Me.FileGrid.Name = "dgv_main"
        Me.FileGrid.RowTemplate.Height = 21
        Me.FileGrid.Size = New System.Drawing.Size(345, 95)
        Me.FileGrid.TabIndex = 2078
        '
        'ServerNameLabel
        '
        Me.ServerNameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ServerNameLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ServerNameLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ServerNameLabel.ForeColor = System.Drawing.Color.Black
        Me.ServerNameLabel.Location = New System.Drawing.Point(68, 64)
        Me.ServerNameLabel.Name = "LblServerName"
        Me.ServerNameLabel.Size = New System.Drawing.Size(281, 20)
        Me.ServerNameLabel.TabIndex = 2084
        Me.ServerNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DownloadLabel
        '
        Me.DownloadLabel.AutoSize = True
        Me.DownloadLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.DownloadLabel.Location = New System.Drawing.Point(8, 88)
        Me.DownloadLabel.Name = "Label4"
        Me.DownloadLabel.Size = New System.Drawing.Size(60, 12)
        Me.DownloadLabel.TabIndex = 2083
        Me.DownloadLabel.Text = "ダウンロード"
        '
        'DeleteFileLabel
        '
        Me.DeleteFileLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeleteFileLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DeleteFileLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DeleteFileLabel.ForeColor = System.Drawing.Color.Black
        Me.DeleteFileLabel.Location = New System.Drawing.Point(68, 84)
        Me.DeleteFileLabel.Name = "LblDeleteFile"
        Me.DeleteFileLabel.Size = New System.Drawing.Size(281, 44)
        Me.DeleteFileLabel.TabIndex = 2082
        Me.DeleteFileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FileLabel
        '
        Me.FileLabel.AutoSize = True
        Me.FileLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.FileLabel.Location = New System.Drawing.Point(8, 104)
        Me.FileLabel.Name = "Label1"
        Me.FileLabel.Size = New System.Drawing.Size(39, 12)
        Me.FileLabel.TabIndex = 2085
        Me.FileLabel.Text = "ファイル"
        '
        'PollTimer
        '
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DescriptionLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.DescriptionLabel.Location = New System.Drawing.Point(4, 32)
        Me.DescriptionLabel.Name = "Label2"
        Me.DescriptionLabel.Size = New System.Drawing.Size(270, 11)
        Me.DescriptionLabel.TabIndex = 2086
        Me.DescriptionLabel.Text = "過去の古いファイルや、削除されたファイルをダウンロードします。"
        '
        'NoteLabel
        '
        Me.NoteLabel.AutoSize = True
        Me.NoteLabel.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.NoteLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.NoteLabel.Location = New System.Drawing.Point(4, 48)
        Me.NoteLabel.Name = "Label3"
        Me.NoteLabel.Size = New System.Drawing.Size(334, 11)
        Me.NoteLabel.TabIndex = 2087
        Me.NoteLabel.Text = "削除ファイルを戻す場合、『削除も表示』をチェックし、表示、選択して下さい、"
        '
        'BackFileDownloadForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(353, 267)
        Me.Controls.Add(Me.NoteLabel)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.FileLabel)
        Me.Controls.Add(Me.ServerNameLabel)
        Me.Controls.Add(Me.DownloadLabel)
        Me.Controls.Add(Me.DeleteFileLabel)
        Me.Controls.Add(Me.FileGrid)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.ExecuteButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.StatusBarLabel)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "Frm_DownLoad_backFile"
        Me.Text = "Form2"
        CType(Me.FileGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusBarLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ExecuteButton As System.Windows.Forms.Button
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents FileGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ServerNameLabel As System.Windows.Forms.Label
    Friend WithEvents DownloadLabel As System.Windows.Forms.Label
    Friend WithEvents DeleteFileLabel As System.Windows.Forms.Label
    Friend WithEvents FileLabel As System.Windows.Forms.Label
    Friend WithEvents PollTimer As System.Windows.Forms.Timer
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents NoteLabel As System.Windows.Forms.Label
End Class
