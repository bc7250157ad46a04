''' <summary>
''' 設定画面 MainForm2 のレイアウト。MainForm2.vb のコントロールを生成し、タブごとに行単位で並べる。
''' 実行時に名前で探されるコントロール（TxtFBp_*0n、TxtAccessMdb_n、TxtSQLPW_n など）には、その名前を付ける。
''' </summary>
Partial Public Class MainForm2

    ''' <summary>
    ''' メモ欄。Enter キーで改行できる（HandleKeyDown の名前一覧）。
    ''' </summary>
    Friend WithEvents TxtMemo As System.Windows.Forms.TextBox

    Private Sub InitializeComponent()
        _components = New System.ComponentModel.Container()

        '生成
        _mainTabControl = New TabControl : _statusBarLabel = New Label : _exitButton = New Button : _printScreenButton = New Button : _testButton = New Button
        _tabPageConnection = New TabPage : _tabPageFileBackupPatterns = New TabPage : _tabPageAccessDb = New TabPage : _tabPageUserPassword = New TabPage
        _tabPageLogin = New TabPage : _tabPageMaintenance = New TabPage : _tabPageFolders = New TabPage : _tabPageEnvironment = New TabPage
        'Web接続
        _titleLabel = New Label : _settingNumberComboBox = New ComboBox : _sourceNameLabel = New Label : _sourceNameTextBox = New TextBox
        _urlLabel = New Label : _urlTextBox = New TextBox : _baseFolderLabel = New Label : _baseFolderTextBox = New TextBox
        _sourceNameNoteLabel = New Label : _davBaseFolderTextBox = New TextBox : _basicIdLabel = New Label : _basicIdTextBox = New TextBox
        _basicPasswordLabel = New Label : _basicPasswordTextBox = New TextBox : _loginPasswordButton = New Button
        _registerWebSettingsButton = New Button : _clearWebSettingsButton = New Button : _loginTestButton = New Button : _ftpListButton = New Button
        _optionLabel82 = New Label : _makeFolderTextBox = New TextBox : _createFolderButton = New Button : _deleteFolderButton = New Button
        _clearManagementTableButton = New Button : _webDetailCheckBox = New CheckBox : _webDetailGroupBox = New GroupBox
        _uploadMaxSizeLabel = New Label : _uploadMaxSizeTextBox = New TextBox : _timeoutLabel = New Label : _timeoutTextBox = New TextBox : _timeoutUnitLabel = New Label
        _errorSleepLabel = New Label : _errorSleepTextBox = New TextBox : _errorSleepUnitLabel = New Label
        _errorTryMaxLabel = New Label : _errorTryMaxTextBox = New TextBox : _errorTryMaxUnitLabel = New Label
        _optionLabel124 = New Label : _responseSleepTimeTextBox = New TextBox : _optionLabel122 = New Label : _rnHeaderTextBox = New TextBox
        _optionLabel94 = New Label : _upScCheckComboBox = New ComboBox : _bkUpNumberLabel = New Label : _urlBkUpNumberComboBox = New ComboBox
        _urlFileCutSizeTLabel = New Label : _urlFileCutSizeTextBox = New TextBox : _urlFileCutSizeMLabel = New Label
        _fileBarcodeCheckBox = New CheckBox : _filePassWordLabel = New Label : _filePassWordTextBox = New TextBox : _setFilePassWordButton = New Button
        'ファイル
        _patternFolderLabel00 = New Label : _patternFolderTextBox00 = New TextBox : _patternBrowseButton00 = New Button : _patternInvestigateButton00 = New Button
        _patternMatchMaskLabel00 = New Label : _patternMatchMaskTextBox00 = New TextBox : _patternExcMaskLabel00 = New Label : _patternExcMaskTextBox00 = New TextBox
        _patternBatFileLabel00 = New Label : _patternBatFileTextBox00 = New TextBox : _patternNumberLabel00 = New Label : _patternNumberTextBox00 = New TextBox
        _patternSizeTextBox00 = New TextBox : _patternSizeUnitLabel00 = New Label
        _patternFolderLabel01 = New Label : _patternFolderTextBox01 = New TextBox : _patternBrowseButton01 = New Button : _patternInvestigateButton01 = New Button
        _patternMatchMaskLabel01 = New Label : _patternMatchMaskTextBox01 = New TextBox : _patternExcMaskLabel01 = New Label : _patternExcMaskTextBox01 = New TextBox
        _patternBatFileLabel01 = New Label : _patternBatFileTextBox01 = New TextBox : _patternNumberLabel01 = New Label : _patternNumberTextBox01 = New TextBox
        _patternSizeTextBox01 = New TextBox : _patternSizeUnitLabel01 = New Label
        _patternFolderLabel02 = New Label : _patternFolderTextBox02 = New TextBox : _patternBrowseButton02 = New Button : _patternInvestigateButton02 = New Button
        _patternMatchMaskLabel02 = New Label : _patternMatchMaskTextBox02 = New TextBox : _patternExcMaskLabel02 = New Label : _patternExcMaskTextBox02 = New TextBox
        _patternBatFileLabel02 = New Label : _patternBatFileTextBox02 = New TextBox : _patternNumberLabel02 = New Label : _patternNumberTextBox02 = New TextBox
        _patternSizeTextBox02 = New TextBox : _patternSizeUnitLabel02 = New Label
        _iconMatchMaskLabel = New Label : _iconMatchMaskTextBox = New TextBox : _iconExcMaskLabel = New Label : _iconExcMaskTextBox = New TextBox : _registerPatternButton = New Button
        'データベース
        _accessTitleLabel = New Label : _dbTitleLabel = New Label : _registerDbFileButton = New Button : _openTemplateBatchFolderButton = New Button : _dbDescriptionLabel = New Label
        _accessFileLabel1 = New Label : _accessMdbTextBox1 = New TextBox : _accessPasswordLabel1 = New Label : _accessPasswordTextBox1 = New TextBox
        _accessFileLabel2 = New Label : _accessMdbTextBox2 = New TextBox : _accessPasswordLabel2 = New Label : _accessPasswordTextBox2 = New TextBox
        _accessFileLabel3 = New Label : _accessMdbTextBox3 = New TextBox : _accessPasswordLabel3 = New Label : _accessPasswordTextBox3 = New TextBox
        _dbBatLabel1 = New Label : _sqlBatFileTextBox1 = New TextBox : _dbFileLabel1 = New Label : _sqlBackupFileTextBox1 = New TextBox
        _dbIdLabel1 = New Label : _sqlIdTextBox1 = New TextBox : _dbPasswordLabel1 = New Label : _sqlPasswordTextBox1 = New TextBox : _setDbPasswordButton1 = New Button
        _dbBatLabel2 = New Label : _sqlBatFileTextBox2 = New TextBox : _dbFileLabel2 = New Label : _sqlBackupFileTextBox2 = New TextBox
        _dbIdLabel2 = New Label : _sqlIdTextBox2 = New TextBox : _dbPasswordLabel2 = New Label : _sqlPasswordTextBox2 = New TextBox : _setDbPasswordButton2 = New Button
        _dbBatLabel3 = New Label : _sqlBatFileTextBox3 = New TextBox : _dbFileLabel3 = New Label : _sqlBackupFileTextBox3 = New TextBox
        _dbIdLabel3 = New Label : _sqlIdTextBox3 = New TextBox : _dbPasswordLabel3 = New Label : _sqlPasswordTextBox3 = New TextBox : _setDbPasswordButton3 = New Button
        '暗号化・プロキシ
        _userPassWdLabel = New Label : _userPassWdTextBox = New TextBox : _userPassWdButton = New Button
        _optionLabel112 = New Label : _copyPassWdTextBox = New TextBox : _setCopyPassWdButton = New Button
        _compressBarcodeLabel = New Label : _compressBarcodeComboBox = New ComboBox : _compressBarcodeTextBox = New TextBox
        _noCompressionCheckBox = New CheckBox : _noCompressExtensionTextBox = New TextBox : _systemTitleLabel = New Label : _systemTitleTextBox = New TextBox
        _passwordStrengthLabel = New Label : _encryptionStrengthLabel = New Label : _extractToolLabel = New Label
        _registerLocalSettingsButton = New Button : _localDetailCheckBox = New CheckBox : _localDetailGroupBox = New GroupBox
        _weightTimeLabel = New Label : _weightTimeTextBox = New TextBox : _processDisplayCheckBox = New CheckBox : _ftpSysLogCheckBox = New CheckBox
        _proxyLabel = New Label : _proxyComboBox = New ComboBox : _proxyTestButton = New Button
        _proxyUrlLabel = New Label : _proxyUrlTextBox = New TextBox : _proxyIdLabel = New Label : _proxyIdTextBox = New TextBox
        _proxyPasswordLabel = New Label : _proxyPasswordTextBox = New TextBox : _proxyBypassLabel = New Label : _proxyBypassTextBox = New TextBox
        '一般設定
        _sysPasswordLabel = New Label : _sysPasswordTextBox = New TextBox : _screenPasswordButton = New Button
        _deleteWorkFolderCheckBox = New CheckBox : _copyEndMessageCheckBox = New CheckBox : _openPasswordCheckBox = New CheckBox
        _syncCheckBox = New CheckBox : _downloadOverwriteCheckBox = New CheckBox : _fileShareCheckBox = New CheckBox
        _downloadDstLabel = New Label : _downloadDstComboBox = New ComboBox : _fontSizeLabel = New Label : _fontSizeComboBox = New ComboBox
        _optionLabel93 = New Label : _fontMainFolderTextBox = New TextBox : _saveSystemSettingsButton = New Button
        _dotNetZipTextBox = New TextBox : _createSettingsMigrationFileButton = New Button : _printSettingsSheetButton = New Button : _makeUpdateFileCheckBox = New CheckBox
        _dotNetZipLabel = New Label : _showDotNetZipSiteButton = New Button : _dotNetZipMessageLabel = New Label : _optionLabel123 = New Label : _bFxCTextBox = New TextBox
        'メンテナンス
        _backupSourceNameLabel = New Label : _backupSettingComboBox = New ComboBox : _backupSourceNameTextBox = New TextBox : _rebuildDav010TableButton = New Button
        _statusBaseLabel = New Label : _backupVersionCountLabel = New Label : _backupVersionComboBox = New ComboBox
        _backupVersionDateLabel = New Label : _backupVersionDatePicker = New DateTimePicker : _cleanHistoryButton = New Button
        _backupVersionStorageLabel = New Label : _backupVersionStorageComboBox = New ComboBox : _backupVersionStorageTextBox = New TextBox
        _clearAllTablesButton = New Button : _clearUpdateTableButton = New Button : _clearTransferTableButton = New Button
        _clearReservationTableButton = New Button : _restoreDav013Button = New Button : _optimizeAccessButton = New Button
        _optionLabel68 = New Label : _dav012OldComboBox = New ComboBox : _organizeDav012Button = New Button
        _optionLabel116 = New Label : _hbBNameComboBox = New ComboBox : _hbBNameSourceNameTextBox = New TextBox : _hbBarcodeComboBox = New ComboBox
        _optionLabel119 = New Label : _hbUserPassWdTextBox = New TextBox : _optionLabel120 = New Label : _hbCopPassWdTextBox = New TextBox
        _optionLabel121 = New Label : _hbFilePassWordTextBox = New TextBox : _hbDispPwCheckBox = New CheckBox
        _optionLabel69 = New Label : _hbFolderTextBox = New TextBox : _hbDecryptButton = New Button : _hbWorkStepLabel = New Label
        _bNameLabel = New Label : _bNameSrcTextBox = New TextBox : _bNameButton = New Button : _optionLabel115 = New Label : _bNameDstTextBox = New TextBox
        'フォルダ
        _workFolderLabel = New Label : _workFolderTextBox = New TextBox : _openWorkFolderButton = New Button
        _logFolderLabel = New Label : _logFolderTextBox = New TextBox : _openLogFolderButton = New Button
        _outFolderLabel = New Label : _outFolderTextBox = New TextBox : _openOutFolderButton = New Button
        _inFolderLabel = New Label : _inFolderTextBox = New TextBox : _openInFolderButton = New Button
        '環境
        _freeSoftLabel = New Label : _freeSoftTextBox = New TextBox : _exeNameLabel = New Label : _exeNameTextBox = New TextBox : _exeVersionLabel = New Label : _exeVersionTextBox = New TextBox
        _installPathLabel = New Label : _installPathTextBox = New TextBox : _exeCreatedDateLabel = New Label : _exeCreatedDateTextBox = New TextBox
        _iniFileLabel = New Label : _iniFileTextBox = New TextBox : _userNameLabel = New Label : _userNameTextBox = New TextBox : _userDomainLabel = New Label : _userDomainTextBox = New TextBox
        _networkLabel = New Label : _networkTextBox = New TextBox : _placeholderLabel = New Label : _computerNameTextBox = New TextBox
        _osFullNameLabel = New Label : _osFullNameTextBox = New TextBox : _osPlatformTextBox = New TextBox : _osVersionTextBox = New TextBox
        _machineFrameworkLabel = New Label : _machineFrameworkTextBox = New TextBox : _buildFrameworkLabel = New Label : _buildFrameworkTextBox = New TextBox
        _totalPhysicalMemoryLabel = New Label : _totalPhysicalMemoryTextBox = New TextBox : _availablePhysicalMemoryTextBox = New TextBox
        _availableVirtualMemoryLabel = New Label : _totalVirtualMemoryTextBox = New TextBox : _availableVirtualMemoryTextBox = New TextBox : TxtMemo = New TextBox

        'フォーム
        Me.Text = "詳細設定"
        Me.ClientSize = New Size(900, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True
        _mainTabControl.Location = New Point(4, 4)
        _mainTabControl.Size = New Size(892, 560)
        Me.Controls.Add(_mainTabControl)
        ' TabPages(1) はファイルのパターン、TabPages(2) はデータベース（名前で探される）。
        For Each page As TabPage In New TabPage() {_tabPageConnection, _tabPageFileBackupPatterns, _tabPageAccessDb, _tabPageUserPassword,
                                                   _tabPageLogin, _tabPageMaintenance, _tabPageFolders, _tabPageEnvironment}
            page.AutoScroll = True
            _mainTabControl.TabPages.Add(page)
        Next
        _tabPageConnection.Text = "Web接続" : _tabPageFileBackupPatterns.Text = "ファイル" : _tabPageAccessDb.Text = "データベース"
        _tabPageUserPassword.Text = "暗号化・プロキシ" : _tabPageLogin.Text = "一般設定" : _tabPageMaintenance.Text = "メンテナンス"
        _tabPageFolders.Text = "フォルダ" : _tabPageEnvironment.Text = "環境"
        Row(Me, _statusBarLabel, "", 520, _testButton, "テスト", _printScreenButton, "画面印刷", _exitButton, "閉じる")

        'Web接続
        Dim p As Control = _tabPageConnection
        Row(p, _titleLabel, "サーバ", _settingNumberComboBox, _sourceNameLabel, "接続先名", _sourceNameTextBox)
        Row(p, _urlLabel, "URL", _urlTextBox, 520)
        Row(p, _baseFolderLabel, "フォルダ", _baseFolderTextBox, _sourceNameNoteLabel, "補足", _davBaseFolderTextBox)
        Row(p, _basicIdLabel, "ID", _basicIdTextBox, _basicPasswordLabel, "パスワード", _basicPasswordTextBox, _loginPasswordButton, "設定")
        Row(p, _registerWebSettingsButton, "登録", _clearWebSettingsButton, "クリア", _loginTestButton, "接続テスト", _ftpListButton, "ファイルリスト")
        Row(p, _optionLabel82, "フォルダ作成・削除", _makeFolderTextBox, _createFolderButton, "フォルダ作成", _deleteFolderButton, "フォルダ削除")
        Row(p, _clearManagementTableButton, "管理テーブル クリア", 160, _webDetailCheckBox, "詳細設定")
        Row(p, _webDetailGroupBox, "詳細設定")
        Dim g As Control = _webDetailGroupBox
        Row(g, _uploadMaxSizeLabel, "最大サイズ(MB)", _uploadMaxSizeTextBox, 80, _timeoutLabel, "タイムアウト", _timeoutTextBox, 80, _timeoutUnitLabel, "ms", 40)
        Row(g, _errorSleepLabel, "エラー時待ち", _errorSleepTextBox, 80, _errorSleepUnitLabel, "ms", 40, _errorTryMaxLabel, "エラー再試行", _errorTryMaxTextBox, 80, _errorTryMaxUnitLabel, "回", 40)
        Row(g, _optionLabel124, "応答待ち(ms)", _responseSleepTimeTextBox, 80, _optionLabel122, "名前の先頭", _rnHeaderTextBox, 80, _optionLabel94, "リトライ上限", _upScCheckComboBox)
        Row(g, _bkUpNumberLabel, "バックアップ世代", _urlBkUpNumberComboBox, _urlFileCutSizeTLabel, "ファイル分割サイズ", _urlFileCutSizeTextBox, 80, _urlFileCutSizeMLabel, "MB", 40)
        Row(g, _fileBarcodeCheckBox, "ファイル名を暗号化", _filePassWordLabel, "File PassWord", _filePassWordTextBox, _setFilePassWordButton, "設定")

        'ファイル（TabPages(1)）: 3 行のフォルダ設定
        p = _tabPageFileBackupPatterns
        Dim slots()() As Control = {
            New Control() {_patternFolderLabel00, _patternFolderTextBox00, _patternBrowseButton00, _patternInvestigateButton00, _patternMatchMaskLabel00, _patternMatchMaskTextBox00, _patternExcMaskLabel00, _patternExcMaskTextBox00,
                           _patternBatFileLabel00, _patternBatFileTextBox00, _patternNumberLabel00, _patternNumberTextBox00, _patternSizeTextBox00, _patternSizeUnitLabel00},
            New Control() {_patternFolderLabel01, _patternFolderTextBox01, _patternBrowseButton01, _patternInvestigateButton01, _patternMatchMaskLabel01, _patternMatchMaskTextBox01, _patternExcMaskLabel01, _patternExcMaskTextBox01,
                           _patternBatFileLabel01, _patternBatFileTextBox01, _patternNumberLabel01, _patternNumberTextBox01, _patternSizeTextBox01, _patternSizeUnitLabel01},
            New Control() {_patternFolderLabel02, _patternFolderTextBox02, _patternBrowseButton02, _patternInvestigateButton02, _patternMatchMaskLabel02, _patternMatchMaskTextBox02, _patternExcMaskLabel02, _patternExcMaskTextBox02,
                           _patternBatFileLabel02, _patternBatFileTextBox02, _patternNumberLabel02, _patternNumberTextBox02, _patternSizeTextBox02, _patternSizeUnitLabel02}}
        For n As Integer = 0 To 2
            Dim s() As Control = slots(n)
            Row(p, s(0), "フォルダ " & (n + 1).ToString, s(1), 480, s(2), "参照", s(3), "調査")
            Row(p, s(4), "対象マスク", s(5), s(6), "除外マスク", s(7))
            Row(p, s(8), "バッチファイル", s(9), s(10), "ファイル数", s(11), 80, s(12), 80, s(13), "KB", 40)
            s(1).Name = "TxtFBp_Folder0" & n : s(2).Name = "BtnFBp_参照0" & n : s(3).Name = "BtnFBp_調査0" & n
            s(5).Name = "TxtFBp_MatchMask0" & n : s(7).Name = "TxtFBp_ExcMask0" & n : s(9).Name = "TxtFBp_BatFile0" & n
            s(11).Name = "TxtFBp_number0" & n : s(12).Name = "TxtFBp_Size0" & n
            s(1).AllowDrop = True : s(9).AllowDrop = True
        Next
        Row(p, _iconMatchMaskLabel, "アイコン対象", _iconMatchMaskTextBox, _iconExcMaskLabel, "アイコン除外", _iconExcMaskTextBox)
        Row(p, _registerPatternButton, "登録")

        'データベース（TabPages(2)）: 行番号 1-3 が名前の末尾
        p = _tabPageAccessDb
        Row(p, _accessTitleLabel, "Access データベース", 300)
        Dim mdb() As TextBox = {_accessMdbTextBox1, _accessMdbTextBox2, _accessMdbTextBox3}
        Dim sqlBat() As TextBox = {_sqlBatFileTextBox1, _sqlBatFileTextBox2, _sqlBatFileTextBox3}
        Dim sqlBackup() As TextBox = {_sqlBackupFileTextBox1, _sqlBackupFileTextBox2, _sqlBackupFileTextBox3}
        Dim sqlPw() As TextBox = {_sqlPasswordTextBox1, _sqlPasswordTextBox2, _sqlPasswordTextBox3}
        Dim setPw() As Button = {_setDbPasswordButton1, _setDbPasswordButton2, _setDbPasswordButton3}
        Row(p, _accessFileLabel1, "Access 1", mdb(0), 380, _accessPasswordLabel1, "パスワード", _accessPasswordTextBox1)
        Row(p, _accessFileLabel2, "Access 2", mdb(1), 380, _accessPasswordLabel2, "パスワード", _accessPasswordTextBox2)
        Row(p, _accessFileLabel3, "Access 3", mdb(2), 380, _accessPasswordLabel3, "パスワード", _accessPasswordTextBox3)
        Row(p, _dbTitleLabel, "SQL Server", 300)
        Row(p, _dbBatLabel1, "バッチ 1", sqlBat(0), 260, _dbFileLabel1, "バックアップ 1", sqlBackup(0), 260)
        Row(p, _dbIdLabel1, "ID", _sqlIdTextBox1, _dbPasswordLabel1, "パスワード", sqlPw(0), setPw(0), "設定")
        Row(p, _dbBatLabel2, "バッチ 2", sqlBat(1), 260, _dbFileLabel2, "バックアップ 2", sqlBackup(1), 260)
        Row(p, _dbIdLabel2, "ID", _sqlIdTextBox2, _dbPasswordLabel2, "パスワード", sqlPw(1), setPw(1), "設定")
        Row(p, _dbBatLabel3, "バッチ 3", sqlBat(2), 260, _dbFileLabel3, "バックアップ 3", sqlBackup(2), 260)
        Row(p, _dbIdLabel3, "ID", _sqlIdTextBox3, _dbPasswordLabel3, "パスワード", sqlPw(2), setPw(2), "設定")
        Row(p, _registerDbFileButton, "登録", _openTemplateBatchFolderButton, "フォルダを開く", 130, _dbDescriptionLabel, "", 400)
        For i As Integer = 0 To 2
            mdb(i).Name = "TxtAccessMdb_" & (i + 1) : sqlBat(i).Name = "TxtSQLBatFile_" & (i + 1) : sqlBackup(i).Name = "TxtSQLbackupFile_" & (i + 1)
            sqlPw(i).Name = "TxtSQLPW_" & (i + 1) : setPw(i).Name = "BtnSetDBPW_" & (i + 1)
            mdb(i).AllowDrop = True : sqlBat(i).AllowDrop = True : sqlBackup(i).AllowDrop = True
        Next

        '暗号化・プロキシ
        p = _tabPageUserPassword
        Row(p, _userPassWdLabel, "Data パスワード", _userPassWdTextBox, _userPassWdButton, "設定")
        Row(p, _optionLabel112, "Copy パスワード", _copyPassWdTextBox, _setCopyPassWdButton, "設定")
        Row(p, _compressBarcodeLabel, "圧縮・暗号化", _compressBarcodeComboBox, 160, _compressBarcodeTextBox, 520)
        Row(p, _noCompressionCheckBox, "圧縮しない拡張子", _noCompressExtensionTextBox, 520)
        Row(p, _systemTitleLabel, "システムタイトル", _systemTitleTextBox, 300)
        Row(p, _passwordStrengthLabel, "パスワードの強度", 180, _encryptionStrengthLabel, "セキュリティの脅威", 180, _extractToolLabel, "解凍ツール", 180)
        Row(p, _registerLocalSettingsButton, "登録", _localDetailCheckBox, "詳細設定")
        Row(p, _localDetailGroupBox, "詳細設定")
        g = _localDetailGroupBox
        Row(g, _weightTimeLabel, "ウェイト", _weightTimeTextBox, 80, _processDisplayCheckBox, "処理表示", _ftpSysLogCheckBox, "ログ出力")
        Row(g, _proxyLabel, "プロキシ", _proxyComboBox, 160, _proxyTestButton, "プロキシテスト", 130)
        Row(g, _proxyUrlLabel, "Proxy_URL", _proxyUrlTextBox, 300, _proxyIdLabel, "Proxy_ID", _proxyIdTextBox)
        Row(g, _proxyPasswordLabel, "Proxy_PW", _proxyPasswordTextBox, _proxyBypassLabel, "除外リスト", _proxyBypassTextBox, 300)

        '一般設定
        p = _tabPageLogin
        Row(p, _sysPasswordLabel, "設定画面 パスワード", _sysPasswordTextBox, _screenPasswordButton, "設定")
        Row(p, _deleteWorkFolderCheckBox, "作業フォルダ削除", _copyEndMessageCheckBox, "コピー終了メッセージ", _openPasswordCheckBox, "オープンパスワード")
        Row(p, _syncCheckBox, "同期", _downloadOverwriteCheckBox, "ダウンロード上書き", _fileShareCheckBox, "旧バージョン対応")
        Row(p, _downloadDstLabel, "ダウンロード先", _downloadDstComboBox, _fontSizeLabel, "フォントサイズ", _fontSizeComboBox, _optionLabel93, "フォント(メイン)", _fontMainFolderTextBox, 80)
        Row(p, _saveSystemSettingsButton, "登録")
        Row(p, _dotNetZipTextBox, 860)
        Row(p, _createSettingsMigrationFileButton, "設定移行ファイル作成", 170, _printSettingsSheetButton, "設定シート", 130, _makeUpdateFileCheckBox, "アップデートファイル作成", 220)
        Row(p, _dotNetZipLabel, "DotNetZip ライセンス", 160, _showDotNetZipSiteButton, "DotNetZip", _dotNetZipMessageLabel, "", 400)
        Row(p, _optionLabel123, "Fx バージョン", _bFxCTextBox, 400)

        'メンテナンス
        p = _tabPageMaintenance
        Row(p, _backupSourceNameLabel, "ストレージ", _backupSettingComboBox, _backupSourceNameTextBox, _rebuildDav010TableButton, "Web より管理情報を戻す", 200)
        Row(p, _statusBaseLabel, "", 600)
        Row(p, _backupVersionCountLabel, "削除履歴", _backupVersionComboBox, _backupVersionDateLabel, "削除日付", _backupVersionDatePicker, _cleanHistoryButton, "過去履歴を整理", 140)
        Row(p, _backupVersionStorageLabel, "ストレージ", _backupVersionStorageComboBox, _backupVersionStorageTextBox)
        Row(p, _clearAllTablesButton, "データベース全クリア", 200, _clearUpdateTableButton, "アップロード管理テーブル クリア", 240, _clearTransferTableButton, "受信ログ クリア", 200)
        Row(p, _clearReservationTableButton, "予約削除", 200, _restoreDav013Button, "フォルダ(dav013)復元", 240, _optimizeAccessButton, "最適化", 200)
        Row(p, _optionLabel68, "ログ整理", _dav012OldComboBox, _organizeDav012Button, "古いログを削除", 200)
        Row(p, _optionLabel116, "復号 ストレージ", _hbBNameComboBox, _hbBNameSourceNameTextBox, _hbBarcodeComboBox, 160)
        Row(p, _optionLabel119, "ユーザー", 80, _hbUserPassWdTextBox, 150, _optionLabel120, "パスワード", 80, _hbCopPassWdTextBox, 150, _optionLabel121, "証明書", 80, _hbFilePassWordTextBox, 150, _hbDispPwCheckBox, "表示", 60)
        Row(p, _optionLabel69, "フォルダ", _hbFolderTextBox, 480, _hbDecryptButton, "復号化")
        Row(p, _hbWorkStepLabel, "", 600)
        Row(p, _bNameLabel, "パス", _bNameSrcTextBox, 480, _bNameButton, "復号")
        Row(p, _optionLabel115, "復号結果", _bNameDstTextBox, 480)
        _hbFolderTextBox.AllowDrop = True : _bNameSrcTextBox.AllowDrop = True
        _backupVersionDatePicker.Format = DateTimePickerFormat.Short

        'フォルダ
        p = _tabPageFolders
        Row(p, _workFolderLabel, "作業フォルダ", _workFolderTextBox, 520, _openWorkFolderButton, "開く")
        Row(p, _logFolderLabel, "ログフォルダ", _logFolderTextBox, 520, _openLogFolderButton, "開く")
        Row(p, _outFolderLabel, "出力フォルダ", _outFolderTextBox, 520, _openOutFolderButton, "開く")
        Row(p, _inFolderLabel, "ストレージ", _inFolderTextBox, 520, _openInFolderButton, "開く")

        '環境
        p = _tabPageEnvironment
        Row(p, _freeSoftLabel, "エディション", _freeSoftTextBox, 400)
        Row(p, _exeNameLabel, "実行ファイル", _exeNameTextBox, _exeVersionLabel, "バージョン", _exeVersionTextBox)
        Row(p, _installPathLabel, "インストール先", _installPathTextBox, _exeCreatedDateLabel, "更新日時", _exeCreatedDateTextBox)
        Row(p, _iniFileLabel, "設定ファイル", _iniFileTextBox, 520)
        Row(p, _userNameLabel, "ユーザー名", _userNameTextBox, _userDomainLabel, "ドメイン", _userDomainTextBox)
        Row(p, _networkLabel, "ネットワーク", _networkTextBox, _placeholderLabel, "コンピュータ名", _computerNameTextBox)
        Row(p, _osFullNameLabel, "OS", _osFullNameTextBox, 300, _osPlatformTextBox, 100, _osVersionTextBox, 160)
        Row(p, _machineFrameworkLabel, ".NET Framework", _machineFrameworkTextBox, _buildFrameworkLabel, "ビルド時", _buildFrameworkTextBox)
        Row(p, _totalPhysicalMemoryLabel, "物理メモリ 全体/空き", _totalPhysicalMemoryTextBox, _availablePhysicalMemoryTextBox)
        Row(p, _availableVirtualMemoryLabel, "仮想メモリ 全体/空き", _totalVirtualMemoryTextBox, _availableVirtualMemoryTextBox)
        Row(p, TxtMemo, 860)
        TxtMemo.Name = "txt特記事項"
        TxtMemo.Multiline = True
        TxtMemo.Height = 80

        'コンボボックスの項目（SelectedIndex で選ぶもの）
        _compressBarcodeComboBox.Items.AddRange(New Object() {"しない", "無限鍵暗号", "Zip 256bitAES暗号"})
        _hbBarcodeComboBox.Items.AddRange(New Object() {"しない", "無限鍵暗号", "Zip 256bitAES暗号"})
        _proxyComboBox.Items.AddRange(New Object() {"使用しない", "IEの設定を使用", "明示的に指定"})
        _downloadDstComboBox.Items.AddRange(New Object() {"1", "2"})
        For Each box As TextBox In New TextBox() {_basicPasswordTextBox, _filePassWordTextBox, _accessPasswordTextBox1, _accessPasswordTextBox2, _accessPasswordTextBox3,
                                                  _sqlPasswordTextBox1, _sqlPasswordTextBox2, _sqlPasswordTextBox3, _userPassWdTextBox, _copyPassWdTextBox,
                                                  _proxyPasswordTextBox, _sysPasswordTextBox}
            box.PasswordChar = "*"c
        Next
        For Each link As Label In New Label() {_passwordStrengthLabel, _encryptionStrengthLabel, _extractToolLabel, _dotNetZipLabel}
            link.ForeColor = Color.Blue
        Next
        _dotNetZipTextBox.AllowDrop = True
    End Sub

    ''' <summary>
    ''' parent の次の行に items を左から並べる。文字列は直前のコントロールの Text、整数はその幅。
    ''' グループボックスは中の行に合わせて高さを伸ばす。
    ''' </summary>
    Private Sub Row(ByVal parent As Control, ByVal ParamArray items() As Object)
        ' Each call starts a new row below the lowest control already in parent, 4 px under its
        ' bottom; inside a group box the first row starts at 20 so it clears the caption.
        Dim top As Integer = If(TypeOf parent Is GroupBox, 20, 8)
        For Each c As Control In parent.Controls
            top = Math.Max(top, c.Bottom + 4)
        Next
        Dim left As Integer = 8
        Dim last As Control = Nothing
        For Each item As Object In items
            ' A string sets the Text of the control placed just before it.
            If TypeOf item Is String Then
                last.Text = CStr(item)
            ElseIf TypeOf item Is Integer Then
                ' A number replaces the default width and moves the cursor by the difference. For
                ' example, a TextBox placed at 200 and then given 480 pushes the next control 280
                ' px further right.
                left += CInt(item) - last.Width
                last.Width = CInt(item)
            Else
                last = CType(item, Control)
                ' Labels and check boxes drop 3 px so their text lines up with the text boxes in
                ' the same row.
                last.Location = New Point(left, top + If(TypeOf last Is Label OrElse TypeOf last Is CheckBox, 3, 0))
                If TypeOf last Is Label Then
                    last.Width = 120
                ElseIf TypeOf last Is TextBox Then
                    last.Width = 200
                ElseIf TypeOf last Is ComboBox Then
                    last.Width = 80
                ElseIf TypeOf last Is CheckBox Then
                    last.Width = 170
                ElseIf TypeOf last Is GroupBox Then
                    last.Width = 860
                Else
                    last.Width = 110
                End If
                parent.Controls.Add(last)
                left += last.Width + 6
            End If
        Next
        ' The group box height follows its newest row. A first row at top 20 gives a height of 54.
        If TypeOf parent Is GroupBox Then parent.Height = top + 34
    End Sub

End Class
