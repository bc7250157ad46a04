' Edits the option pages of the main form and writes them into StartupModule.Ini.Settings, which
' every save handler persists with Ini.SaveSettings. Each save handler copies control values into
' Settings and then persists the whole object. Per-server web settings go into Settings.Servers,
' indexed by _settingNumberComboBox.SelectedIndex, while _errorCount remembers which index is
' currently loaded into the controls. Dropped files either fill path boxes or, when named like a
' settings-migration file, run MigrateSettings. MigrateSettings swaps the crypt key, imports,
' reloads, restores the key, re-saves and ends the process when anything was imported.
Imports System.IO
Imports System.Threading

Partial Public Class MainForm2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Path checker used by SaveAllSettings to validate the database and backup path boxes before
    ''' anything is stored.
    ''' </summary>
    Private _fileHelper As New FileCollector

    ''' <summary>
    ''' Copies the system-option controls into Settings and persists them in one SaveSettings call.
    ''' WorkFolderDeleteFlag is kept as the string "1" or "0", while the other flags are stored as
    ''' Booleans.
    ''' </summary>
    Private Sub SaveOptions(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _saveSystemSettingsButton.Click
        '保存

        If _deleteWorkFolderCheckBox.Checked = True Then
            StartupModule.Ini.Settings.WorkFolderDeleteFlag = "1"
        Else
            StartupModule.Ini.Settings.WorkFolderDeleteFlag = "0"
        End If

        'FlashUP
        StartupModule.Ini.Settings.CopyEndMessage = _copyEndMessageCheckBox.Checked
        StartupModule.Ini.Settings.SyncEnabled = _syncCheckBox.Checked
        StartupModule.Ini.Settings.DownloadOverwrite = _downloadOverwriteCheckBox.Checked
        ' Stored one-based. The second item (index 1) is saved as 2, and no selection (-1) is
        ' saved as 0.
        StartupModule.Ini.Settings.DownloadDestination = _downloadDstComboBox.SelectedIndex + 1
        ' Val reads leading digits and ignores the rest, so "12pt" stores 12 and non-numeric text
        ' stores 0.
        StartupModule.Ini.Settings.FontSize = CInt(Val(_fontSizeComboBox.Text))
        StartupModule.Ini.Settings.FontMainFolder = CInt(Val(_fontMainFolderTextBox.Text))
        StartupModule.Ini.Settings.FileShareEnabled = _fileShareCheckBox.Checked
        StartupModule.Ini.Settings.OpcFlag = _openPasswordCheckBox.Checked

        'データ保存
        Dim SysError As String = Nothing
        ' Nothing set above reaches disk until this call.
        StartupModule.Ini.SaveSettings(SysError)

        MsgBox("登録完了")
    End Sub


    ''' <summary>
    ''' Opens PasswordDialog seeded with the current system password. When out_GBack is positive, it
    ''' stores the trimmed new password into both SysPassword and SpSetting, saves, and refreshes
    ''' button visibility.
    ''' </summary>
    Private Sub OpenPasswordDialog(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _screenPasswordButton.Click
        'PassWord
        Dim ret As Integer = 0
        Dim NewPass As String = ""
        Dim pwFm2 As PasswordDialog = New PasswordDialog
        pwFm2.in_Title = "設定画面 パスワード設定"
        pwFm2.in_PWLable = StartupModule.Ini.Settings.SysPassword
        pwFm2.in_cmnBt = 0
        pwFm2.in_OpenMode = 0
        pwFm2.ShowDialog()
        ret = pwFm2.out_GBack
        NewPass = pwFm2.out_NewPW
        ' The dialog outputs are read into locals before it is disposed.
        pwFm2.Dispose()
        If ret > 0 Then
            ' The box never shows the real password. A blank entry clears it, and anything else is
            ' shown as a fixed four-character placeholder.
            If NewPass.Trim = "" Then
                Me._sysPasswordTextBox.Text = ""
            Else
                Me._sysPasswordTextBox.Text = "1234"
            End If
            StartupModule.Ini.Settings.SysPassword = NewPass.Trim
            StartupModule.Ini.Settings.SpSetting = StartupModule.Ini.Settings.SysPassword
            ' The current state of the open-password check box is saved together with the
            ' password, even though its own Save button was not pressed.
            StartupModule.Ini.Settings.OpcFlag = _openPasswordCheckBox.Checked

            'データ保存
            Dim SysError As String = Nothing
            StartupModule.Ini.SaveSettings(SysError)
            Call UpdateButtonVisibility()
            MsgBox("登録完了")
        End If
    End Sub

    ''' <summary>
    ''' Only the first dropped file is used. Its full path is put in the box and then passed to
    ''' ImportSettingsFile, which may end the process.
    ''' </summary>
    Private Sub HandleFileDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _dotNetZipTextBox.DragDrop
        'ドラッグ＆ドロップ実行メソッド

        Dim tag As Integer

        Dim textbox1 As TextBox

        textbox1 = DirectCast(sender, TextBox)

        Dim data As Object = e.Data.GetData(DataFormats.FileDrop)
        Dim File As String = data(0)
        textbox1.Text = File
        tag = ImportSettingsFile(File)

    End Sub
    ''' <summary>
    ''' Effect is set only for file drops. For anything else it stays at its default, so no DragDrop
    ''' event follows.
    ''' </summary>
    Private Sub AllowFileDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _dotNetZipTextBox.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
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

        ' Only names starting with Fonline_SetFile, compared case-insensitively, are imported. For
        ' example, "fonline_setfile_2" gives IndexOf 0 and is imported, while
        ' "old_Fonline_SetFile" gives 4 and the function returns 0.
        Dim ret As Integer = 0
        '実行
        '設定ファイル
        If KeyF.ToUpper.IndexOf("Fonline_SetFile".ToUpper) = 0 Then
            ' MigrateSettings returns the imported count as text. When that count is positive the
            ' process ends inside it, so this return only carries zero or a negative count.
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

        ' The archive is written beside the source with ".Fx" appended to the full file name, so
        ' C:\data\a.txt becomes C:\data\a.txt.Fx.
        Dim dt As String = KeyFPath & "\" & KeyF & KeyEx & ".Fx"
        DstF = dt

        'Fx圧縮
        tmp2_FileNames(0) = AllFN
        ' A one-element file list is packed. A negative result from PackFiles is passed straight
        ' back to the caller, and 1 means success.
        tag = ArchiveApi.PackFiles(DstF, tmp2_FileNames, "ARCHIVE_PASSWORD", "ARCHIVE_PASSWORD", 1, "", Nothing, Nothing, Nothing, Nothing, Nothing)
        If tag < 0 Then Return tag

        MessageBox.Show("配布用" & vbCrLf & _
                                "圧縮ファイル作成完了" & vbCrLf & vbCrLf & vbCrLf & DstF, "", MessageBoxButtons.OK, _
              MessageBoxIcon.Information)
        Return 1
    End Function

    ''' <summary>
    ''' Imports a settings-migration file. It backs up the ini file, saves the current state under
    ''' the seed key, runs SettingsImporter, reloads, then rewrites everything under the original
    ''' key. When any items were imported it clears related data and terminates the application.
    ''' </summary>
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

        clc080_frmImpSetting = New SettingsImporter(AppGlobals.IniFilePath, AppGlobals.KeySeed)
        ' The hint text of the drop box is rejected as "no file specified" and returns "0" before
        ' any file is touched.
        If AllFN.Trim = "設定移行ファイルを、ここにドラッグドロップ" Then
            Dim msg(1) As String

            msg(0) = "ファイルが指定されていません。" & vbCrLf & vbCrLf
            msg(1) = AllFN
            MessageBox.Show(String.Concat(msg), "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return CStr(0)
        End If
        '退避
        File.Copy(AppGlobals.IniFilePath, AppGlobals.IniFilePath & "_bkup", True)

        ' The current key bytes are kept aside for afterwards. While the import runs, the key is
        ' set from AppGlobals.KeySeed, the same seed given to SettingsImporter, and folders and
        ' settings are written out under it.
        KeyData = StartupModule.CryptKey.KeyBytes
        CryptoHelper.SetKey(StartupModule.CryptKey, AppGlobals.KeySeed)
        Dim SysError As String = Nothing
        ' Folder settings are saved before the general settings, and both complete before the
        ' importer reads the ini file.
        ret = FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, SysError)
        SysError = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        ' Returns the number of imported items. A count of zero or less skips the cleanup and
        ' shutdown below, and the application keeps running with the reloaded settings.
        ImpCsNum = clc080_frmImpSetting.ImportSettingsFile(AllFN, "UserPassWd", _retryCount, _statusBarLabel)

        '再取得
        StartupModule.Ini.LoadSettings()
        ' Settings and folders are reloaded while the seed key is still set, the key the file was
        ' last written under. Only afterwards are the saved key bytes put back and both sets
        ' rewritten under them.
        ret = FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)
        StartupModule.CryptKey.KeyBytes = KeyData
        CryptoHelper.SetKey(StartupModule.CryptKey)
        SysError = Nothing
        ret = FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, SysError)
        SysError = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        ' Only a positive count clears the DAV records, blanks the IconSet DataSet entry and
        ' reloads before shutting down.
        If ImpCsNum > 0 Then
            ret = FileTransferModule.DeleteDavRecords("")
            ret = StartupModule.Ini.WriteSectionValue("Folder", "IconSet", "DataSet", "")
            StartupModule.Ini.LoadSettings()

            MessageBox.Show("設定移行ファイル、読込完了" & vbCrLf & "一旦終了します。" & vbCrLf & vbCrLf & "件数=" & CStr(ImpCsNum) & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2)
            ' Both connections are closed explicitly because End stops execution at once, without
            ' running the form's normal closing code.
            _commandRunner.CloseConnection(AppGlobals.MainConnection, Nothing)                             'SYSDBｸﾛｰｽﾞ
            _commandRunner.CloseConnection(AppGlobals.LogConnection, Nothing)

            End
        End If

        ' Reached only when nothing was imported, so the text is "0" or a negative count.
        Return CStr(ImpCsNum)
    End Function


    ''' <summary>
    ''' Starts Explorer with a fixed web address as its argument. Process.Start returns without
    ''' waiting for it.
    ''' </summary>
    Private Sub OpenLicensePage(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dotNetZipLabel.Click
        'Lic
        System.Diagnostics.Process.Start("EXPLORER.EXE", "http://dotnetzip.codeplex.com/license")
    End Sub

    ''' <summary>
    ''' Same as OpenLicensePage, with a different fixed address.
    ''' </summary>
    Private Sub OpenProjectPage(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showDotNetZipSiteButton.Click
        'DotNETZip Click
        System.Diagnostics.Process.Start("EXPLORER.EXE", "http://dotnetzip.codeplex.com/")
    End Sub

    ''' <summary>
    ''' Does nothing while _isReady is True. File sharing forces sync off, download destination to
    ''' the second list item and overwrite on, and locks the first two. Clearing it only re-enables
    ''' those controls and does not restore earlier values.
    ''' </summary>
    Private Sub UpdateOptionStates(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _fileShareCheckBox.CheckedChanged
        If _isReady Then Exit Sub
        If _fileShareCheckBox.Checked Then
            '旧バージョン対応
            _syncCheckBox.Checked = False
            ' Requires the combo to hold at least two items, otherwise Items(1) throws.
            _downloadDstComboBox.Text = _downloadDstComboBox.Items(1).ToString
            _syncCheckBox.Enabled = False
            _downloadDstComboBox.Enabled = False


            'パスワード同期設定対応
            _downloadOverwriteCheckBox.Checked = True

        Else
            '通常モード
            _syncCheckBox.Enabled = True
            _downloadDstComboBox.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Validates six path boxes, copies eighteen database fields into Settings, checks the Access
    ''' extensions, and then saves.
    ''' </summary>
    Private Sub SaveAllSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _registerDbFileButton.Click

        Dim ret As Integer = 0

        'パス確認
        ret = _fileHelper.CheckPath(Me._accessMdbTextBox1.Text.Trim, 1, 240)
        ' Each box gets CheckPath with arguments 1 and 240. The first negative result ends the
        ' method, so later boxes are not checked and nothing is stored.
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me._accessMdbTextBox2.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me._accessMdbTextBox3.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If

        'SQL関連
        ret = _fileHelper.CheckPath(Me._sqlBackupFileTextBox1.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me._sqlBackupFileTextBox2.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If
        ret = _fileHelper.CheckPath(Me._sqlBackupFileTextBox3.Text.Trim, 1, 240)
        If ret < 0 Then
            Exit Sub
        End If

        ' Assignment comes before the Access extension check. If that check fails, the in-memory
        ' Settings already hold the new values although SaveSettings is never reached.
        StartupModule.Ini.Settings.AccessDb1 = Me._accessMdbTextBox1.Text.Trim
        StartupModule.Ini.Settings.AccessDb2 = Me._accessMdbTextBox2.Text.Trim
        StartupModule.Ini.Settings.AccessDb3 = Me._accessMdbTextBox3.Text.Trim
        StartupModule.Ini.Settings.AccessPassword1 = Me._accessPasswordTextBox1.Text.Trim
        StartupModule.Ini.Settings.AccessPassword2 = Me._accessPasswordTextBox2.Text.Trim
        StartupModule.Ini.Settings.AccessPassword3 = Me._accessPasswordTextBox3.Text.Trim
        StartupModule.Ini.Settings.SqlBatchFile1 = Me._sqlBatFileTextBox1.Text.Trim
        StartupModule.Ini.Settings.SqlBatchFile2 = Me._sqlBatFileTextBox2.Text.Trim
        StartupModule.Ini.Settings.SqlBatchFile3 = Me._sqlBatFileTextBox3.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile1 = Me._sqlBackupFileTextBox1.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile2 = Me._sqlBackupFileTextBox2.Text.Trim
        StartupModule.Ini.Settings.SqlBackupFile3 = Me._sqlBackupFileTextBox3.Text.Trim
        StartupModule.Ini.Settings.SqlId1 = Me._sqlIdTextBox1.Text.Trim
        StartupModule.Ini.Settings.SqlId2 = Me._sqlIdTextBox2.Text.Trim
        StartupModule.Ini.Settings.SqlId3 = Me._sqlIdTextBox3.Text.Trim
        StartupModule.Ini.Settings.SqlPassword1 = Me._sqlPasswordTextBox1.Text.Trim
        StartupModule.Ini.Settings.SqlPassword2 = Me._sqlPasswordTextBox2.Text.Trim
        StartupModule.Ini.Settings.SqlPassword3 = Me._sqlPasswordTextBox3.Text.Trim

        'AccessDB確認
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessDb1) < 1 Then Exit Sub
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessDb2) < 1 Then Exit Sub
        If ValidateAccessFile(StartupModule.Ini.Settings.AccessDb3) < 1 Then Exit Sub

        'データ保存
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)

        ' The message tells the user the new database settings take effect only after the
        ' application is restarted.
        MessageBox.Show("登録完了" & vbCrLf & vbCrLf & "注意）設定を有効にする為、" & vbCrLf & _
                       "         一旦、終了して下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' The folder path is wrapped in double quotes so a path with spaces reaches Explorer as one
    ''' argument. The UI thread then sleeps for two seconds, during which the form does not respond.
    ''' </summary>
    Private Sub OpenDataFolder(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _openTemplateBatchFolderButton.Click
        'エクスプローラ起動
        System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & AppGlobals.PluginFolder & Chr(34))

        Thread.Sleep(2000)

    End Sub

    ''' <summary>
    ''' A blank value returns 1, so an empty slot is accepted. The extension is compared
    ''' upper-cased: "data.Accdb" passes, while "data.mdb.bak" yields ".BAK", shows an error and
    ''' returns -1. Callers treat anything below 1 as failure.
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

    ''' <summary>
    ''' The sender's Name must be the prefix length followed by a numeric suffix, for example
    ''' "TxtAccessMdb_2" gives 2. A shorter name makes Substring throw, and a non-numeric suffix
    ''' makes CInt throw, before the dropped path is written.
    ''' </summary>
    Private Sub DropAccessMdbPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _accessMdbTextBox3.DragDrop, _accessMdbTextBox2.DragDrop, _accessMdbTextBox1.DragDrop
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

    ''' <summary>
    ''' Accepts only file drops, as in AllowFileDragEnter.
    ''' </summary>
    Private Sub AllowAccessMdbDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _accessMdbTextBox3.DragEnter, _accessMdbTextBox2.DragEnter, _accessMdbTextBox1.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    ''' <summary>
    ''' Same pattern as DropAccessMdbPath, with the name prefix TxtSQLBatFile_. The first dropped
    ''' file's path replaces the box text.
    ''' </summary>
    Private Sub DropSqlBatPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _sqlBatFileTextBox1.DragDrop, _sqlBatFileTextBox3.DragDrop, _sqlBatFileTextBox2.DragDrop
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


    ''' <summary>
    ''' Accepts only file drops for the batch-file boxes.
    ''' </summary>
    Private Sub AllowSqlBatDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _sqlBatFileTextBox1.DragEnter, _sqlBatFileTextBox3.DragEnter, _sqlBatFileTextBox2.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    ''' <summary>
    ''' Same pattern as DropAccessMdbPath, with the name prefix TxtSQLbackupFile_.
    ''' </summary>
    Private Sub DropSqlBackupPath(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _sqlBackupFileTextBox1.DragDrop, _sqlBackupFileTextBox3.DragDrop, _sqlBackupFileTextBox2.DragDrop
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

    ''' <summary>
    ''' Accepts only file drops for the backup-file boxes.
    ''' </summary>
    Private Sub AllowSqlBackupDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _sqlBackupFileTextBox1.DragEnter, _sqlBackupFileTextBox3.DragEnter, _sqlBackupFileTextBox2.DragEnter
        'ドラッグされてきたものがファイルの時だけ受け付ける
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' The button name carries the slot number: "BtnSetDBPW_3" gives 3, which selects the box
    ''' "TxtSQLPW_3". The new password is only put in that box and is stored later by
    ''' SaveAllSettings.
    ''' </summary>
    Private Sub SetDbPassword(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _setDbPasswordButton3.Click, _setDbPasswordButton2.Click, _setDbPasswordButton1.Click
        'データベース pass 設定ボタン 
        Dim Lp As Integer
        Dim tmp2 As String = DirectCast(sender, Button).Name

        Lp = CInt(tmp2.Substring("BtnSetDBPW_".Length, tmp2.Length - "BtnSetDBPW_".Length))
        ' The keyed lookup searches only the direct children of the third tab page. If no control
        ' has that name it yields Nothing, and the Text assignment below fails once the dialog is
        ' accepted.
        Dim textbox1 As TextBox = CType(_mainTabControl.TabPages(2).Controls("TxtSQLPW_" + Lp.ToString()), TextBox)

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

        If ret > 0 Then
            ' The dialog's new password is used untrimmed here. SaveAllSettings trims it when
            ' storing.
            textbox1.Text = NewPass
        End If

    End Sub


    '------------------------------------------------------------------------------------------
    Private Sub SetControlsVisible(ByVal Visible As Boolean)
        '------------------------------------------------------------------------------------------
        '設定項目の表示・非表示設定
        '------------------------------------------------------------------------------------------

        _dbDescriptionLabel.Visible = Visible
        ' Every label, box and button of the database section is switched together. A control
        ' added to that section must also be listed here, or it stays visible when the section is
        ' hidden.
        _accessTitleLabel.Visible = Visible
        _dbTitleLabel.Visible = Visible
        _registerDbFileButton.Visible = Visible
        _openTemplateBatchFolderButton.Visible = Visible
        _accessFileLabel1.Visible = Visible
        _accessFileLabel2.Visible = Visible
        _accessFileLabel3.Visible = Visible
        _accessPasswordLabel1.Visible = Visible
        _accessPasswordLabel2.Visible = Visible
        _accessPasswordLabel3.Visible = Visible
        _dbBatLabel1.Visible = Visible
        _dbBatLabel2.Visible = Visible
        _dbBatLabel3.Visible = Visible
        _dbFileLabel1.Visible = Visible
        _dbFileLabel2.Visible = Visible
        _dbFileLabel3.Visible = Visible
        _dbIdLabel1.Visible = Visible
        _dbIdLabel2.Visible = Visible
        _dbIdLabel3.Visible = Visible
        _dbPasswordLabel1.Visible = Visible
        _dbPasswordLabel2.Visible = Visible
        _dbPasswordLabel3.Visible = Visible
        _accessMdbTextBox1.Visible = Visible
        _accessMdbTextBox2.Visible = Visible
        _accessMdbTextBox3.Visible = Visible
        _accessPasswordTextBox1.Visible = Visible
        _accessPasswordTextBox2.Visible = Visible
        _accessPasswordTextBox3.Visible = Visible
        _sqlBatFileTextBox1.Visible = Visible
        _sqlBatFileTextBox2.Visible = Visible
        _sqlBatFileTextBox3.Visible = Visible
        _sqlBackupFileTextBox1.Visible = Visible
        _sqlBackupFileTextBox2.Visible = Visible
        _sqlBackupFileTextBox3.Visible = Visible
        _sqlIdTextBox1.Visible = Visible
        _sqlIdTextBox2.Visible = Visible
        _sqlIdTextBox3.Visible = Visible
        _sqlPasswordTextBox1.Visible = Visible
        _sqlPasswordTextBox2.Visible = Visible
        _sqlPasswordTextBox3.Visible = Visible
        _setDbPasswordButton1.Visible = Visible
        _setDbPasswordButton2.Visible = Visible
        _setDbPasswordButton3.Visible = Visible
        _patternBatFileTextBox00.Visible = Visible
        _patternBatFileTextBox01.Visible = Visible
        _patternBatFileTextBox02.Visible = Visible
        _patternBatFileLabel00.Visible = Visible
        _patternBatFileLabel01.Visible = Visible
        _patternBatFileLabel02.Visible = Visible

    End Sub

    ''' <summary>
    ''' _errorCount holds the index whose server settings are currently shown.
    ''' </summary>
    Private Sub SwitchTab(ByVal sender As Object, ByVal e As System.EventArgs) Handles _settingNumberComboBox.SelectedIndexChanged
        Dim AWork As String
        '表示中か？
        If _settingNumberComboBox.SelectedIndex = _errorCount Then Exit Sub

        '選択された
        AWork = "表示を切り替えても、いいですか？" & vbCrLf & vbCrLf & "注）変更して ＆ 保存していない場合は、失われます。"
        Dim ret As DialogResult = MessageBox.Show(AWork, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If ret <> DialogResult.Yes Then
            ' Resetting the index raises SelectedIndexChanged again. That second call matches
            ' _errorCount and returns at the first check without asking again.
            Me._settingNumberComboBox.SelectedIndex = _errorCount
            Exit Sub
        End If
        ' The new server is loaded before _errorCount is updated. Unsaved edits for the previous
        ' server are discarded, as the prompt warns.
        LoadItemDetails(StartupModule.Ini, _settingNumberComboBox.SelectedIndex)
        _errorCount = _settingNumberComboBox.SelectedIndex

    End Sub

    ''' <summary>
    ''' Writes the web-connection controls into Servers(Num), where Num is the zero-based combo
    ''' index. Numeric boxes go through Val, so blank or non-numeric text stores 0.
    ''' </summary>
    Private Sub StoreSiteSettings(ByRef clsWork As AppConfig, ByVal Num As Integer)
        'オプションシート(データ記録)
        clsWork.Settings.Servers(Num).DisplayName = _sourceNameTextBox.Text.ToLower.Trim
        ' BasePath and RootFolder are both normalized with "/" through the _backupSettings
        ' helpers. RootFolder additionally goes through RemovePrefix, so the two fields end up in
        ' different forms.
        clsWork.Settings.Servers(Num).BasePath = _backupSettings.EnsureEnding(_urlTextBox.Text.Trim, "/")
        clsWork.Settings.Servers(Num).RootFolder = _backupSettings.EnsureEnding(_baseFolderTextBox.Text.Trim, "/")
        clsWork.Settings.Servers(Num).RootFolder = _backupSettings.RemovePrefix(clsWork.Settings.Servers(Num).RootFolder, "/")
        clsWork.Settings.Servers(Num).UserName = _basicIdTextBox.Text.Trim
        clsWork.Settings.Servers(Num).Password = _basicPasswordTextBox.Text.Trim
        clsWork.Settings.Servers(Num).MaxUploadMb = CInt(Val(_uploadMaxSizeTextBox.Text))
        clsWork.Settings.Servers(Num).PauseSeconds = CInt(Val(_errorTryMaxTextBox.Text))
        clsWork.Settings.Servers(Num).RetryWaitMs = CInt(Val(_errorSleepTextBox.Text))
        clsWork.Settings.Servers(Num).TimeoutMs = CInt(Val(_timeoutTextBox.Text))
        clsWork.Settings.Servers(Num).SlowDelayMs = CInt(Val(_responseSleepTimeTextBox.Text))
        clsWork.Settings.Servers(Num).RenamePrefix = _rnHeaderTextBox.Text.Trim
        clsWork.Settings.Servers(Num).RetryLimit = CInt(Val(_upScCheckComboBox.Text))

        'バックアップ設定
        clsWork.Settings.Servers(Num).RetryCount = CInt(Val(_urlBkUpNumberComboBox.Text))
        clsWork.Settings.Servers(Num).SplitSizeMb = CInt(Val(_urlFileCutSizeTextBox.Text))    'ファイル分割サイズ
        clsWork.Settings.Servers(Num).PathCodecEnabled = _fileBarcodeCheckBox.Checked
        clsWork.Settings.Servers(Num).CodecKey = _filePassWordTextBox.Text.Trim
        clsWork.Settings.Servers(Num).BackupSuffix = _davBaseFolderTextBox.Text.ToLower.Trim

        ' Without a license, values are clamped whatever the form holds: a retry count of 3
        ' becomes 1 while 0 stays 0, the split size becomes 100000, and path encoding is turned
        ' off with its key emptied.
        If Not StartupModule.IsLicensed Then
            If clsWork.Settings.Servers(Num).RetryCount > 1 Then
                clsWork.Settings.Servers(Num).RetryCount = 1
            End If
            clsWork.Settings.Servers(Num).SplitSizeMb = 100000
            clsWork.Settings.Servers(Num).PathCodecEnabled = False
            clsWork.Settings.Servers(Num).CodecKey = ""
        End If

    End Sub

    ''' <summary>
    ''' The two password fields come from the form fields _backupFolderPath and _backupPath, not
    ''' from controls. ProcessDisplay and FtpSysLogFlag are stored through FormatBool, while
    ''' NoCompression is stored as a raw Boolean.
    ''' </summary>
    Private Sub StoreGeneralSettings(ByRef clsWork As AppConfig)
        clsWork.Settings.SystemTitle = _systemTitleTextBox.Text.Trim
        clsWork.Settings.UserPassword = _backupFolderPath
        clsWork.Settings.CopPassword = _backupPath
        clsWork.Settings.WeightTime = CInt(Val(_weightTimeTextBox.Text))
        clsWork.Settings.ProcessDisplay = StartupModule.Ini.FormatBool(_processDisplayCheckBox.Checked)
        clsWork.Settings.ArchiveMode = _compressBarcodeComboBox.SelectedIndex
        clsWork.Settings.FtpSysLogFlag = StartupModule.Ini.FormatBool(_ftpSysLogCheckBox.Checked)
        clsWork.Settings.NoCompression = _noCompressionCheckBox.Checked
        clsWork.Settings.NoCompressExtensions = _noCompressExtensionTextBox.Text
        ' Spaces, ideographic spaces (U+3000) and tabs are removed and the list is upper-cased
        ' before a trailing comma is ensured, so case and spacing in the box do not matter.
        clsWork.Settings.NoCompressExtensions = _backupSettings.ReplaceText(clsWork.Settings.NoCompressExtensions, " ", "")
        clsWork.Settings.NoCompressExtensions = _backupSettings.ReplaceText(clsWork.Settings.NoCompressExtensions, ChrW(&H3000), "")
        clsWork.Settings.NoCompressExtensions = _backupSettings.ReplaceText(clsWork.Settings.NoCompressExtensions, vbTab, "")
        clsWork.Settings.NoCompressExtensions = clsWork.Settings.NoCompressExtensions.ToUpper
        clsWork.Settings.NoCompressExtensions = _backupSettings.EnsureEnding(clsWork.Settings.NoCompressExtensions, ",")

        'プロキシ設定
        clsWork.Settings.ProxyFlag = _proxyComboBox.SelectedIndex
        clsWork.Settings.ProxyUrl = _proxyUrlTextBox.Text.Trim
        clsWork.Settings.ProxyId = _proxyIdTextBox.Text.Trim
        clsWork.Settings.ProxyPassword = _proxyPasswordTextBox.Text.Trim
        clsWork.Settings.ProxyBypass = _proxyBypassTextBox.Text.Trim
    End Sub

    '---------------------------------------------------------------------------
    Private Sub ClearWebSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _clearWebSettingsButton.Click
        'Web接続設定クリア
        '---------------------------------------------------------------------------
        Dim ret As DialogResult
        ' The user is shown a one-based server number, while StoreSiteSettings below writes the
        ' zero-based index.
        Dim SvrNo As Integer = _settingNumberComboBox.SelectedIndex + 1
        Dim SvrName As String = _sourceNameTextBox.Text
        ret = MessageBox.Show("Web接続設定をクリアしますか" & vbCrLf & vbCrLf & vbCrLf & "サーバ= " & SvrNo.ToString() & ":" & SvrName, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If ret <> DialogResult.Yes Then Exit Sub

        _sourceNameTextBox.Text = ""
        _makeFolderTextBox.Text = ""
        _urlTextBox.Text = ""
        _baseFolderTextBox.Text = ""
        _basicIdTextBox.Text = ""
        _basicPasswordTextBox.Text = ""
        _fileBarcodeCheckBox.Checked = False
        _filePassWordTextBox.Text = ""

        ' Defaults restored into the boxes: upload size 500, try count 7, wait 5000, timeout
        ' 300000, response sleep 0 and 5 in the upload combo.
        _uploadMaxSizeTextBox.Text = "500"
        _errorTryMaxTextBox.Text = "7"
        _errorSleepTextBox.Text = "5000"
        _timeoutTextBox.Text = 300000.ToString
        _responseSleepTimeTextBox.Text = "0"
        _rnHeaderTextBox.Text = ""
        _upScCheckComboBox.Text = CStr(5)

        ' These split-size and generation defaults depend on LicenseState. StoreSiteSettings still
        ' clamps them by IsLicensed when they are stored.
        If StartupModule.LicenseState >= LicenseInfo.PaidLevel Then
            _urlFileCutSizeTextBox.Text = "12"
            _urlBkUpNumberComboBox.Text = "3"
        Else
            _urlFileCutSizeTextBox.Text = "100000"
            _urlBkUpNumberComboBox.Text = "1"
        End If

        ' Clearing is saved immediately for the selected server only. It needs no separate
        ' Register click.
        StoreSiteSettings(StartupModule.Ini, _settingNumberComboBox.SelectedIndex)
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)

    End Sub

    '-------------------------------------------------------------------------
    Private Sub SaveWebSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _registerWebSettingsButton.Click
        '-------------------------------------------------------------------------
        If _urlTextBox.Text.Trim = "" Then
            ' A blank URL is allowed after confirmation, with No as the default button.
            Dim ret As DialogResult = MessageBox.Show("接続先サーバのＵＲＬが、未設定です。" & vbCrLf & vbCrLf & "このまま、保存しますか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If ret <> DialogResult.Yes Then Exit Sub
        End If

        If StartupModule.IsLicensed Then
            ' Licensed use allows up to 99 generations, so "100" is rejected and focus moves to
            ' the combo.
            If Val(_urlBkUpNumberComboBox.Text) > 99 Then
                MessageBox.Show("残せるバックアップは、" & 99.ToString() & "  世代までです。", "エラーメッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _urlBkUpNumberComboBox.Focus()
                Exit Sub
            End If
            ' A blank box gives Val 0, so an empty split size is rejected as well.
            If Val(_urlFileCutSizeTextBox.Text) <= 0 Then
                MessageBox.Show("ファイル 分割サイズは、ゼロの設定出来ません。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim ret2 As DialogResult
            ' The warning appears only when the encryption setting differs from the stored one for
            ' this server. Declining aborts the save.
            If StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).PathCodecEnabled <> _fileBarcodeCheckBox.Checked Then
                ret2 = MessageBox.Show("＜＜  注意 ＞＞" & vbCrLf & vbCrLf & "ファイル名の暗号化を  する、しない  を変更すると、" & vbCrLf & "今までストレージに保存したものが読めなくなってしまいます。" & vbCrLf & vbCrLf & "よろしいですか？" & vbCrLf & "試用期間中の注意）ファイル名を暗号化していると、継続してFree版として使用する場合に読み出せなくなります。" & vbCrLf & vbCrLf & _currentSettingsPath, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                If ret2 <> DialogResult.Yes Then Exit Sub
            End If

            ' With encryption on and no file password, the detail group is opened, focus moves to
            ' the set-password button, and the save stops. The answer to the message box is not
            ' used.
            If _fileBarcodeCheckBox.Checked And _filePassWordTextBox.Text.Trim = "" Then
                MessageBox.Show("ファイルパスワードが、未設定です。" & vbCrLf & vbCrLf & "File PassWord を設定して下さい。" & vbCrLf, "", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                _webDetailCheckBox.Checked = True
                _webDetailGroupBox.Visible = True
                _setFilePassWordButton.Focus()
                Exit Sub
            End If

            Dim ret3 As DialogResult
            ' Warns only when a key was already stored and the new one differs. Setting a key for
            ' the first time passes without a prompt.
            If _fileBarcodeCheckBox.Checked And Not (StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).CodecKey = "") And Not (_filePassWordTextBox.Text.Trim = StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).CodecKey) Then
                ret3 = MessageBox.Show("＜＜  注意 ＞＞" & vbCrLf & vbCrLf & "ファイル名を暗号化するパスワードを変更すると、" & vbCrLf & "今までストレージに保存したものが読めなくなってしまいます。" & vbCrLf & vbCrLf & "よろしいですか？" & vbCrLf & vbCrLf & _currentSettingsPath, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                If ret3 <> DialogResult.Yes Then Exit Sub
            End If

            If Not _fileBarcodeCheckBox.Checked Then
                ' With encryption off the key box is emptied, so an empty CodecKey is stored.
                _filePassWordTextBox.Text = ""
            End If
        ElseIf Val(_urlBkUpNumberComboBox.Text) > 1 Then
            MessageBox.Show("無償版の場合、残せるバックアップは、" & CStr(1) & "世代までです。", "エラーメッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _urlBkUpNumberComboBox.Focus()
            Exit Sub
        End If

        ' Validation has passed. Only the selected server's entry is written, then the whole
        ' configuration is saved.
        StoreSiteSettings(StartupModule.Ini, _settingNumberComboBox.SelectedIndex)
        'データ保存
        Dim SysError As String = Nothing
        StartupModule.Ini.SaveSettings(SysError)
        MessageBox.Show("登録完了" & vbCrLf & vbCrLf & "注意）設定を有効にする為、" & vbCrLf & _
                       "         一旦、終了して下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    '-------------------------------------------------------------------------
    Private Sub ApplyServerSelection(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _proxyTestButton.Click
        '-------------------------------------------------------------------------
        Dim ProxyNo As Integer = _proxyComboBox.SelectedIndex
        Dim ProxyAddress As String
        Dim ProxyPort As String
        Dim ProxyUser As String
        Dim ProxyName As String = _proxyComboBox.Text.Trim
        ProxyAddress = _proxyUrlTextBox.Text.Trim
        ProxyPort = _proxyIdTextBox.Text.Trim
        ProxyUser = _proxyPasswordTextBox.Text.Trim
        ' The URL, ID and password box values are passed as RunProxyTest's address, port and user
        ' arguments, in that order, along with the selected proxy index and its text.
        Dim ret As Integer = RunProxyTest(ProxyNo, ProxyName, ProxyAddress, ProxyPort, ProxyUser)
    End Sub
End Class
