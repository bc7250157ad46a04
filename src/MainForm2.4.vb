Imports System.IO
Imports System.Threading

Partial Public Class MainForm2
    Inherits System.Windows.Forms.Form

    Private _fileHelper As FileHelper

    Private Sub SaveOptions(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveOptionsButton.Click
        '保存

        If CheckBoxOne.Checked = True Then
            StartupModule.Ini.Settings.StartupMode = "1"
        Else
            StartupModule.Ini.Settings.StartupMode = "0"
        End If

        'FlashUP
        StartupModule.Ini.Settings.FlashNew = FlagCheckBox.Checked
        StartupModule.Ini.Settings.UseDbPassword = CheckBox038.Checked
        StartupModule.Ini.Settings.PasswordSync = CheckBox040.Checked
        ' The stored mode is one-based: the first item stores 1, and no selection (-1) stores 0.
        StartupModule.Ini.Settings.DbPasswordMode = ComboBox042.SelectedIndex + 1
        ' Val reads only the leading number and yields 0 for text without one, so "100MB" stores
        ' 100. CInt rounds fractions and throws on values beyond Integer range.
        StartupModule.Ini.Settings.FileSizeLimit = CInt(Val(ComboBox049.Text))
        StartupModule.Ini.Settings.InputCount = CInt(Val(SixthInfoBox.Text))
        StartupModule.Ini.Settings.OldSaveMode = CheckBox075.Checked
        StartupModule.Ini.Settings.ClearOnCut = SecondFlagCheckBox.Checked

        'データ保存
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        MsgBox("登録完了")
    End Sub


    Private Sub OpenPasswordDialog(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasswordButton.Click
        'PassWord
        Dim ret As Integer = 0
        Dim NewPass As String = ""
        Dim pwFm2 As PasswordDialog = New PasswordDialog
        pwFm2.in_Title = "設定画面 パスワード設定"
        pwFm2.in_PWLable = StartupModule.Ini.Settings.SystemPassword
        pwFm2.in_cmnBt = 0
        pwFm2.in_OpenMode = 0
        pwFm2.ShowDialog()
        ret = pwFm2.out_GBack
        NewPass = pwFm2.out_NewPW
        pwFm2.Dispose()
        ' Only a positive out_GBack applies the dialog result; any other value leaves the stored
        ' password untouched.
        If ret > 0 Then
            If NewPass.Trim = "" Then
                Me.TextBoxThirtyEight.Text = ""
            Else
                ' The box shows a fixed placeholder, never the real password, so it only tells
                ' whether one is set.
                Me.TextBoxThirtyEight.Text = "1234"
            End If
            StartupModule.Ini.Settings.SystemPassword = NewPass.Trim
            ' Both passwords take the same trimmed value, and an empty entry clears both.
            StartupModule.Ini.Settings.OpenPassword = StartupModule.Ini.Settings.SystemPassword
            ' Copied here as well, so this save carries the checkbox state shown on screen.
            StartupModule.Ini.Settings.ClearOnCut = SecondFlagCheckBox.Checked

            'データ保存
            Dim SysError As String = Nothing
            StartupModule.Ini.SaveSettings(SysError)
            Call UpdateButtonVisibility()
            MsgBox("登録完了")
        End If
    End Sub

    Private Sub HandleFileDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles SettingsFileTextBox.DragDrop
        'ドラッグ＆ドロップ実行メソッド

        Dim tag As Integer

        Dim textbox1 As TextBox

        textbox1 = DirectCast(sender, TextBox)

        Dim data As Object = e.Data.GetData(DataFormats.FileDrop)
        ' When several files are dropped only the first is used.
        Dim File As String = data(0)
        textbox1.Text = File
        tag = ImportSettingsFile(File)

    End Sub
    Private Sub AllowFileDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles SettingsFileTextBox.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Without an effect set, the drop is refused and DragDrop never fires.
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    '------------------------------------------------------------------------------------------------
    Private Function ImportSettingsFile(ByVal AllFN As String) As Integer
        '------------------------------------------------------------------------------------------------
        Dim KeyFPath As String = ""
        Dim KeyF As String = ""
        Dim KeyEx As String = ""

        'パスを分解
        KeyFPath = System.IO.Path.GetDirectoryName(AllFN)                            'FilePath
        KeyF = System.IO.Path.GetFileNameWithoutExtension(AllFN)                 'File名
        KeyEx = System.IO.Path.GetExtension(AllFN)                                         '拡張子

        Dim ret As Integer = 0
        '実行
        '設定ファイル
        If KeyF.ToUpper.IndexOf("Fonline_SetFile".ToUpper) = 0 Then
            ' MigrateSettings returns the item count as text. When the count is above zero it ends
            ' the process and never returns here.
            ret = CInt(MigrateSettings(AllFN))
            Return ret
        End If

        Return 0
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function CreateDistributionArchive(ByVal AllFN As String) As Integer
        '------------------------------------------------------------------------------------------------
        '配布用圧縮ファイル作成
        '------------------------------------------------------------------------------------------------
        Dim KeyFPath As String = ""
        Dim KeyF As String = ""
        Dim KeyEx As String = ""

        Dim DstF As String = ""
        Dim tag As Integer = 0

        'パスを分解
        KeyFPath = System.IO.Path.GetDirectoryName(AllFN)                            'FilePath
        KeyF = System.IO.Path.GetFileNameWithoutExtension(AllFN)                 'File名
        KeyEx = System.IO.Path.GetExtension(AllFN)                                         '拡張子

        '圧縮ファイル
        Dim tmp2_FileNames(0) As String

        ' The archive sits beside the source with ".Fx" added to the full name, so "C:\d\a.txt"
        ' gives "C:\d\a.txt.Fx".
        Dim dt As String = KeyFPath & "\" & KeyF & KeyEx & ".Fx"
        DstF = dt

        'Fx圧縮
        tmp2_FileNames(0) = AllFN
        tag = ArchiveApi.PackFiles(DstF, tmp2_FileNames, "ARCHIVE_PASSWORD", "ARCHIVE_PASSWORD", 1, "", Nothing, Nothing, Nothing, Nothing, Nothing)
        ' A negative result from PackFiles is returned without a message; success returns 1.
        If tag < 0 Then Return tag

        MessageBox.Show("配布用" & vbCrLf & _
                                "圧縮ファイル作成完了" & vbCrLf & vbCrLf & vbCrLf & DstF, "", MessageBoxButtons.OK, _
              MessageBoxIcon.Information)
        Return 1
    End Function

    Private Function MigrateSettings(ByVal AllFN As String) As String
        '------------------------------------------------------------------------------------------------
        '設定移行ファイル読込
        '------------------------------------------------------------------------------------------------
        Dim clc080_frmImpSetting As SettingsImporter
        Dim KeyData() As Byte
        Dim ret As Integer
        Dim ImpCsNum As Integer
        Dim WorkStr As String = ""
        ImpCsNum = 0
        ret = 0

        clc080_frmImpSetting = New SettingsImporter(AppState.SettingsFile, AppState.KeySeed)
        ' The placeholder text in the box counts as no file chosen; it is compared after trimming.
        If AllFN.Trim = "設定移行ファイルを、ここにドラッグドロップ" Then
            Dim msg(1) As String

            msg(0) = "ファイルが指定されていません。" & vbCrLf & vbCrLf
            msg(1) = AllFN
            MessageBox.Show(String.Concat(msg), "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return CStr(0)
        End If
        '退避
        File.Copy(AppState.SettingsFile, AppState.SettingsFile & "_bkup", True)

        ' The current key bytes are kept aside for afterwards. While the import runs, the key is
        ' set from AppState.KeySeed, the same seed given to SettingsImporter, and folders and
        ' settings are written out under it.
        KeyData = StartupModule.CryptKey.KeyData
        CryptoHelper.SetKey(StartupModule.CryptKey, AppState.KeySeed)
        Dim SysError As String = Nothing
        ret = FolderSettings.SaveAllFolders(AppState.SettingsFile, SysError)
        SysError = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        ImpCsNum = clc080_frmImpSetting.ImportSettingsFile(AllFN, "UserPassWd", _retryCount, LabelOne)

        '再取得
        StartupModule.Ini.LoadSettings()
        ret = FolderSettings.LoadAllFolders(AppState.SettingsFile)
        StartupModule.CryptKey.KeyData = KeyData
        CryptoHelper.SetKey(StartupModule.CryptKey)
        SysError = Nothing
        ret = FolderSettings.SaveAllFolders(AppState.SettingsFile, SysError)
        SysError = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        ' Only when at least one item was imported: stored Dav records and the
        ' Folder/IconSet/DataSet value are cleared, both databases are closed, and End stops the
        ' process at once. FormClosing and other shutdown handlers do not run after End, so the
        ' connections have to be closed here first.
        If ImpCsNum > 0 Then
            ret = FileTransferModule.DeleteDavRecords("")
            ret = StartupModule.Ini.WriteSectionValue("Folder", "IconSet", "DataSet", "")
            StartupModule.Ini.LoadSettings()

            MessageBox.Show("設定移行ファイル、読込完了" & vbCrLf & "一旦終了します。" & vbCrLf & vbCrLf & "件数=" & CStr(ImpCsNum) & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2)
            _connectionManager.CloseConnection(AppState.SystemDb, Nothing)                             'SYSDBｸﾛｰｽﾞ
            _connectionManager.CloseConnection(AppState.UserDb, Nothing)

            End
        End If

        ' Zero means nothing was imported. The settings file still holds the rewritten copy made
        ' above.
        Return CStr(ImpCsNum)
    End Function


    Private Sub OpenLicensePage(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicenseButton.Click
        'Lic
        System.Diagnostics.Process.Start("http://dotnetzip.codeplex.com/license")
    End Sub

    Private Sub OpenProjectPage(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProjectSiteButton.Click
        'DotNETZip Click
        System.Diagnostics.Process.Start("http://dotnetzip.codeplex.com/")
    End Sub

    Private Sub UpdateOptionStates(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox075.CheckedChanged
        ' While _isReady is True the dependent controls are left as they are.
        If _isReady Then Exit Sub
        ' Old-version mode forces DB password off, the second password mode and password sync on,
        ' and locks the first two. Unchecking only unlocks them; the forced values stay.
        If CheckBox075.Checked Then
            '旧バージョン対応
            CheckBox038.Checked = False
            ' ComboBox042 must hold at least two items or Items(1) throws.
            ComboBox042.Text = ComboBox042.Items(1).ToString
            CheckBox038.Enabled = False
            ComboBox042.Enabled = False


            'パスワード同期設定対応
            CheckBox040.Checked = True

        Else
            '通常モード
            CheckBox038.Enabled = True
            ComboBox042.Enabled = True

        End If

    End Sub

    Private Sub SaveAllSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSeven.Click

        Dim ret As Integer = 0

        'パス確認
        ret = _fileHelper.CheckPath(Me.TextBoxThirtyOne.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me.TextBoxTwentyNine.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me.TextBoxTwentySeven.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If

        'SQL関連
        ret = _fileHelper.CheckPath(Me.TextBoxThirtyTwo.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me.TextBoxThirtySix.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me.TextBoxThirtyFour.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If

        ' The in-memory settings take the new values before the Access checks below. If a check
        ' fails they stay changed in memory but are not written.
        StartupModule.Ini.Settings.AccessMdbPath1 = Me.TextBoxThirtyOne.Text.Trim
        StartupModule.Ini.Settings.AccessMdbPath2 = Me.TextBoxTwentyNine.Text.Trim
        StartupModule.Ini.Settings.AccessMdbPath3 = Me.TextBoxTwentySeven.Text.Trim
        StartupModule.Ini.Settings.DbName1 = Me.TextBoxThirty.Text.Trim
        StartupModule.Ini.Settings.DbName2 = Me.TextBoxTwentyEight.Text.Trim
        StartupModule.Ini.Settings.DbName3 = Me.TextBoxTwentyFive.Text.Trim
        StartupModule.Ini.Settings.SqlBatFile1 = Me.TextBoxThirtyThree.Text.Trim
        StartupModule.Ini.Settings.SqlBatFile2 = Me.TextBoxThirtySeven.Text.Trim
        StartupModule.Ini.Settings.SqlBatFile3 = Me.TextBoxThirtyFive.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile1 = Me.TextBoxThirtyTwo.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile2 = Me.TextBoxThirtySix.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile3 = Me.TextBoxThirtyFour.Text.Trim
        StartupModule.Ini.Settings.DbUserId1 = Me.TextBox064.Text.Trim
        StartupModule.Ini.Settings.DbUserId2 = Me.TextBox059.Text.Trim
        StartupModule.Ini.Settings.DbUserId3 = Me.TextBox054.Text.Trim
        StartupModule.Ini.Settings.DbPassword1 = Me.TextBox063.Text.Trim
        StartupModule.Ini.Settings.DbPassword2 = Me.TextBox058.Text.Trim
        StartupModule.Ini.Settings.DbPassword3 = Me.TextBox053.Text.Trim

        'AccessDB確認
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessMdbPath1) < 1 Then Exit Sub
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessMdbPath2) < 1 Then Exit Sub
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessMdbPath3) < 1 Then Exit Sub

        'データ保存
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        MessageBox.Show("登録完了" & vbCrLf & vbCrLf & "注意）設定を有効にする為、" & vbCrLf & _
                       "         一旦、終了して下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Private Sub OpenDataFolder(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button035.Click
        'エクスプローラ起動
        System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & AppState.ProgramRoot & Chr(34))

        ' The UI thread is blocked for two seconds after Explorer is started.
        Thread.Sleep(2000)

    End Sub

    ''' <summary>
    ''' A blank value passes, so an unused slot is allowed. Otherwise only .mdb or .accdb passes,
    ''' ignoring case; whether the file exists is not checked. A bad extension shows the message and
    ''' returns -1.
    ''' </summary>
    Private Function ValidateAccessFile(ByVal value As String) As Integer
        'アクセス確認
        If value.Trim = "" Then Return 1
        Select Case System.IO.Path.GetExtension(value).ToUpper
            Case ".MDB", ".ACCDB"

            Case Else
                Dim msg(2) As String
                msg(0) = "指定されたアクセスファイルが不正です。" & vbCrLf
                msg(1) = "正しい拡張子ではありません" & vbCrLf & vbCrLf
                msg(2) = value
                MessageBox.Show(String.Concat(msg), "エラーメッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
        End Select

        Return 1
    End Function

    Private Sub DropAccessMdbPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxTwentySeven.DragDrop, TextBoxTwentyNine.DragDrop, TextBoxThirtyOne.DragDrop
        'Accessファイル入力用
        Dim Lp As Integer

        Dim tmp2 As String = DirectCast(sender, TextBox).Name

        Lp = CInt(tmp2.Substring("TxtAccessMdb_".Length, tmp2.Length - "TxtAccessMdb_".Length))
        Dim textbox1 As TextBox
        Dim tmp1 As String = ""
        textbox1 = DirectCast(sender, TextBox)
        Dim data As Object = e.Data.GetData(DataFormats.FileDrop)
        Dim FileName As String = data(0)
        textbox1.Text = FileName
    End Sub

    Private Sub AllowAccessMdbDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxTwentySeven.DragEnter, TextBoxTwentyNine.DragEnter, TextBoxThirtyOne.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    Private Sub DropSqlBatPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxThirtyThree.DragDrop, TextBoxThirtyFive.DragDrop, TextBoxThirtySeven.DragDrop
        'Batファイル
        Dim Lp As Integer

        Dim tmp2 As String = DirectCast(sender, TextBox).Name

        Lp = CInt(tmp2.Substring("TxtSQLBatFile_".Length, tmp2.Length - "TxtSQLBatFile_".Length))
        Dim textbox1 As TextBox
        Dim tmp1 As String = ""
        textbox1 = DirectCast(sender, TextBox)
        Dim data As Object = e.Data.GetData(DataFormats.FileDrop)
        Dim FileName As String = data(0)

        textbox1.Text = FileName

    End Sub


    Private Sub AllowSqlBatDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxThirtyThree.DragEnter, TextBoxThirtyFive.DragEnter, TextBoxThirtySeven.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    Private Sub DropSqlBackupPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxThirtyTwo.DragDrop, TextBoxThirtyFour.DragDrop, TextBoxThirtySix.DragDrop
        ' DBバックアップファイル
        Dim Lp As Integer

        Dim tmp2 As String = DirectCast(sender, TextBox).Name

        Lp = CInt(tmp2.Substring("TxtSQLbackupFile_".Length, tmp2.Length - "TxtSQLbackupFile_".Length))
        Dim textbox1 As TextBox
        Dim tmp1 As String = ""
        textbox1 = DirectCast(sender, TextBox)
        Dim data As Object = e.Data.GetData(DataFormats.FileDrop)
        Dim FileName As String = data(0)
        textbox1.Text = FileName

    End Sub

    Private Sub AllowSqlBackupDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBoxThirtyTwo.DragEnter, TextBoxThirtyFour.DragEnter, TextBoxThirtySix.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub SetDbPassword(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button052.Click, Button057.Click, Button062.Click
        'データベース pass 設定ボタン 
        Dim Lp As Integer
        Dim tmp2 As String = DirectCast(sender, Button).Name

        Lp = CInt(tmp2.Substring("BtnSetDBPW_".Length, tmp2.Length - "BtnSetDBPW_".Length))
        Dim textbox1 As TextBox = CType(MainTabControl.TabPages(2).Controls("TxtSQLPW_" + Lp.ToString()), TextBox)

        Dim ret As Integer = 0
        Dim NewPass As String = ""

        Dim pwFm2 As PasswordDialog = New PasswordDialog
        pwFm2.in_Title = "データベース パスワード設定"
        pwFm2.in_PWLable = ""
        pwFm2.in_cmnBt = 0
        pwFm2.ShowDialog()

        ret = pwFm2.out_GBack
        NewPass = pwFm2.out_NewPW
        pwFm2.Dispose()

        ' Only the text box changes; nothing is written to the settings file here.
        If ret > 0 Then
            textbox1.Text = NewPass
        End If

    End Sub


    '------------------------------------------------------------------------------------------
    Private Sub SetControlsVisible(ByVal Visible As Boolean)
        '------------------------------------------------------------------------------------------
        '設定項目の表示・非表示設定
        '------------------------------------------------------------------------------------------

        Label023.Visible = Visible
        LabelThirtyTwo.Visible = Visible
        LabelThirtyFive.Visible = Visible
        ButtonSeven.Visible = Visible
        Button035.Visible = Visible
        LabelThirtyOne.Visible = Visible
        LabelTwentyNine.Visible = Visible
        LabelTwentySix.Visible = Visible
        LabelThirty.Visible = Visible
        LabelTwentyEight.Visible = Visible
        LabelTwentyFive.Visible = Visible
        LabelThirtyFour.Visible = Visible
        LabelThirtyNine.Visible = Visible
        LabelThirtySeven.Visible = Visible
        LabelThirtyThree.Visible = Visible
        LabelThirtyEight.Visible = Visible
        LabelThirtySix.Visible = Visible
        Label061.Visible = Visible
        Label056.Visible = Visible
        Label051.Visible = Visible
        Label060.Visible = Visible
        Label055.Visible = Visible
        Label050.Visible = Visible
        TextBoxThirtyOne.Visible = Visible
        TextBoxTwentyNine.Visible = Visible
        TextBoxTwentySeven.Visible = Visible
        TextBoxThirty.Visible = Visible
        TextBoxTwentyEight.Visible = Visible
        TextBoxTwentyFive.Visible = Visible
        TextBoxThirtyThree.Visible = Visible
        TextBoxThirtySeven.Visible = Visible
        TextBoxThirtyFive.Visible = Visible
        TextBoxThirtyTwo.Visible = Visible
        TextBoxThirtySix.Visible = Visible
        TextBoxThirtyFour.Visible = Visible
        TextBox064.Visible = Visible
        TextBox059.Visible = Visible
        TextBox054.Visible = Visible
        TextBox063.Visible = Visible
        TextBox058.Visible = Visible
        TextBox053.Visible = Visible
        Button062.Visible = Visible
        Button057.Visible = Visible
        Button052.Visible = Visible
        TextBox08.Visible = Visible
        TextBox15.Visible = Visible
        TextBox09.Visible = Visible
        Label10.Visible = Visible
        Label17.Visible = Visible
        Label11.Visible = Visible

    End Sub

    Private Sub SwitchTab(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox01.SelectedIndexChanged
        Dim AWork As String
        '表示中か？
        If ComboBox01.SelectedIndex = _errorCount Then Exit Sub

        '選択された
        AWork = "表示を切り替えても、いいですか？" & vbCrLf & vbCrLf & "注）変更して ＆ 保存していない場合は、失われます。"
        Dim ret As DialogResult = MessageBox.Show(AWork, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If ret <> DialogResult.Yes Then
            Me.ComboBox01.SelectedIndex = _errorCount
            Exit Sub
        End If
        ' LoadItemDetails overwrites the controls, so unsaved edits for the previous server are
        ' lost. _errorCount moves only after the load.
        LoadItemDetails(StartupModule.Ini, ComboBox01.SelectedIndex)
        _errorCount = ComboBox01.SelectedIndex

    End Sub

    Private Sub StoreSiteSettings(ByRef clsWork As AppConfig, ByVal Num As Integer)
        'オプションシート(データ記録)
        clsWork.Settings.Sites(Num).ServerName = TextBox23.Text.ToLower.Trim
        clsWork.Settings.Sites(Num).ServerUrl = _backupSettings.AddTrailingChar(TextBoxOne.Text.Trim, "/")
        clsWork.Settings.Sites(Num).RemotePath = _backupSettings.AddTrailingChar(TextBox21.Text.Trim, "/")
        clsWork.Settings.Sites(Num).RemotePath = _backupSettings.RemoveLeadingChar(clsWork.Settings.Sites(Num).RemotePath, "/")
        clsWork.Settings.Sites(Num).AccountName = TextBoxThree.Text.Trim
        clsWork.Settings.Sites(Num).AccountPassword = TextBoxTwo.Text.Trim
        clsWork.Settings.Sites(Num).MainContentCount = CInt(Val(TextBox27.Text))
        clsWork.Settings.Sites(Num).TimeLimit = CInt(Val(TextBox26.Text))
        clsWork.Settings.Sites(Num).BlockLimit = CInt(Val(TextBox25.Text))
        clsWork.Settings.Sites(Num).MaxSendLength = CInt(Val(TextBox24.Text))
        clsWork.Settings.Sites(Num).SplitSize = CInt(Val(NinthInfoBox.Text))
        clsWork.Settings.Sites(Num).Note = SeventhInfoBox.Text.Trim
        clsWork.Settings.Sites(Num).FileNameLength = CInt(Val(FourthCombo.Text))

        'バックアップ設定
        clsWork.Settings.Sites(Num).BackupGenerations = CInt(Val(ComboBox033.Text))
        clsWork.Settings.Sites(Num).FileSplitSize = CInt(Val(TextBox031.Text))    'ファイル分割サイズ
        clsWork.Settings.Sites(Num).EncryptFileNames = CheckBox068.Checked
        clsWork.Settings.Sites(Num).FilePassword = TextBox072.Text.Trim
        clsWork.Settings.Sites(Num).Domain = TextBox22.Text.ToLower.Trim

        ' Without a licence the form values are overridden regardless of what is shown: one backup
        ' generation at most, split size 100000, no file name encryption and an empty file
        ' password.
        If Not StartupModule.IsLicensed Then
            If clsWork.Settings.Sites(Num).BackupGenerations > 1 Then
                clsWork.Settings.Sites(Num).BackupGenerations = 1
            End If
            clsWork.Settings.Sites(Num).FileSplitSize = 100000
            clsWork.Settings.Sites(Num).EncryptFileNames = False
            clsWork.Settings.Sites(Num).FilePassword = ""
        End If

    End Sub

    Private Sub StoreGeneralSettings(ByRef clsWork As AppConfig)
        clsWork.Settings.DataFolder = TextBox077.Text.Trim
        clsWork.Settings.BackupFolder = _backupFolderPath
        clsWork.Settings.BackupPath = _backupPath
        clsWork.Settings.IntervalValue = CInt(Val(TextBox009.Text))
        clsWork.Settings.AutoStartFlag = StartupModule.Ini.FormatBool(CheckBox014.Checked)
        clsWork.Settings.ModeIndex = ComboBox019.SelectedIndex
        clsWork.Settings.MinimizeFlag = StartupModule.Ini.FormatBool(CheckBox011.Checked)
        clsWork.Settings.ExcludeEnabled = FourthFlagCheckBox.Checked
        clsWork.Settings.ExcludeExtensions = FifthInfoBox.Text
        ' Spaces, ideographic spaces (U+3000) and tabs are removed and the list is upper-cased
        ' before commas are trimmed, so case and spacing in the box do not matter.
        clsWork.Settings.ExcludeExtensions = _backupSettings.ReplaceText(clsWork.Settings.ExcludeExtensions, " ", "")
        clsWork.Settings.ExcludeExtensions = _backupSettings.ReplaceText(clsWork.Settings.ExcludeExtensions, ChrW(&H3000), "")
        clsWork.Settings.ExcludeExtensions = _backupSettings.ReplaceText(clsWork.Settings.ExcludeExtensions, vbTab, "")
        clsWork.Settings.ExcludeExtensions = clsWork.Settings.ExcludeExtensions.ToUpper
        clsWork.Settings.ExcludeExtensions = _backupSettings.TrimChar(clsWork.Settings.ExcludeExtensions, ",")

        'プロキシ設定
        clsWork.Settings.ProxyIndex = ComboBox02.SelectedIndex
        clsWork.Settings.ProxyAddress = TextBox006.Text.Trim
        clsWork.Settings.ProxyPort = TextBox002.Text.Trim
        clsWork.Settings.ProxyUser = TextBox31.Text.Trim
        clsWork.Settings.ProxyPassword = TextBox004.Text.Trim
    End Sub

    '---------------------------------------------------------------------------
    Private Sub ClearWebSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearWebButton.Click
        'Web接続設定クリア
        '---------------------------------------------------------------------------
        Dim ret As DialogResult
        ' SvrNo is one-based for the message only; the site index passed on stays zero-based.
        Dim SvrNo As Integer = ComboBox01.SelectedIndex + 1
        Dim SvrName As String = TextBox23.Text
        ret = MessageBox.Show("Web接続設定をクリアしますか" & vbCrLf & vbCrLf & vbCrLf & "サーバ= " & SvrNo.ToString() & ":" & SvrName, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If ret <> DialogResult.Yes Then Exit Sub

        TextBox23.Text = ""
        FirstInfoBox.Text = ""
        TextBoxOne.Text = ""
        TextBox21.Text = ""
        TextBoxThree.Text = ""
        TextBoxTwo.Text = ""
        CheckBox068.Checked = False
        TextBox072.Text = ""

        TextBox27.Text = "500"
        TextBox26.Text = "7"
        TextBox25.Text = "5000"
        TextBox24.Text = 300000.ToString
        NinthInfoBox.Text = "0"
        SeventhInfoBox.Text = ""
        FourthCombo.Text = CStr(5)

        ' These defaults match the limits above. Paid level gets split size 12 and 3 generations;
        ' otherwise 100000 and 1.
        If StartupModule.LicenseState >= LicenseInfo.PaidLevel Then
            TextBox031.Text = "12"
            ComboBox033.Text = "3"
        Else
            TextBox031.Text = "100000"
            ComboBox033.Text = "1"
        End If

        ' Clearing writes the defaults into the selected site and saves at once; no separate Save
        ' is needed.
        StoreSiteSettings(StartupModule.Ini, ComboBox01.SelectedIndex)
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)

    End Sub

    '-------------------------------------------------------------------------
    Private Sub SaveWebSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveWebButton.Click
        '-------------------------------------------------------------------------
        If TextBoxOne.Text.Trim = "" Then
            Dim ret As DialogResult = MessageBox.Show("接続先サーバのＵＲＬが、未設定です。" & vbCrLf & vbCrLf & "このまま、保存しますか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If ret <> DialogResult.Yes Then Exit Sub
        End If

        If StartupModule.IsLicensed Then
            ' Licensed limit is 99 generations. Val gives 0 for non-numeric text, so a split size
            ' such as "abc" is rejected by the next check.
            If Val(ComboBox033.Text) > 99 Then
                MessageBox.Show("残せるバックアップは、" & 99.ToString() & "  世代までです。", "エラーメッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ComboBox033.Focus()
                Exit Sub
            End If
            If Val(TextBox031.Text) <= 0 Then
                MessageBox.Show("ファイル 分割サイズは、ゼロの設定出来ません。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim ret2 As DialogResult
            ' The warning appears only when the flag differs from the value saved for this site.
            ' The message states that changing it makes anything already stored unreadable.
            If StartupModule.Ini.Settings.Sites(ComboBox01.SelectedIndex).EncryptFileNames <> CheckBox068.Checked Then
                ret2 = MessageBox.Show("＜＜  注意 ＞＞" & vbCrLf & vbCrLf & "ファイル名の暗号化を  する、しない  を変更すると、" & vbCrLf & "今までストレージに保存したものが読めなくなってしまいます。" & vbCrLf & vbCrLf & "よろしいですか？" & vbCrLf & "試用期間中の注意）ファイル名を暗号化していると、継続してFree版として使用する場合に読み出せなくなります。" & vbCrLf & vbCrLf & _currentSettingsPath, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                If ret2 <> DialogResult.Yes Then Exit Sub
            End If

            ' The box offers Yes/No but either answer stops the save. The password group is opened
            ' so the user can enter one.
            If CheckBox068.Checked And TextBox072.Text.Trim = "" Then
                MessageBox.Show("ファイルパスワードが、未設定です。" & vbCrLf & vbCrLf & "File PassWord を設定して下さい。" & vbCrLf, "", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                CheckBox01.Checked = True
                GroupBox01.Visible = True
                Button070.Focus()
                Exit Sub
            End If

            Dim ret3 As DialogResult
            ' There is a warning only when encryption is on, a password was saved before and the
            ' new one differs. Setting a password for the first time passes without a prompt.
            If CheckBox068.Checked And Not (StartupModule.Ini.Settings.Sites(ComboBox01.SelectedIndex).FilePassword = "") And Not (TextBox072.Text.Trim = StartupModule.Ini.Settings.Sites(ComboBox01.SelectedIndex).FilePassword) Then
                ret3 = MessageBox.Show("＜＜  注意 ＞＞" & vbCrLf & vbCrLf & "ファイル名を暗号化するパスワードを変更すると、" & vbCrLf & "今までストレージに保存したものが読めなくなってしまいます。" & vbCrLf & vbCrLf & "よろしいですか？" & vbCrLf & vbCrLf & _currentSettingsPath, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                If ret3 <> DialogResult.Yes Then Exit Sub
            End If

            ' With encryption off the password box is emptied, so an empty file password is
            ' stored.
            If Not CheckBox068.Checked Then
                TextBox072.Text = ""
            End If
        ElseIf Val(ComboBox033.Text) > 1 Then
            MessageBox.Show("無償版の場合、残せるバックアップは、" & CStr(1) & "世代までです。", "エラーメッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ComboBox033.Focus()
            Exit Sub
        End If

        StoreSiteSettings(StartupModule.Ini, ComboBox01.SelectedIndex)
        'データ保存
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)
        MessageBox.Show("登録完了" & vbCrLf & vbCrLf & "注意）設定を有効にする為、" & vbCrLf & _
                       "         一旦、終了して下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    '-------------------------------------------------------------------------
    Private Sub ApplyServerSelection(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyServerButton.Click
        '-------------------------------------------------------------------------
        Dim ProxyNo As Integer = ComboBox02.SelectedIndex
        Dim ProxyAddress As String
        Dim ProxyPort As String
        Dim ProxyUser As String
        Dim ProxyName As String = ComboBox02.Text.Trim
        ProxyAddress = TextBox006.Text.Trim
        ProxyPort = TextBox002.Text.Trim
        ProxyUser = TextBox31.Text.Trim
        Dim ret As Integer = RunProxyTest(ProxyNo, ProxyName, ProxyAddress, ProxyPort, ProxyUser)
    End Sub
End Class
