' Fills a settings and information window when the form loads, and handles its keyboard shortcuts.
' The Load handler first enables or hides controls by license state and builds the combo lists. It
' then reads global settings and the first server entry through LoadItemDetails and
' LoadExtraSettings, and sets button visibility through UpdateButtonVisibility. After that it
' shows runtime, OS and memory details and ends with LoadSettingsToForm. License checks run both
' in the Load handler and in LoadItemDetails, so the unlicensed limits also hold whenever a server
' entry is reloaded. The KeyDown and KeyPress handlers work as a pair: Enter moves focus and is
' not passed on as a character, except in two named fields.
Partial Public Class MainForm2
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so that event handlers can attach to these controls with Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents UnitCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PrimaryNameBox As System.Windows.Forms.TextBox
    Friend WithEvents FirstActionButton As System.Windows.Forms.Button
    Friend WithEvents SecondActionButton As System.Windows.Forms.Button
    Friend WithEvents FirstInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FirstInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthActionButton As System.Windows.Forms.Button
    Friend WithEvents FifthActionButton As System.Windows.Forms.Button
    Friend WithEvents SecondInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SixthActionButton As System.Windows.Forms.Button
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents ThirdInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SeventhActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FifthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SixthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SeventhInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents EighthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents NinthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdCombo As System.Windows.Forms.ComboBox
    Friend WithEvents TenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents EighthActionButton As System.Windows.Forms.Button
    Friend WithEvents EleventhInfoLabel As System.Windows.Forms.Label
    Friend WithEvents DropTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TwelfthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents ThirteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FifthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents FifteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourthFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SixteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SeventeenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SixthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents EighteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents NinthActionButton As System.Windows.Forms.Button
    Friend WithEvents TenthActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SeventhInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents NineteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents TwentiethInfoLabel As System.Windows.Forms.Label
    Friend WithEvents EighthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents TwentyFirstInfoLabel As System.Windows.Forms.Label
    Friend WithEvents TwentySecondInfoLabel As System.Windows.Forms.Label
    Friend WithEvents NinthInfoBox As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Runs once on Form.Load. Steps depend on order: combo items must exist before any
    ''' SelectedIndex is set on them. UpdateButtonVisibility runs after the license check below, so
    ''' it decides the final visibility of the migration-file button.
    ''' </summary>
    Private Sub LoadScreen(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Upper bound for the item loop below: 9 (items 0 to 9, ten entries) when licensed, 1
        ' (items 0 and 1) otherwise.
        Dim li_Max_File_Size As Integer = 09
        Dim ld_action_start_time As DateTime
        Dim li_status As Integer = 0

        _backupSettings.CenterForm(Me)

        _mainTabControl.TabIndex = 1
        _testButton.Visible = False

        ' Shows the license-gated controls first. The unlicensed branch calls this again with
        ' False, so in that case the later call wins.
        Call SetControlsVisible(True)

        If StartupModule.IsLicensed = True Then
            _urlBkUpNumberComboBox.Enabled = True
            _urlFileCutSizeTextBox.Enabled = True
            _fileBarcodeCheckBox.Enabled = True
            _filePassWordTextBox.Enabled = True
            _setFilePassWordButton.Enabled = True
            _urlFileCutSizeTextBox.Visible = True
            _urlFileCutSizeTLabel.Visible = True
            _urlFileCutSizeMLabel.Visible = True
            li_Max_File_Size = 09

        Else
            ' Unlicensed mode turns off splitting, the codec checkbox and the key, and fixes the
            ' split size text at 100000.
            Call SetControlsVisible(False)
            _urlBkUpNumberComboBox.Enabled = True
            _urlFileCutSizeTextBox.Enabled = False
            _urlFileCutSizeTextBox.Text = (100000L).ToString()
            _fileBarcodeCheckBox.Enabled = False
            _filePassWordTextBox.Enabled = False
            _fileBarcodeCheckBox.Checked = False
            _filePassWordTextBox.Text = ""
            _setFilePassWordButton.Enabled = False
            _urlFileCutSizeTextBox.Visible = False
            _urlFileCutSizeTLabel.Visible = False
            _urlFileCutSizeMLabel.Visible = False
            li_Max_File_Size = 01
        End If

        ' Clearing first keeps the list from growing if the form loads again. A licensed run ends
        ' with "0" through "9"; an unlicensed run ends with "0" and "1".
        _urlBkUpNumberComboBox.Items.Clear()
        For li_cnt As Integer = 0 To li_Max_File_Size Step 1
            _urlBkUpNumberComboBox.Items.Add(li_cnt.ToString)
        Next

        '-------------------------------------------------
        '環境設定【一般設定】 情報表示
        '-------------------------------------------------
        If StartupModule.Ini.Settings.SysPassword.Trim <> "" Then
            ' A non-blank stored password is shown only as a fixed placeholder. The real trimmed
            ' value is kept in _pendingText on the next statement.
            _sysPasswordTextBox.Text = "1234"
        Else
            _sysPasswordTextBox.Text = ""
        End If
        '「環境設定」を表示時のキー情報で更新
        _pendingText = StartupModule.Ini.Settings.SysPassword.Trim

        _openPasswordCheckBox.Checked = StartupModule.Ini.Settings.OpcFlag

        _systemTitleTextBox.Text = StartupModule.Ini.Settings.SystemTitle
        '設定項目
        If StartupModule.Ini.Settings.WorkFolderDeleteFlag.Trim() = "1" Then
            _deleteWorkFolderCheckBox.Checked = True
        Else
            _deleteWorkFolderCheckBox.Checked = False
        End If
        _copyEndMessageCheckBox.Checked = StartupModule.Ini.Settings.CopyEndMessage

        _syncCheckBox.Checked = StartupModule.Ini.Settings.SyncEnabled
        _downloadOverwriteCheckBox.Checked = StartupModule.Ini.Settings.DownloadOverwrite
        ' DownloadDestination is stored 1-based and the combo is 0-based, so a stored 2 selects
        ' item index 1. The stored value must be between 1 and the item count, or Items.Item
        ' throws.
        _downloadDstComboBox.Text = _downloadDstComboBox.Items.Item(StartupModule.Ini.Settings.DownloadDestination - 1).ToString
        _downloadDstComboBox.SelectedIndex = StartupModule.Ini.Settings.DownloadDestination - 1

        _fontSizeComboBox.Text = StartupModule.Ini.Settings.FontSize.ToString
        _fontMainFolderTextBox.Text = StartupModule.Ini.Settings.FontMainFolder.ToString


        ' This visibility is provisional. UpdateButtonVisibility further down sets the same button
        ' again.
        If StartupModule.LicenseState >= LicenseInfo.Trial Then
            _createSettingsMigrationFileButton.Visible = True
        Else
            _createSettingsMigrationFileButton.Visible = False
        End If
        '分割チェック状態
        _fileShareCheckBox.Checked = StartupModule.Ini.Settings.FileShareEnabled

        _dotNetZipTextBox.Visible = True
        _dotNetZipTextBox.Text = "アップデートファイル、Ionic.Zip.dll(DotNetZip)、設定移行ファイル  を、ここにドラッグ・ドロップ"

        ' The DotNetZip notice and site button appear only when AppGlobals reports the zip library
        ' as present.
        If AppGlobals.HasZipLibrary = False Then
            _dotNetZipMessageLabel.Visible = False
            _showDotNetZipSiteButton.Visible = False
        Else
            _dotNetZipMessageLabel.Visible = True
            _showDotNetZipSiteButton.Visible = True
            _dotNetZipMessageLabel.Text = "Zip圧縮には、DotNetZip を使用しています。"
        End If

        'コンボボックスのセット
        _settingNumberComboBox.Items.Clear()
        _backupSettingComboBox.Items.Clear()
        _backupVersionStorageComboBox.Items.Clear()
        _hbBNameComboBox.Items.Clear()

        ' Server combos are labelled 1 to ServerCount. The SelectedIndex = 0 lines that follow
        ' need at least one server, or they throw.
        For li_cnt1 As Integer = 0 To AppGlobals.ServerCount - 1 Step 1
            _settingNumberComboBox.Items.Add((li_cnt1 + 1).ToString)
            _backupSettingComboBox.Items.Add((li_cnt1 + 1).ToString)
            _backupVersionStorageComboBox.Items.Add((li_cnt1 + 1).ToString)
            _hbBNameComboBox.Items.Add((li_cnt1 + 1).ToString)
        Next

        _settingNumberComboBox.SelectedIndex = 0
        _backupSettingComboBox.SelectedIndex = 0
        _backupVersionStorageComboBox.SelectedIndex = 0

        _backupSourceNameTextBox.Text = StartupModule.Ini.Settings.Servers(0).DisplayName.Trim
        _hbBNameSourceNameTextBox.Text = StartupModule.Ini.Settings.Servers(0).DisplayName.Trim

        ' Loads the fields for the first server entry. This runs after _urlBkUpNumberComboBox is
        ' filled, so the unlicensed clamp in LoadItemDetails applies on top of the restricted
        ' list.
        Call LoadItemDetails(StartupModule.Ini, _settingNumberComboBox.SelectedIndex)

        '環境設定表示
        Call LoadExtraSettings(StartupModule.Ini)

        ' Both detail panels start hidden, with their toggle checkboxes unchecked to match.
        _webDetailGroupBox.Visible = False
        _webDetailCheckBox.Checked = False
        _localDetailGroupBox.Visible = False
        _localDetailCheckBox.Checked = False

        Call UpdateButtonVisibility()

        _accessMdbTextBox1.Text = StartupModule.Ini.Settings.AccessDb1
        _accessMdbTextBox2.Text = StartupModule.Ini.Settings.AccessDb2
        _accessMdbTextBox3.Text = StartupModule.Ini.Settings.AccessDb3
        _accessPasswordTextBox1.Text = StartupModule.Ini.Settings.AccessPassword1
        _accessPasswordTextBox2.Text = StartupModule.Ini.Settings.AccessPassword2
        _accessPasswordTextBox3.Text = StartupModule.Ini.Settings.AccessPassword3
        _sqlBatFileTextBox1.Text = StartupModule.Ini.Settings.SqlBatchFile1
        _sqlBatFileTextBox2.Text = StartupModule.Ini.Settings.SqlBatchFile2
        _sqlBatFileTextBox3.Text = StartupModule.Ini.Settings.SqlBatchFile3
        _sqlBackupFileTextBox1.Text = StartupModule.Ini.Settings.SqlBackupFile1
        _sqlBackupFileTextBox2.Text = StartupModule.Ini.Settings.SqlBackupFile2
        _sqlBackupFileTextBox3.Text = StartupModule.Ini.Settings.SqlBackupFile3

        _sqlIdTextBox1.Text = StartupModule.Ini.Settings.SqlId1
        _sqlIdTextBox2.Text = StartupModule.Ini.Settings.SqlId2
        _sqlIdTextBox3.Text = StartupModule.Ini.Settings.SqlId3
        _sqlPasswordTextBox1.Text = StartupModule.Ini.Settings.SqlPassword1
        _sqlPasswordTextBox2.Text = StartupModule.Ini.Settings.SqlPassword2
        _sqlPasswordTextBox3.Text = StartupModule.Ini.Settings.SqlPassword3


        _workFolderTextBox.Text = AppGlobals.WorkFolder
        _outFolderTextBox.Text = AppGlobals.DownloadFolder
        _inFolderTextBox.Text = AppGlobals.UploadFolder

        _logFolderTextBox.Text = AppGlobals.LogFolder
        ' Gives a readable description of the archive mode. Values outside 0 to 3 leave the box
        ' blank.
        Select Case StartupModule.Ini.Settings.ArchiveMode
            Case 0 : _compressBarcodeTextBox.Text = "なし"
            Case 1 : _compressBarcodeTextBox.Text = "無限鍵暗号"
            Case 2 : _compressBarcodeTextBox.Text = "圧縮・暗号化には、DotNetZip  256bitAES Zip64(4G越え) を使用"
            Case 3 : _compressBarcodeTextBox.Text = "[ 無限鍵暗号 ]、[ DotNetZip 256bitAES Zip64(4G越え) ]  ２重暗号を使用"
            Case Else : _compressBarcodeTextBox.Text = ""
        End Select

        _bFxCTextBox.Text = ArchiveApi.GetVersionString()

        Dim li_ver As Version = My.Application.Info.Version

        ' The executable's last write time is what the created-date box shows further down.
        Dim ld_updatetime As DateTime = System.IO.File.GetLastWriteTime( _
                            System.Windows.Forms.Application.ExecutablePath)

        Dim ls_path As String
        Dim ls_filename As String
        Dim ls_exe As String
        ls_path = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        ls_filename = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        ls_exe = System.IO.Path.GetExtension(Application.ExecutablePath)

        _exeNameTextBox.Text = ls_filename + ls_exe
        _exeVersionTextBox.Text = li_ver.Major & ". " & li_ver.Minor & ". " & li_ver.Build & ". " & li_ver.Revision

        _exeCreatedDateTextBox.Text = ld_updatetime.ToString()
        _installPathTextBox.Text = System.Windows.Forms.Application.StartupPath

        _iniFileTextBox.Text = AppGlobals.IniFilePath

        'ユーザー名
        _userNameTextBox.Text = System.Windows.Forms.SystemInformation.UserName
        'ユーザードメイン
        _userDomainTextBox.Text = System.Windows.Forms.SystemInformation.UserDomainName
        'コンピュータ名
        _computerNameTextBox.Text = System.Windows.Forms.SystemInformation.ComputerName
        'ネットワーク
        _networkTextBox.Text = CStr(System.Windows.Forms.SystemInformation.Network)
        'アセンブリのランタイムバージョン
        _buildFrameworkTextBox.Text = _
            System.Reflection.Assembly.GetExecutingAssembly().ImageRuntimeVersion

        'インストールされている.NET Frameworkのランタイムバージョン
        _machineFrameworkTextBox.Text = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()

        '名称取得
        _osPlatformTextBox.Text = My.Computer.Info.OSPlatform
        _osVersionTextBox.Text = My.Computer.Info.OSVersion
        _osFullNameTextBox.Text = My.Computer.Info.OSFullName

        '-----容量情報
        _totalPhysicalMemoryTextBox.Text = Format(My.Computer.Info.TotalPhysicalMemory, "#,##0")
        _totalVirtualMemoryTextBox.Text = Format(My.Computer.Info.TotalVirtualMemory, "#,##0")
        _availablePhysicalMemoryTextBox.Text = Format(My.Computer.Info.AvailablePhysicalMemory, "#,##0")
        _availableVirtualMemoryTextBox.Text = Format(My.Computer.Info.AvailableVirtualMemory, "#,##0")

        _freeSoftTextBox.Text = StartupModule.EditionTitle
        ' The trial suffix is added only when the state equals Trial exactly, not for higher
        ' states.
        If StartupModule.LicenseState = LicenseInfo.Trial Then
            _freeSoftTextBox.Text = _freeSoftTextBox.Text & "  試用期間中"
        End If

        ' The default start for the version date picker is three months before today. AddMonths
        ' clamps the day, so a start on the 31st can land on the last day of a shorter month.
        ld_action_start_time = System.DateTime.Today
        ld_action_start_time = ld_action_start_time.AddMonths(-3)
        _backupVersionDatePicker.Value = ld_action_start_time

        _backupVersionComboBox.Text = "99"

        ' Reads MakeUpDateFile from the settings section, with "0" when it is absent, and uses it
        ' to show or hide the checkbox. The flag is then written back in the form produced by
        ' FormatBool.
        Dim lb_makeUpDateFile As Boolean = StartupModule.Ini.ParseDigitFlag(StartupModule.Ini.ReadValueOrDefault(AppGlobals.gs_Setting_Section, "MakeUpDateFile", "0"))
        _makeUpdateFileCheckBox.Visible = lb_makeUpDateFile
        li_status = StartupModule.Ini.WriteSectionValue(AppGlobals.gs_Setting_Section, "MakeUpDateFile", StartupModule.Ini.FormatBool(lb_makeUpDateFile), "")

        ' Clears the fields of the second backup area. This includes the source-name box set from
        ' server 0 earlier in this method, so that box ends up blank.
        _hbDispPwCheckBox.Checked = False
        _hbBNameSourceNameTextBox.Text = ""
        _hbUserPassWdTextBox.Text = ""
        _hbCopPassWdTextBox.Text = ""
        _hbFilePassWordTextBox.Text = ""
        _hbFolderTextBox.Text = ""
        _hbWorkStepLabel.Text = ""
        _bNameSrcTextBox.Text = ""
        _bNameDstTextBox.Text = ""
        ' This combo was filled in the server loop above, so index 0 is valid whenever the earlier
        ' SelectedIndex calls succeeded.
        _hbBNameComboBox.SelectedIndex = 0

        ' Final loading step. _isReady is left False once it returns.
        Call LoadSettingsToForm()
        _isReady = False
    End Sub

    ''' <summary>
    ''' Shows the print and migration buttons only when a system password is set and IconSet is
    ''' exactly "SetData". Both operands of And are always evaluated. Any license state below Trial
    ''' then hides the migration button regardless.
    ''' </summary>
    Private Sub UpdateButtonVisibility()
        If Not (StartupModule.Ini.Settings.SysPassword.Trim = "") And StartupModule.Ini.Settings.IconSet = "SetData" Then
            _printSettingsSheetButton.Visible = True
            _createSettingsMigrationFileButton.Visible = True
        Else
            _printSettingsSheetButton.Visible = False
            _createSettingsMigrationFileButton.Visible = False
        End If
        If StartupModule.LicenseState < LicenseInfo.Trial Then
            _createSettingsMigrationFileButton.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Copies one server entry, chosen by 0-based index, into the edit fields. Index must be within
    ''' Servers. config is passed ByRef but only read here.
    ''' </summary>
    Private Sub LoadItemDetails(ByRef config As AppConfig, ByVal index As Integer)
        _sourceNameTextBox.Text = config.Settings.Servers(index).DisplayName.Trim
        _urlTextBox.Text = config.Settings.Servers(index).BasePath
        _baseFolderTextBox.Text = config.Settings.Servers(index).RootFolder
        _basicIdTextBox.Text = config.Settings.Servers(index).UserName
        _basicPasswordTextBox.Text = config.Settings.Servers(index).Password
        _uploadMaxSizeTextBox.Text = config.Settings.Servers(index).MaxUploadMb.ToString
        _errorTryMaxTextBox.Text = config.Settings.Servers(index).PauseSeconds.ToString
        _errorSleepTextBox.Text = config.Settings.Servers(index).RetryWaitMs.ToString
        _timeoutTextBox.Text = config.Settings.Servers(index).TimeoutMs.ToString
        _responseSleepTimeTextBox.Text = config.Settings.Servers(index).SlowDelayMs.ToString
        _rnHeaderTextBox.Text = config.Settings.Servers(index).RenamePrefix.Trim
        _upScCheckComboBox.Text = config.Settings.Servers(index).RetryLimit.ToString
        _urlBkUpNumberComboBox.Text = config.Settings.Servers(index).RetryCount.ToString
        _urlFileCutSizeTextBox.Text = config.Settings.Servers(index).SplitSizeMb.ToString
        _fileBarcodeCheckBox.Checked = config.Settings.Servers(index).PathCodecEnabled
        _filePassWordTextBox.Text = config.Settings.Servers(index).CodecKey
        _davBaseFolderTextBox.Text = config.Settings.Servers(index).BackupSuffix.Trim
        ' The licensed branch keeps the values as loaded. Only unlicensed mode overrides them.
        If StartupModule.IsLicensed Then
        Else
            ' Val reads the leading number, so "3" is clamped to "1" while "1" or a non-numeric
            ' text (Val gives 0) is left as it is.
            If Val(_urlBkUpNumberComboBox.Text) > 1 Then
                _urlBkUpNumberComboBox.Text = (1).ToString()
            End If
            ' These match the fixed unlicensed values set in the Load handler, so switching
            ' entries cannot bring back licensed-only values.
            _urlFileCutSizeTextBox.Text = (100000L).ToString()
            _fileBarcodeCheckBox.Checked = False
            _filePassWordTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Loads global, non-server settings into their controls.
    ''' </summary>
    Private Sub LoadExtraSettings(ByRef config As AppConfig)
        _processDisplayCheckBox.Checked = StartupModule.Ini.ParseDigitFlag(config.Settings.ProcessDisplay.Trim)
        ' Both password boxes show a fixed placeholder. The stored values go into
        ' _backupFolderPath and _backupPath on the following lines.
        _userPassWdTextBox.Text = "12345678901234"
        _backupFolderPath = config.Settings.UserPassword
        _copyPassWdTextBox.Text = "12345678901234"
        _backupPath = config.Settings.CopPassword
        _weightTimeTextBox.Text = config.Settings.WeightTime.ToString
        ' Appends one item to each of these combos on every call, so a second call would add a
        ' duplicate. ArchiveMode must be a valid index into the resulting list.
        _compressBarcodeComboBox.Items.Add("Fx ２重暗号")
        _hbBarcodeComboBox.Items.Add("Fx ２重暗号")
        _compressBarcodeComboBox.SelectedIndex = config.Settings.ArchiveMode
        _ftpSysLogCheckBox.Checked = StartupModule.Ini.ParseDigitFlag(config.Settings.FtpSysLogFlag.Trim)
        _noCompressionCheckBox.Checked = config.Settings.NoCompression
        _noCompressExtensionTextBox.Text = config.Settings.NoCompressExtensions
        ' ProxyFlag is used directly as the list index, so it must lie within the proxy combo's
        ' items.
        _proxyComboBox.SelectedIndex = config.Settings.ProxyFlag
        _proxyUrlTextBox.Text = config.Settings.ProxyUrl
        _proxyIdTextBox.Text = config.Settings.ProxyId
        _proxyPasswordTextBox.Text = config.Settings.ProxyPassword
        _proxyBypassTextBox.Text = config.Settings.ProxyBypass
    End Sub

    Private Sub CloseForm(sender As System.Object, e As System.EventArgs) Handles _exitButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' 印刷
    ''' </summary>
    Private Sub PrintScreen(sender As System.Object, e As System.EventArgs) Handles _printScreenButton.Click
        ' Prints the form through _backupSettings, then reports completion in the status bar.
        _backupSettings.PrintForm(Me)
        _statusBarLabel.Text = "画面印刷が終了しました。"
    End Sub

    ''' <summary>
    ''' キー押下
    ''' </summary>
    Private Sub HandleKeyDown(ByVal sender As Object,
                          ByVal e As System.Windows.Forms.KeyEventArgs) _
                          Handles Me.KeyDown

        ' Ctrl+Alt+D reveals _testButton, which the Load handler hides. The modifiers are read
        ' from Control.ModifierKeys, not from e.
        If e.KeyCode = Keys.D And
                         (Control.ModifierKeys And
                         Keys.Alt) = Keys.Alt And
                         (Control.ModifierKeys And
                         Keys.Control) = Keys.Control Then
            _testButton.Visible = True
        ElseIf e.KeyCode = Keys.Enter Then
            Dim Ctrl As System.Windows.Forms.Control = Me.ActiveControl
            ' The two named controls let Enter through untouched. Every other control turns Enter
            ' into focus navigation.
            Select Case Ctrl.Name
                Case "txt特記事項"
                Case "txt住棟メモ"
                Case Else
                    '前方・後方設定
                    Dim key As Boolean = (e.Modifiers <> Keys.Shift)
                    'EnterKey
                    Me.SelectNextControl(Me.ActiveControl, key, True, True, True)

                    e.Handled = True

            End Select

        End If

    End Sub
    ''' <summary>
    ''' キープレス
    ''' </summary>
    Private Sub HandleKeyPress(ByVal sender As Object,
                           ByVal e As System.Windows.Forms.KeyPressEventArgs) _
                           Handles Me.KeyPress
        ' Companion to HandleKeyDown. Marking the Enter character handled stops it from reaching
        ' the focused control once KeyDown has moved focus. The same two named fields are exempt,
        ' so they still receive Enter.
        If e.KeyChar = ChrW(Keys.Enter) Then
            Dim Ctrl As System.Windows.Forms.Control = Me.ActiveControl
            Select Case Ctrl.Name
                Case "txt特記事項"
                Case "txt住棟メモ"
                Case Else
                    e.Handled = True
            End Select
        End If

    End Sub

End Class
