<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OdbcLogViewerForm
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
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.LogGrid = New System.Windows.Forms.DataGridView()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.PeriodComboBox = New System.Windows.Forms.ComboBox()
        Me.PeriodLabel = New System.Windows.Forms.Label()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.OldAgeLabel = New System.Windows.Forms.Label()
        Me.OldAgeComboBox = New System.Windows.Forms.ComboBox()
        Me.CleanupButton = New System.Windows.Forms.Button()
        Me.DisplayTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.DisplayTypeLabel = New System.Windows.Forms.Label()
        CType(Me.LogGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CancelButton.Location = New System.Drawing.Point(474, 205)
        Me.CancelButton.Name = "btn中止"
        Me.CancelButton.Size = New System.Drawing.Size(61, 20)
        Me.CancelButton.TabIndex = 2045
        Me.CancelButton.TabStop = False
        Me.CancelButton.Text = "キャンセル"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'LogGrid
        '
        Me.LogGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.LogGrid.Location = New System.Drawing.Point(0, 24)
        Me.LogGrid.MultiSelect = False
        Me.LogGrid.Name = "dgv"
        Me.LogGrid.RowTemplate.Height = 21
        Me.LogGrid.Size = New System.Drawing.Size(533, 179)
        Me.LogGrid.TabIndex = 2046
        '
        'StatusLabel
        '
        Me.StatusLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StatusLabel.Location = New System.Drawing.Point(0, 205)
        Me.StatusLabel.Name = "lblStatusBar"
        Me.StatusLabel.Size = New System.Drawing.Size(474, 16)
        Me.StatusLabel.TabIndex = 2047
        Me.StatusLabel.Text = "ddddddd"
        '
        'PeriodComboBox
        '
        Me.PeriodComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PeriodComboBox.FormattingEnabled = True
        Me.PeriodComboBox.Items.AddRange(New Object() {"1", "2", "3", "7", "14", "31", "90", "180", "365"})
        Me.PeriodComboBox.Location = New System.Drawing.Point(488, 0)
        Me.PeriodComboBox.Name = "CmbB期間"
        Me.PeriodComboBox.Size = New System.Drawing.Size(44, 20)
        Me.PeriodComboBox.TabIndex = 2048
        Me.PeriodComboBox.Text = "999"
        '
        'PeriodLabel
        '
        Me.PeriodLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PeriodLabel.AutoSize = True
        Me.PeriodLabel.ForeColor = System.Drawing.Color.Gray
        Me.PeriodLabel.Location = New System.Drawing.Point(456, 4)
        Me.PeriodLabel.Name = "Label1"
        Me.PeriodLabel.Size = New System.Drawing.Size(29, 12)
        Me.PeriodLabel.TabIndex = 2049
        Me.PeriodLabel.Text = "期間"
        Me.PeriodLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ExportButton
        '
        Me.ExportButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExportButton.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ExportButton.Location = New System.Drawing.Point(268, 0)
        Me.ExportButton.Name = "Btnエクセル出力"
        Me.ExportButton.Size = New System.Drawing.Size(73, 20)
        Me.ExportButton.TabIndex = 2050
        Me.ExportButton.TabStop = False
        Me.ExportButton.Text = "エクセル出力"
        Me.ExportButton.UseVisualStyleBackColor = True
        '
        'OldAgeLabel
        '
        Me.OldAgeLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OldAgeLabel.AutoSize = True
        Me.OldAgeLabel.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.OldAgeLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.OldAgeLabel.Location = New System.Drawing.Point(208, 4)
        Me.OldAgeLabel.Name = "Label68"
        Me.OldAgeLabel.Size = New System.Drawing.Size(58, 11)
        Me.OldAgeLabel.TabIndex = 2520
        Me.OldAgeLabel.Text = "日以上古い"
        '
        'OldAgeComboBox
        '
        Me.OldAgeComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OldAgeComboBox.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.OldAgeComboBox.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.OldAgeComboBox.ForeColor = System.Drawing.Color.Black
        Me.OldAgeComboBox.FormattingEnabled = True
        Me.OldAgeComboBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.OldAgeComboBox.Items.AddRange(New Object() {"10", "30", "60", "90", "150", "365"})
        Me.OldAgeComboBox.Location = New System.Drawing.Point(156, 0)
        Me.OldAgeComboBox.Name = "CmbDAV012古い"
        Me.OldAgeComboBox.Size = New System.Drawing.Size(48, 20)
        Me.OldAgeComboBox.TabIndex = 2519
        Me.OldAgeComboBox.TabStop = False
        Me.OldAgeComboBox.Text = "30"
        '
        'CleanupButton
        '
        Me.CleanupButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CleanupButton.ForeColor = System.Drawing.Color.Black
        Me.CleanupButton.Location = New System.Drawing.Point(40, 0)
        Me.CleanupButton.Name = "BtnDAV012整理"
        Me.CleanupButton.Size = New System.Drawing.Size(116, 20)
        Me.CleanupButton.TabIndex = 2518
        Me.CleanupButton.Text = "送受信テーブル整理"
        Me.CleanupButton.UseVisualStyleBackColor = True
        '
        'DisplayTypeComboBox
        '
        Me.DisplayTypeComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DisplayTypeComboBox.FormattingEnabled = True
        Me.DisplayTypeComboBox.Items.AddRange(New Object() {"ログ表示", "送受集計"})
        Me.DisplayTypeComboBox.Location = New System.Drawing.Point(376, 0)
        Me.DisplayTypeComboBox.Name = "CmbDispType"
        Me.DisplayTypeComboBox.Size = New System.Drawing.Size(76, 20)
        Me.DisplayTypeComboBox.TabIndex = 2521
        Me.DisplayTypeComboBox.Text = "ログ表示"
        '
        'DisplayTypeLabel
        '
        Me.DisplayTypeLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DisplayTypeLabel.AutoSize = True
        Me.DisplayTypeLabel.ForeColor = System.Drawing.Color.Gray
        Me.DisplayTypeLabel.Location = New System.Drawing.Point(344, 4)
        Me.DisplayTypeLabel.Name = "Label2"
        Me.DisplayTypeLabel.Size = New System.Drawing.Size(29, 12)
        Me.DisplayTypeLabel.TabIndex = 2522
        Me.DisplayTypeLabel.Text = "表示"
        Me.DisplayTypeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'OdbcLogViewerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(535, 224)
        Me.Controls.Add(Me.DisplayTypeLabel)
        Me.Controls.Add(Me.DisplayTypeComboBox)
        Me.Controls.Add(Me.OldAgeLabel)
        Me.Controls.Add(Me.OldAgeComboBox)
        Me.Controls.Add(Me.CleanupButton)
        Me.Controls.Add(Me.ExportButton)
        Me.Controls.Add(Me.PeriodLabel)
        Me.Controls.Add(Me.PeriodComboBox)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.LogGrid)
        Me.Controls.Add(Me.CancelButton)
        Me.Name = "Frm一覧参照ODBC_Log"
        Me.Text = "一覧参照 画面"
        CType(Me.LogGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents LogGrid As System.Windows.Forms.DataGridView
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents PeriodComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PeriodLabel As System.Windows.Forms.Label
    Friend WithEvents ExportButton As System.Windows.Forms.Button
    Friend WithEvents OldAgeLabel As System.Windows.Forms.Label
    Friend WithEvents OldAgeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents CleanupButton As System.Windows.Forms.Button
    Friend WithEvents DisplayTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DisplayTypeLabel As System.Windows.Forms.Label

End Class
