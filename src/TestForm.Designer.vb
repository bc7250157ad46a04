<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestForm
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
    '注意: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainTabControl = New System.Windows.Forms.TabControl()
        Me.GeneralTab = New System.Windows.Forms.TabPage()
        Me.WwbToDav010Button = New System.Windows.Forms.Button()
        Me.MdbDownButton = New System.Windows.Forms.Button()
        Me.MdbUpButton = New System.Windows.Forms.Button()
        Me.ElapsedTimeGroup = New System.Windows.Forms.GroupBox()
        Me.ShowBusyButton = New System.Windows.Forms.Button()
        Me.PasswordTestButton = New System.Windows.Forms.Button()
        Me.ElapsedTestButton = New System.Windows.Forms.Button()
        Me.CurrentTimeLabel = New System.Windows.Forms.Label()
        Me.CurrentTimeTextBox = New System.Windows.Forms.TextBox()
        Me.PasswordTab = New System.Windows.Forms.TabPage()
        Me.FilePasswordLabel = New System.Windows.Forms.Label()
        Me.FilePasswordTextBox = New System.Windows.Forms.TextBox()
        Me.DecryptFileNameButton = New System.Windows.Forms.Button()
        Me.EncryptFileNameButton = New System.Windows.Forms.Button()
        Me.GetLastFolderButton = New System.Windows.Forms.Button()
        Me.GetSubFolderButton = New System.Windows.Forms.Button()
        Me.SpareButton = New System.Windows.Forms.Button()
        Me.BaseLabel = New System.Windows.Forms.Label()
        Me.BaseTextBox = New System.Windows.Forms.TextBox()
        Me.FullPathConvertButton = New System.Windows.Forms.Button()
        Me.AnsLabel = New System.Windows.Forms.Label()
        Me.AnsTextBox = New System.Windows.Forms.TextBox()
        Me.FileNameLabel = New System.Windows.Forms.Label()
        Me.PathFileNameTextBox = New System.Windows.Forms.TextBox()
        Me.UnusedTab3 = New System.Windows.Forms.TabPage()
        Me.UnusedTab4 = New System.Windows.Forms.TabPage()
        Me.UnusedTab5 = New System.Windows.Forms.TabPage()
        Me.UnusedTab6 = New System.Windows.Forms.TabPage()
        Me.UnusedTab7 = New System.Windows.Forms.TabPage()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.SecondDiffButton = New System.Windows.Forms.Button()
        Me.GetTime1Button = New System.Windows.Forms.Button()
        Me.GetTime2Button = New System.Windows.Forms.Button()
        Me.Time1Label = New System.Windows.Forms.Label()
        Me.Time2Label = New System.Windows.Forms.Label()
        Me.MainTabControl.SuspendLayout()
        Me.GeneralTab.SuspendLayout()
        Me.ElapsedTimeGroup.SuspendLayout()
        Me.PasswordTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainTabControl
        '
        Me.MainTabControl.Controls.Add(Me.GeneralTab)
        Me.MainTabControl.Controls.Add(Me.PasswordTab)
        Me.MainTabControl.Controls.Add(Me.UnusedTab3)
        Me.MainTabControl.Controls.Add(Me.UnusedTab4)
        Me.MainTabControl.Controls.Add(Me.UnusedTab5)
        Me.MainTabControl.Controls.Add(Me.UnusedTab6)
        Me.MainTabControl.Controls.Add(Me.UnusedTab7)
        Me.MainTabControl.Location = New System.Drawing.Point(4, 4)
        Me.MainTabControl.Name = "TabControl1"
        Me.MainTabControl.SelectedIndex = 0
        Me.MainTabControl.Size = New System.Drawing.Size(580, 352)
        Me.MainTabControl.TabIndex = 0
        '
        'GeneralTab
        '
        Me.GeneralTab.Controls.Add(Me.Time2Label)
        Me.GeneralTab.Controls.Add(Me.Time1Label)
        Me.GeneralTab.Controls.Add(Me.GetTime2Button)
        Me.GeneralTab.Controls.Add(Me.GetTime1Button)
        Me.GeneralTab.Controls.Add(Me.SecondDiffButton)
        Me.GeneralTab.Controls.Add(Me.WwbToDav010Button)
        Me.GeneralTab.Controls.Add(Me.MdbDownButton)
        Me.GeneralTab.Controls.Add(Me.MdbUpButton)
        Me.GeneralTab.Controls.Add(Me.ElapsedTimeGroup)
        Me.GeneralTab.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTab.Name = "TabPage1"
        Me.GeneralTab.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTab.Size = New System.Drawing.Size(572, 326)
        Me.GeneralTab.TabIndex = 0
        Me.GeneralTab.Text = "TabPage1"
        Me.GeneralTab.UseVisualStyleBackColor = True
        '
        'WwbToDav010Button
        '
        Me.WwbToDav010Button.Location = New System.Drawing.Point(24, 124)
        Me.WwbToDav010Button.Name = "BtnWwbToDAV010"
        Me.WwbToDav010Button.Size = New System.Drawing.Size(96, 20)
        Me.WwbToDav010Button.TabIndex = 4
        Me.WwbToDav010Button.Text = "WwbToDAV010"
        Me.WwbToDav010Button.UseVisualStyleBackColor = True
        '
        'MdbDownButton
        '
        Me.MdbDownButton.Location = New System.Drawing.Point(24, 68)
        Me.MdbDownButton.Name = "Btn管理mdb_Dn"
        Me.MdbDownButton.Size = New System.Drawing.Size(96, 20)
        Me.MdbDownButton.TabIndex = 3
        Me.MdbDownButton.Text = "管理mdb_Dn"
        Me.MdbDownButton.UseVisualStyleBackColor = True
        '
        'MdbUpButton
        '
        Me.MdbUpButton.Location = New System.Drawing.Point(24, 36)
        Me.MdbUpButton.Name = "Btn管理mdb_Up"
        Me.MdbUpButton.Size = New System.Drawing.Size(104, 24)
        Me.MdbUpButton.TabIndex = 2
        Me.MdbUpButton.Text = "管理mdb_Up"
        Me.MdbUpButton.UseVisualStyleBackColor = True
        '
        'ElapsedTimeGroup
        '
        Me.ElapsedTimeGroup.Controls.Add(Me.ShowBusyButton)
        Me.ElapsedTimeGroup.Controls.Add(Me.PasswordTestButton)
        Me.ElapsedTimeGroup.Controls.Add(Me.ElapsedTestButton)
        Me.ElapsedTimeGroup.Controls.Add(Me.CurrentTimeLabel)
        Me.ElapsedTimeGroup.Controls.Add(Me.CurrentTimeTextBox)
        Me.ElapsedTimeGroup.Location = New System.Drawing.Point(280, 12)
        Me.ElapsedTimeGroup.Name = "GroupBox1"
        Me.ElapsedTimeGroup.Size = New System.Drawing.Size(284, 152)
        Me.ElapsedTimeGroup.TabIndex = 1
        Me.ElapsedTimeGroup.TabStop = False
        Me.ElapsedTimeGroup.Text = "時間経過テスト"
        '
        'ShowBusyButton
        '
        Me.ShowBusyButton.Location = New System.Drawing.Point(28, 112)
        Me.ShowBusyButton.Name = "Btn通信中表示"
        Me.ShowBusyButton.Size = New System.Drawing.Size(148, 24)
        Me.ShowBusyButton.TabIndex = 2165
        Me.ShowBusyButton.Text = "通信中表示"
        Me.ShowBusyButton.UseVisualStyleBackColor = True
        '
        'PasswordTestButton
        '
        Me.PasswordTestButton.Location = New System.Drawing.Point(28, 88)
        Me.PasswordTestButton.Name = "Btnパスワード入力テスト"
        Me.PasswordTestButton.Size = New System.Drawing.Size(148, 24)
        Me.PasswordTestButton.TabIndex = 2164
        Me.PasswordTestButton.Text = "パスワード入力"
        Me.PasswordTestButton.UseVisualStyleBackColor = True
        '
        'ElapsedTestButton
        '
        Me.ElapsedTestButton.Location = New System.Drawing.Point(24, 52)
        Me.ElapsedTestButton.Name = "Btn時間経過テスト"
        Me.ElapsedTestButton.Size = New System.Drawing.Size(184, 24)
        Me.ElapsedTestButton.TabIndex = 2163
        Me.ElapsedTestButton.TabStop = False
        Me.ElapsedTestButton.Text = "時間経過テスト"
        Me.ElapsedTestButton.UseVisualStyleBackColor = True
        '
        'CurrentTimeLabel
        '
        Me.CurrentTimeLabel.AutoSize = True
        Me.CurrentTimeLabel.Location = New System.Drawing.Point(20, 28)
        Me.CurrentTimeLabel.Name = "Label68"
        Me.CurrentTimeLabel.Size = New System.Drawing.Size(87, 12)
        Me.CurrentTimeLabel.TabIndex = 2142
        Me.CurrentTimeLabel.Text = "現在時間HHMM"
        '
        'CurrentTimeTextBox
        '
        Me.CurrentTimeTextBox.AllowDrop = True
        Me.CurrentTimeTextBox.Font = New System.Drawing.Font("ＭＳ 明朝", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CurrentTimeTextBox.Location = New System.Drawing.Point(132, 24)
        Me.CurrentTimeTextBox.Name = "Txt現在時間"
        Me.CurrentTimeTextBox.Size = New System.Drawing.Size(74, 22)
        Me.CurrentTimeTextBox.TabIndex = 2141
        '
        'PasswordTab
        '
        Me.PasswordTab.Controls.Add(Me.FilePasswordLabel)
        Me.PasswordTab.Controls.Add(Me.FilePasswordTextBox)
        Me.PasswordTab.Controls.Add(Me.DecryptFileNameButton)
        Me.PasswordTab.Controls.Add(Me.EncryptFileNameButton)
        Me.PasswordTab.Controls.Add(Me.GetLastFolderButton)
        Me.PasswordTab.Controls.Add(Me.GetSubFolderButton)
        Me.PasswordTab.Controls.Add(Me.SpareButton)
        Me.PasswordTab.Controls.Add(Me.BaseLabel)
        Me.PasswordTab.Controls.Add(Me.BaseTextBox)
        Me.PasswordTab.Controls.Add(Me.FullPathConvertButton)
        Me.PasswordTab.Controls.Add(Me.AnsLabel)
        Me.PasswordTab.Controls.Add(Me.AnsTextBox)
        Me.PasswordTab.Controls.Add(Me.FileNameLabel)
        Me.PasswordTab.Controls.Add(Me.PathFileNameTextBox)
        Me.PasswordTab.Location = New System.Drawing.Point(4, 22)
        Me.PasswordTab.Name = "TabPage2"
        Me.PasswordTab.Padding = New System.Windows.Forms.Padding(3)
        Me.PasswordTab.Size = New System.Drawing.Size(572, 326)
        Me.PasswordTab.TabIndex = 1
        Me.PasswordTab.Text = "TabPage2"
        Me.PasswordTab.UseVisualStyleBackColor = True
        '
        'FilePasswordLabel
        '
        Me.FilePasswordLabel.AutoSize = True
        Me.FilePasswordLabel.Location = New System.Drawing.Point(300, 96)
        Me.FilePasswordLabel.Name = "Label4"
        Me.FilePasswordLabel.Size = New System.Drawing.Size(73, 12)
        Me.FilePasswordLabel.TabIndex = 2156
        Me.FilePasswordLabel.Text = "FilePassword"
        '
        'FilePasswordTextBox
        '
        Me.FilePasswordTextBox.AllowDrop = True
        Me.FilePasswordTextBox.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FilePasswordTextBox.Location = New System.Drawing.Point(380, 88)
        Me.FilePasswordTextBox.Name = "TxtFilePassword"
        Me.FilePasswordTextBox.Size = New System.Drawing.Size(136, 22)
        Me.FilePasswordTextBox.TabIndex = 2155
        '
        'DecryptFileNameButton
        '
        Me.DecryptFileNameButton.Location = New System.Drawing.Point(296, 148)
        Me.DecryptFileNameButton.Name = "Btnファイル名復号化"
        Me.DecryptFileNameButton.Size = New System.Drawing.Size(220, 23)
        Me.DecryptFileNameButton.TabIndex = 2154
        Me.DecryptFileNameButton.Text = "ファイル名復号化"
        Me.DecryptFileNameButton.UseVisualStyleBackColor = True
        '
        'EncryptFileNameButton
        '
        Me.EncryptFileNameButton.Location = New System.Drawing.Point(296, 124)
        Me.EncryptFileNameButton.Name = "Btnファイル名暗号化"
        Me.EncryptFileNameButton.Size = New System.Drawing.Size(220, 23)
        Me.EncryptFileNameButton.TabIndex = 2153
        Me.EncryptFileNameButton.Text = "ファイル名暗号化"
        Me.EncryptFileNameButton.UseVisualStyleBackColor = True
        '
        'GetLastFolderButton
        '
        Me.GetLastFolderButton.Location = New System.Drawing.Point(64, 148)
        Me.GetLastFolderButton.Name = "BtnGetLastFolder"
        Me.GetLastFolderButton.Size = New System.Drawing.Size(188, 24)
        Me.GetLastFolderButton.TabIndex = 2152
        Me.GetLastFolderButton.Text = "GetLastFolder"
        Me.GetLastFolderButton.UseVisualStyleBackColor = True
        '
        'GetSubFolderButton
        '
        Me.GetSubFolderButton.Location = New System.Drawing.Point(68, 120)
        Me.GetSubFolderButton.Name = "BtnGetSubFolder"
        Me.GetSubFolderButton.Size = New System.Drawing.Size(188, 24)
        Me.GetSubFolderButton.TabIndex = 2151
        Me.GetSubFolderButton.Text = " GetSubFolder"
        Me.GetSubFolderButton.UseVisualStyleBackColor = True
        '
        'SpareButton
        '
        Me.SpareButton.Location = New System.Drawing.Point(440, 228)
        Me.SpareButton.Name = "Button1"
        Me.SpareButton.Size = New System.Drawing.Size(75, 23)
        Me.SpareButton.TabIndex = 2150
        Me.SpareButton.Text = "Button1"
        Me.SpareButton.UseVisualStyleBackColor = True
        '
        'BaseLabel
        '
        Me.BaseLabel.AutoSize = True
        Me.BaseLabel.Location = New System.Drawing.Point(4, 44)
        Me.BaseLabel.Name = "Label3"
        Me.BaseLabel.Size = New System.Drawing.Size(31, 12)
        Me.BaseLabel.TabIndex = 2149
        Me.BaseLabel.Text = "Base"
        '
        'BaseTextBox
        '
        Me.BaseTextBox.AllowDrop = True
        Me.BaseTextBox.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BaseTextBox.Location = New System.Drawing.Point(64, 40)
        Me.BaseTextBox.Name = "TxtBase"
        Me.BaseTextBox.Size = New System.Drawing.Size(452, 22)
        Me.BaseTextBox.TabIndex = 2148
        '
        'FullPathConvertButton
        '
        Me.FullPathConvertButton.Location = New System.Drawing.Point(64, 92)
        Me.FullPathConvertButton.Name = "Btnフルパス内部名変換"
        Me.FullPathConvertButton.Size = New System.Drawing.Size(192, 24)
        Me.FullPathConvertButton.TabIndex = 2147
        Me.FullPathConvertButton.Text = "フルパス内部名変換"
        Me.FullPathConvertButton.UseVisualStyleBackColor = True
        '
        'AnsLabel
        '
        Me.AnsLabel.AutoSize = True
        Me.AnsLabel.Location = New System.Drawing.Point(4, 68)
        Me.AnsLabel.Name = "Label2"
        Me.AnsLabel.Size = New System.Drawing.Size(25, 12)
        Me.AnsLabel.TabIndex = 2146
        Me.AnsLabel.Text = "Ans"
        '
        'AnsTextBox
        '
        Me.AnsTextBox.AllowDrop = True
        Me.AnsTextBox.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.AnsTextBox.Location = New System.Drawing.Point(64, 64)
        Me.AnsTextBox.Name = "TxtAns"
        Me.AnsTextBox.Size = New System.Drawing.Size(452, 22)
        Me.AnsTextBox.TabIndex = 2145
        '
        'FileNameLabel
        '
        Me.FileNameLabel.AutoSize = True
        Me.FileNameLabel.Location = New System.Drawing.Point(4, 20)
        Me.FileNameLabel.Name = "Label1"
        Me.FileNameLabel.Size = New System.Drawing.Size(51, 12)
        Me.FileNameLabel.TabIndex = 2144
        Me.FileNameLabel.Text = "ファイル名"
        '
        'PathFileNameTextBox
        '
        Me.PathFileNameTextBox.AllowDrop = True
        Me.PathFileNameTextBox.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.PathFileNameTextBox.Location = New System.Drawing.Point(64, 16)
        Me.PathFileNameTextBox.Name = "TxtPathFileName"
        Me.PathFileNameTextBox.Size = New System.Drawing.Size(452, 22)
        Me.PathFileNameTextBox.TabIndex = 2143
        '
        'UnusedTab3
        '
        Me.UnusedTab3.Location = New System.Drawing.Point(4, 22)
        Me.UnusedTab3.Name = "TabPage3"
        Me.UnusedTab3.Size = New System.Drawing.Size(572, 326)
        Me.UnusedTab3.TabIndex = 2
        Me.UnusedTab3.Text = "TabPage3"
        Me.UnusedTab3.UseVisualStyleBackColor = True
        '
        'UnusedTab4
        '
        Me.UnusedTab4.Location = New System.Drawing.Point(4, 22)
        Me.UnusedTab4.Name = "TabPage4"
        Me.UnusedTab4.Size = New System.Drawing.Size(572, 326)
        Me.UnusedTab4.TabIndex = 3
        Me.UnusedTab4.Text = "TabPage4"
        Me.UnusedTab4.UseVisualStyleBackColor = True
        '
        'UnusedTab5
        '
        Me.UnusedTab5.Location = New System.Drawing.Point(4, 22)
        Me.UnusedTab5.Name = "TabPage5"
        Me.UnusedTab5.Size = New System.Drawing.Size(572, 326)
        Me.UnusedTab5.TabIndex = 4
        Me.UnusedTab5.Text = "TabPage5"
        Me.UnusedTab5.UseVisualStyleBackColor = True
        '
        'UnusedTab6
        '
        Me.UnusedTab6.Location = New System.Drawing.Point(4, 22)
        Me.UnusedTab6.Name = "TabPage6"
        Me.UnusedTab6.Size = New System.Drawing.Size(572, 326)
        Me.UnusedTab6.TabIndex = 5
        Me.UnusedTab6.Text = "TabPage6"
        Me.UnusedTab6.UseVisualStyleBackColor = True
        '
        'UnusedTab7
        '
        Me.UnusedTab7.Location = New System.Drawing.Point(4, 22)
        Me.UnusedTab7.Name = "TabPage7"
        Me.UnusedTab7.Size = New System.Drawing.Size(572, 326)
        Me.UnusedTab7.TabIndex = 6
        Me.UnusedTab7.Text = "TabPage7"
        Me.UnusedTab7.UseVisualStyleBackColor = True
        '
        'StatusLabel
        '
        Me.StatusLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StatusLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.StatusLabel.ForeColor = System.Drawing.Color.Blue
        Me.StatusLabel.Location = New System.Drawing.Point(4, 358)
        Me.StatusLabel.Name = "lblStatusBar"
        Me.StatusLabel.Size = New System.Drawing.Size(576, 23)
        Me.StatusLabel.TabIndex = 2066
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SecondDiffButton
        '
        Me.SecondDiffButton.Location = New System.Drawing.Point(32, 240)
        Me.SecondDiffButton.Name = "Btn秒差計算"
        Me.SecondDiffButton.Size = New System.Drawing.Size(96, 20)
        Me.SecondDiffButton.TabIndex = 5
        Me.SecondDiffButton.Text = "秒差計算"
        Me.SecondDiffButton.UseVisualStyleBackColor = True
        '
        'GetTime1Button
        '
        Me.GetTime1Button.Location = New System.Drawing.Point(32, 200)
        Me.GetTime1Button.Name = "BtnGetTime1"
        Me.GetTime1Button.Size = New System.Drawing.Size(60, 20)
        Me.GetTime1Button.TabIndex = 6
        Me.GetTime1Button.Text = "Get 1"
        Me.GetTime1Button.UseVisualStyleBackColor = True
        '
        'GetTime2Button
        '
        Me.GetTime2Button.Location = New System.Drawing.Point(32, 220)
        Me.GetTime2Button.Name = "BtnGetTime2"
        Me.GetTime2Button.Size = New System.Drawing.Size(60, 20)
        Me.GetTime2Button.TabIndex = 7
        Me.GetTime2Button.Text = "Get 2"
        Me.GetTime2Button.UseVisualStyleBackColor = True
        '
        'Time1Label
        '
        Me.Time1Label.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Time1Label.Location = New System.Drawing.Point(100, 204)
        Me.Time1Label.Name = "LblTime1"
        Me.Time1Label.Size = New System.Drawing.Size(136, 16)
        Me.Time1Label.TabIndex = 2143
        '
        'Time2Label
        '
        Me.Time2Label.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Time2Label.Location = New System.Drawing.Point(100, 224)
        Me.Time2Label.Name = "LblTime2"
        Me.Time2Label.Size = New System.Drawing.Size(136, 16)
        Me.Time2Label.TabIndex = 2144
        Me.Time2Label.Text = "現在時間HHMM"
        '
        'TestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 390)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.MainTabControl)
        Me.Name = "Frm_Test"
        Me.Text = "Form1"
        Me.MainTabControl.ResumeLayout(False)
        Me.GeneralTab.ResumeLayout(False)
        Me.ElapsedTimeGroup.ResumeLayout(False)
        Me.ElapsedTimeGroup.PerformLayout()
        Me.PasswordTab.ResumeLayout(False)
        Me.PasswordTab.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainTabControl As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTab As System.Windows.Forms.TabPage
    Friend WithEvents PasswordTab As System.Windows.Forms.TabPage
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents ElapsedTimeGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ShowBusyButton As System.Windows.Forms.Button
    Friend WithEvents PasswordTestButton As System.Windows.Forms.Button
    Friend WithEvents ElapsedTestButton As System.Windows.Forms.Button
    Friend WithEvents CurrentTimeLabel As System.Windows.Forms.Label
    Friend WithEvents CurrentTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FullPathConvertButton As System.Windows.Forms.Button
    Friend WithEvents AnsLabel As System.Windows.Forms.Label
    Friend WithEvents AnsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FileNameLabel As System.Windows.Forms.Label
    Friend WithEvents PathFileNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents UnusedTab3 As System.Windows.Forms.TabPage
    Friend WithEvents UnusedTab4 As System.Windows.Forms.TabPage
    Friend WithEvents UnusedTab5 As System.Windows.Forms.TabPage
    Friend WithEvents UnusedTab6 As System.Windows.Forms.TabPage
    Friend WithEvents UnusedTab7 As System.Windows.Forms.TabPage
    Friend WithEvents BaseLabel As System.Windows.Forms.Label
    Friend WithEvents BaseTextBox As System.Windows.Forms.TextBox
    Friend WithEvents GetSubFolderButton As System.Windows.Forms.Button
    Friend WithEvents SpareButton As System.Windows.Forms.Button
    Friend WithEvents GetLastFolderButton As System.Windows.Forms.Button
    Friend WithEvents MdbUpButton As System.Windows.Forms.Button
    Friend WithEvents MdbDownButton As System.Windows.Forms.Button
    Friend WithEvents WwbToDav010Button As System.Windows.Forms.Button
    Friend WithEvents DecryptFileNameButton As System.Windows.Forms.Button
    Friend WithEvents EncryptFileNameButton As System.Windows.Forms.Button
    Friend WithEvents FilePasswordLabel As System.Windows.Forms.Label
    Friend WithEvents FilePasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Time2Label As System.Windows.Forms.Label
    Friend WithEvents Time1Label As System.Windows.Forms.Label
    Friend WithEvents GetTime2Button As System.Windows.Forms.Button
    Friend WithEvents GetTime1Button As System.Windows.Forms.Button
    Friend WithEvents SecondDiffButton As System.Windows.Forms.Button

End Class
