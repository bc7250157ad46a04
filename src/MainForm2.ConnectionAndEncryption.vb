' Handles the connection, proxy, password and folder-maintenance actions of the settings form.
' Button and checkbox handlers read form controls and the shared StartupModule.Ini settings, call
' helpers such as WebDavClient, FolderSettings and the ODBC table classes, and report each outcome
' in a message box. The connection-related handlers all go through FillConnectionSettings, which
' starts from the saved server entry picked in _settingNumberComboBox and then overrides it with
' the form's current text. The WebDAV actions put a fresh client into the shared
' AppGlobals.WebClient and set it back to Nothing when a run reaches its last line. The file-name,
' data and archive password dialogs save to the ini at once, while the web password dialog only
' fills its text box and the Register buttons copy the rest of the form into settings.
Imports System.IO
Imports System.Threading

Partial Public Class MainForm2
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fetches a fixed public home page through the chosen proxy mode, saves the body to
    ''' ProxyTest.htm in the work folder, and opens it in Explorer and Notepad so the user can judge
    ''' the result. It returns 1 when every step finishes and -1 when any step throws. The password
    ''' is shown in plain text in both the start and error dialogs.
    ''' </summary>
    Private Function RunProxyTest(ByVal mode As Integer, ByVal modeName As String, ByVal proxyUrl As String, ByVal proxyId As String, ByVal proxyPassword As String) As Integer

        MessageBox.Show("プロキシテスト 開始" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                        "アメリカの Yahoo のホームページを表示します。" + ChrW(13) + ChrW(10) +
                        "受信結果は、メモ帳でも表示します。" + ChrW(13) + ChrW(10) +
                        "テストの為、写真等は、うまく表示できないかもしれません。" + ChrW(13) + ChrW(10) +
                        "うまく表示出来たら、プロキシ設定成功です" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                        "Proxy設定= " + mode.ToString() + " : " + modeName + ChrW(13) + ChrW(10) +
                        "Proxy_URL= " + proxyUrl + ChrW(13) + ChrW(10) +
                        "Proxy_ID= " + proxyId + ChrW(13) + ChrW(10) +
                        "Proxy_PW= " + proxyPassword + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10), "",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Modes 0 and 1, and any negative value, do not use the entered proxy host, so the user is
        ' told that a good result here means no proxy setting is needed.
        If mode < 2 Then
            MessageBox.Show("注意）今回のテストは、" + ChrW(13) + ChrW(10) +
                            "      プロキシを使わない場合のテストです。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                            "      このテストでも、正常に表示出来るなら、" + ChrW(13) + ChrW(10) +
                            "      プロキシの設定は不要です。", "",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Dim testUrl As String
        testUrl = "http://www.yahoo.com"

        Dim testFile As String

        testFile = AppGlobals.WorkFolder + "ProxyTest.htm"


        ' A leftover result from an earlier run is removed first. Any error from the delete is
        ' ignored so the test still runs.
        Try
            File.Delete(testFile)
        Catch ex As Exception

        End Try

        Try
            _statusBarLabel.Text = "表示開始"

            ' Only modes 0, 1 and 2 touch request.Proxy. Any other value leaves the framework's
            ' default proxy on the request.
            Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(testUrl)
            Select Case mode
                Case 0
                    'プロキシ機能を無効にする
                    request.Proxy = Nothing
                Case 1
                    'IEに設定されたプロキシを使用する
                    request.Proxy = System.Net.WebRequest.GetSystemWebProxy()
                ' Mode 2 is the only branch that uses proxyUrl, proxyId and proxyPassword. This
                ' matches OnEncryptionModeChanged, which enables those text boxes only from index
                ' 2 up.
                Case 2
                    'プロキシサーバーにユーザー名とパスワードが必要な場合、
                    'NetworkCredentialのオブジェクトを作成する

                    Dim webProxy As System.Net.WebProxy = _
                        New System.Net.WebProxy(proxyUrl)


                    webProxy.Credentials = _
                        New System.Net.NetworkCredential(proxyId, proxyPassword)

                    request.Proxy = webProxy
            End Select

            ' The nested Using blocks close the response, stream and reader even if SaveText
            ' throws. The file is therefore written before the viewers below are started.
            Using response As System.Net.HttpWebResponse = request.GetResponse()
            Using responseStream As System.IO.Stream = response.GetResponseStream()
            Using reader As System.IO.StreamReader = _
                New System.IO.StreamReader(responseStream)
            Dim body As String = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()

            _fileCollector.SaveText(testFile, body, False)
            End Using
            End Using
            End Using

            _backupSettings.Sleep(3000)

            ' The path is wrapped in quotes so a work folder containing spaces reaches Explorer as
            ' one argument.
            System.Diagnostics.Process.Start("EXPLORER.EXE", """" + testFile + """")

            System.Diagnostics.Process.Start("notepad.exe", testFile)

            _statusBarLabel.Text = ""

        Catch ex As Exception
            ' This catch covers the launch of Explorer and Notepad as well as the download. A page
            ' that downloaded but could not be opened is still reported as an error and returns
            ' -1.
            MessageBox.Show("プロキシテスト エラー" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                            "Proxy設定= " + mode.ToString() + " : " + modeName + ChrW(13) + ChrW(10) +
                            "Proxy_URL= " + proxyUrl + ChrW(13) + ChrW(10) +
                            "Proxy_ID= " + proxyId + ChrW(13) + ChrW(10) +
                            "Proxy_PW= " + proxyPassword + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                            ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _statusBarLabel.Text = ""
            Return (-1)
        End Try

        Return (1)
    End Function

    ''' <summary>
    ''' Shows the settings report only after the advanced-settings password is confirmed. When no
    ''' SysPassword is stored (blank after trimming), the click does nothing at all.
    ''' </summary>
    Private Sub OnAdvancedSettingsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _printSettingsSheetButton.Click

        Dim entered As String = ""

        If StartupModule.Ini.Settings.SysPassword.Trim = "" Then Exit Sub

        Dim inputForm As New PasswordForm

        inputForm.FirstDescription = "基本設定タブの "
        inputForm.SecondDescription = "詳細設定 PW を入力して下さい。"

        inputForm.ShowDialog()

        ' A cancelled or closed dialog (IsConfirmed not above zero) ends the handler with no
        ' message.
        If inputForm.IsConfirmed > 0 Then
            entered = inputForm.EnteredPassword.Trim()

            ' Only the stored side is upper-cased. The trimmed entry must therefore already match
            ' the upper-case form of SysPassword; for example, a stored "abc" accepts "ABC" but
            ' not "abc".
            If entered <> StartupModule.Ini.Settings.SysPassword.Trim.ToUpper() Then
                MessageBox.Show("パスワードが違います。", "",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            SettingsReport.ShowReport()
        End If

    End Sub

    ''' <summary>
    ''' Validates the data-password and compression settings, stores the general settings, copies
    ''' the global proxy values into each server entry, and saves the ini. Each check that fails
    ''' ends the handler before anything is written.
    ''' </summary>
    Private Sub OnSaveSettingsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _registerLocalSettingsButton.Click


        Dim index As Integer = 0
        Dim answer As Integer

        ' The text box only ever holds fixed filler text set by ShowDataPasswordDialog. This check
        ' therefore only tests whether a data password has been entered at some point.
        If _userPassWdTextBox.Text.Trim = "" Then
            MessageBox.Show("データパスワードが、未設定です。", "エラーメッセージ",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Index 0 of the compression combo is rejected here. An index of -1 (no selection) passes
        ' this check.
        If _compressBarcodeComboBox.SelectedIndex = 0 Then
            MessageBox.Show("圧縮暗号化で、この設定は選択できません。", "",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If


        ' The warning appears only when a UserPassword is already stored and _backupFolderPath
        ' differs from it. Choosing anything but Yes stops the save before StoreGeneralSettings
        ' runs.
        If StartupModule.Ini.Settings.UserPassword <> "" And _backupFolderPath <> StartupModule.Ini.Settings.UserPassword Then
            answer = MessageBox.Show("＜＜  注意 ＞＞" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                  "ファイルを暗号化する Zip パスワードを変更すると、" + ChrW(13) + ChrW(10) +
                                  "今までストレージに保存したものが読めなくなってしまいます。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                  "よろしいですか？" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + _currentSettingsPath, "",
                                  MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            If answer <> DialogResult.Yes Then Exit Sub
        End If


        StoreGeneralSettings(StartupModule.Ini)

        ' Every server entry from 0 to ServerCount - 1 receives the same proxy mode, host, user,
        ' password and bypass list, so proxy settings end up global rather than per server. With a
        ' ServerCount of 0 the loop body never runs.
        For index = 0 To AppGlobals.ServerCount - 1

            StartupModule.Ini.Settings.Servers(index).ProxyMode = StartupModule.Ini.Settings.ProxyFlag
            StartupModule.Ini.Settings.Servers(index).ProxyHost = StartupModule.Ini.Settings.ProxyUrl
            StartupModule.Ini.Settings.Servers(index).ProxyUser = StartupModule.Ini.Settings.ProxyId
            StartupModule.Ini.Settings.Servers(index).ProxyPassword = StartupModule.Ini.Settings.ProxyPassword
            StartupModule.Ini.Settings.Servers(index).ProxyBypassList = _backupSettings.文字列分離取得(StartupModule.Ini.Settings.ProxyBypass)
        Next

        StartupModule.Ini.SaveSettings()

        MessageBox.Show("登録完了" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                        "注意）設定を有効にする為、" + ChrW(13) + ChrW(10) +
                        "         一旦、終了して下さい。", "",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Builds a settings migration file in the download folder and then rewrites the live ini and
    ''' folder settings. Finally it shows the import password that the user must enter when taking
    ''' the settings in.
    ''' </summary>
    Private Sub OnExportMigrationClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _createSettingsMigrationFileButton.Click

        Dim settingsText As String = ""
        Dim result As Integer = 0
        Dim savedKey() As Byte

        Dim exportFile As String
        Dim settingsFile As String
        exportFile = AppGlobals.DownloadFolder + "\Fonline_SetFile.txt"
        settingsText = ""
        result = 0

        ' The ini is copied to the same path plus "_bkup", overwriting any earlier copy. For
        ' example, C:\app\x.ini is copied to C:\app\x.ini_bkup.
        File.Copy(AppGlobals.IniFilePath, AppGlobals.IniFilePath + "_bkup", True)

        ' The key bytes are captured before SaveKey is called with KeySeed. They are put back
        ' after the export so the later saves run with the key as it was on entry.
        savedKey = StartupModule.CryptKey.KeyBytes

        ConfigSerializer.SaveKey(StartupModule.CryptKey, AppGlobals.KeySeed)

        _fileCollector.DeleteFile(exportFile, 0)

        ' SaveSettings is given settingsText here, while the later call takes no argument; the
        ' export file is filled from that text. The file is written once after this ini pass and
        ' again after the folder pass, both from settingsText.
        StartupModule.Ini.SaveSettings(settingsText)

        _fileCollector.WriteText(exportFile, settingsText, True, False, "shift_jis")

        result = FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, settingsText)

        _fileCollector.WriteText(exportFile, settingsText, True, False, "shift_jis")

        StartupModule.CryptKey.KeyBytes = savedKey

        ConfigSerializer.SaveKey(StartupModule.CryptKey)

        settingsFile = AppGlobals.IniFilePath
        result = FolderSettings.SaveAllFolders(settingsFile)
        StartupModule.Ini.SaveSettings()

        Dim importPassword As Integer
        ' The number shown to the user comes from HashToNumber over the trimmed UserPassword with
        ' 100000 as its second argument. It is recomputed on each export rather than stored.
        importPassword = _backupSettings.HashToNumber(StartupModule.Ini.Settings.UserPassword.Trim, 100000)
        MessageBox.Show("詳細設定移行ファイルの作成に成功しました。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                         "設定を取込時に、入力するパスワードは、下記の通りです。" + ChrW(13) + ChrW(10) +
                         "大切にメモして下さい。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                         "パスワード= " + importPassword.ToString() + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                         "ファイル= " + exportFile + ChrW(13) + ChrW(10), "",
                         MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

        System.Diagnostics.Process.Start("EXPLORER.EXE", """" + AppGlobals.DownloadFolder.TrimEnd("\"c) + """")

        ' This blocks the UI thread for two seconds after Explorer is launched.
        Thread.Sleep(2000)

    End Sub

    ''' <summary>
    ''' Runs a WebDAV connection test with the server settings built from the form and shows the
    ''' returned message. A status above zero counts as success; zero or below shows the same
    ''' message as an error.
    ''' </summary>
    Private Sub OnConnectionTestClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _loginTestButton.Click

        Dim connection As WebDavClient.ConnectionSettings
        Dim message As String = "", status As Integer = 0
        connection = Nothing

        Dim rootPath As String = ""


        _statusBarLabel.Text = "接続テスト開始。。"
        _statusBarLabel.Refresh()

        rootPath = "/"

        FillConnectionSettings(connection)

        status = WebSettingsHelper.TestConnection(connection, message, AppGlobals.WebLogFilePath, False)

        If status > 0 Then
            MessageBox.Show(message, "",
                           MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(message, "エラーメッセージ",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        _statusBarLabel.Text = ""

    End Sub

    ''' <summary>
    ''' Builds connection settings for the selected server slot. Saved values are loaded first, and
    ''' form values then replace most of them, so unsaved edits on the form are what gets tested or
    ''' used. The parameter is ByRef so the assignments reach the caller's variable. With no slot
    ''' selected, index -1 is passed straight into Servers.
    ''' </summary>
    Private Sub FillConnectionSettings(ByRef target As WebDavClient.ConnectionSettings)
        Dim index As Integer

        index = _settingNumberComboBox.SelectedIndex

        target.BasePath = StartupModule.Ini.Settings.Servers(index).BasePath
        target.RootFolder = StartupModule.Ini.Settings.Servers(index).RootFolder
        target.UserName = StartupModule.Ini.Settings.Servers(index).UserName
        target.Password = StartupModule.Ini.Settings.Servers(index).Password
        target.BackupSuffix = StartupModule.Ini.Settings.Servers(index).BackupSuffix
        target.ProxyMode = StartupModule.Ini.Settings.ProxyFlag
        target.ProxyHost = StartupModule.Ini.Settings.ProxyUrl
        target.ProxyUser = StartupModule.Ini.Settings.ProxyId
        target.ProxyPassword = StartupModule.Ini.Settings.ProxyPassword
        target.ProxyBypassList = _backupSettings.文字列分離取得(StartupModule.Ini.Settings.ProxyBypass)
        ' MaxUploadMb and ConnectionMode come only from the saved entry; no form control below
        ' overrides them.
        target.MaxUploadMb = StartupModule.Ini.Settings.Servers(index).MaxUploadMb
        target.ConnectionMode = StartupModule.Ini.Settings.Servers(index).ConnectionMode
        target.PauseSeconds = StartupModule.Ini.Settings.Servers(index).PauseSeconds
        target.RetryWaitMs = StartupModule.Ini.Settings.Servers(index).RetryWaitMs
        target.TimeoutMs = StartupModule.Ini.Settings.Servers(index).TimeoutMs
        target.ConnectionMode = StartupModule.Ini.Settings.Servers(index).ConnectionMode
        target.RetryCount = StartupModule.Ini.Settings.Servers(index).RetryCount
        target.SplitSizeMb = StartupModule.Ini.Settings.Servers(index).SplitSizeMb
        target.PathCodecEnabled = StartupModule.Ini.Settings.Servers(index).PathCodecEnabled
        target.CodecKey = StartupModule.Ini.Settings.Servers(index).CodecKey

        ' DisplayName and BackupSuffix are lower-cased; the other text fields keep their case and
        ' are only trimmed.
        target.DisplayName = _sourceNameTextBox.Text.ToLower.Trim

        ' BasePath and RootFolder pass through RemoveSuffix with "/", and RootFolder also through
        ' RemovePrefix. This lets the client join them with its own separators.
        target.BasePath = _backupSettings.RemoveSuffix(_urlTextBox.Text.Trim, "/")
        target.RootFolder = _backupSettings.RemoveSuffix(_baseFolderTextBox.Text.Trim, "/")
        target.RootFolder = _backupSettings.RemovePrefix(target.RootFolder, "/")
        target.BackupSuffix = _davBaseFolderTextBox.Text.ToLower.Trim

        target.UserName = _basicIdTextBox.Text.Trim
        target.Password = _basicPasswordTextBox.Text.Trim

        target.ProxyMode = _proxyComboBox.SelectedIndex
        target.ProxyHost = _proxyUrlTextBox.Text.Trim
        target.ProxyUser = _proxyIdTextBox.Text.Trim
        target.ProxyPassword = _proxyPasswordTextBox.Text.Trim
        target.ProxyBypassList = _backupSettings.文字列分離取得(_proxyBypassTextBox.Text.Trim)

        ' Val reads the leading number and stops at the first non-numeric character. For example,
        ' "30s" gives 30 and a blank or non-numeric box gives 0, which replaces the saved value
        ' loaded above.
        target.PauseSeconds = Val(_errorTryMaxTextBox.Text.Trim)
        target.RetryWaitMs = Val(_errorSleepTextBox.Text.Trim)
        target.TimeoutMs = Val(_timeoutTextBox.Text.Trim)

        ' SlowDelayMs, RenamePrefix and RetryLimit have no saved counterpart in this method and
        ' come only from the form.
        target.SlowDelayMs = Val(_responseSleepTimeTextBox.Text.Trim)
        target.RenamePrefix = _rnHeaderTextBox.Text.Trim
        target.RetryLimit = Val(_upScCheckComboBox.Text)

        target.RetryCount = Val(_urlBkUpNumberComboBox.Text.Trim)
        target.SplitSizeMb = Val(_urlFileCutSizeTextBox.Text.Trim)

        target.PathCodecEnabled = _fileBarcodeCheckBox.Checked
        target.CodecKey = _filePassWordTextBox.Text.Trim

    End Sub

    ''' <summary>
    ''' Lists the remote root through a WebDAV client built from the form. A picked entry is copied
    ''' into the folder-name box so the create and delete buttons can use it.
    ''' </summary>
    Private Sub OnListFilesClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ftpListButton.Click

        Dim connection As New WebDavClient.ConnectionSettings
        Dim selected As Integer = 0, rootPath As String = ""
        Dim items As Object() = New Object() {}

        Dim listing As String = ""

        _statusBarLabel.Text = "ファイルリスト 取得開始。。"
        _statusBarLabel.Refresh()

        rootPath = "/"

        FillConnectionSettings(connection)

        ' The client is kept in the shared AppGlobals.WebClient for the length of this handler and
        ' cleared at the end.
        AppGlobals.WebClient = New WebDavClient(connection, "", "", "", False)

        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

        AppGlobals.WebClient.VerboseLogging = True
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = True

        listing = AppGlobals.WebClient.ListFiles(rootPath, True, True)

        ' A blank listing is treated as failure, and the client's LastErrorMessage is shown.
        If listing.Trim <> "" Then
            Dim selector As New ListSelectionForm

            selected = selector.ShowSelection(listing, items, 0, "", 0, 0)

            ' After a positive return the code reads items(1), so it depends on ShowSelection
            ' having filled the items array.
            If selected > 0 Then
                _makeFolderTextBox.Text = items(1)
            End If

        Else

            MessageBox.Show("ファイルリスト取得 失敗" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                       "Err=" + AppGlobals.WebClient.LastErrorMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        _statusBarLabel.Text = ""

        AppGlobals.WebClient = Nothing


    End Sub

    ''' <summary>
    ''' Creates a remote folder named in the folder box or typed into a prompt. The name may contain
    ''' several levels, such as a/b/c/.
    ''' </summary>
    Private Sub OnCreateFolderClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _createFolderButton.Click

        Dim connection As WebDavClient.ConnectionSettings
        Dim message As String = "", selected As Integer = 0, status As Integer = 0
        connection = Nothing

        Dim basePath As String, folderName As String = ""

        _statusBarLabel.Text = "フォルダ 作成開始。。"
        _statusBarLabel.Refresh()

        ' basePath is used only in the prompt text. CollapseSeparators is given the joined URL and
        ' base folder with "/".
        basePath = _pathBuilder.CollapseSeparators(_urlTextBox.Text.Trim + "/" + _baseFolderTextBox.Text.Trim + "/", "/")

        If _makeFolderTextBox.Text.Trim <> "" Then
            folderName = _makeFolderTextBox.Text.Trim()
        Else
            folderName = InputBox(basePath + " 以下に作成するフォルダを指定して下さい。" + ChrW(13) + ChrW(10) + "複数階層指定可  例：  a/b/c/ ",
                                   "フォルダ作成", "")

            ' A blank prompt answer, including Cancel, leaves without contacting the server.
            If folderName.Trim = "" Then
                Exit Sub
            End If
        End If

        FillConnectionSettings(connection)

        AppGlobals.WebClient = New WebDavClient(connection, "", "", "", False)


        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

        AppGlobals.WebClient.VerboseLogging = True
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = True

        _statusBarLabel.Text = "フォルダ作成中。。。"
        _statusBarLabel.Refresh()

        ' CheckPathExists is called with its third argument True. Its result is read as three
        ' cases: above 1 means the folder already existed, exactly 1 means it was created, and
        ' anything else is a failure reported with DescribeStatus.
        status = AppGlobals.WebClient.CheckPathExists(folderName, Nothing, True, False)

        _statusBarLabel.Text = ""
        If status > 1 Then
            MessageBox.Show("既に、このフォルダは、存在しています。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                       "フォルダ= " + folderName + ChrW(13) + ChrW(10), "",
                                       MessageBoxButtons.OK, MessageBoxIcon.Information)

        ElseIf status = 1 Then
            MessageBox.Show("フォルダ作成 成功" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                       "フォルダ= " + folderName + ChrW(13) + ChrW(10), "",
                                       MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("フォルダ作成 失敗" + ChrW(13) + ChrW(10) + folderName + ChrW(13) + ChrW(10) +
                                       "Err=" + AppGlobals.WebClient.DescribeStatus(), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        _statusBarLabel.Text = ""

        AppGlobals.WebClient = Nothing


    End Sub

    ''' <summary>
    ''' Deletes a remote folder and everything beneath it, after first checking that the folder
    ''' exists.
    ''' </summary>
    Private Sub OnDeleteFolderClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _deleteFolderButton.Click

        Dim connection As WebDavClient.ConnectionSettings
        Dim message As String = "", selected As Integer = 0, status As Integer = 0
        connection = Nothing


        Dim basePath As String, folderName As String = ""

        _statusBarLabel.Text = "フォルダ 削除開始。。"
        _statusBarLabel.Refresh()

        basePath = _pathBuilder.CollapseSeparators(_urlTextBox.Text.Trim + "/" + _baseFolderTextBox.Text.Trim + "/", "/")

        If _makeFolderTextBox.Text.Trim <> "" Then
            folderName = _makeFolderTextBox.Text.Trim()
        Else
            folderName = InputBox(basePath + " 以下に削除するフォルダを指定して下さい。" + ChrW(13) + ChrW(10) + "指定されたフォルダ階層の下が全て削除されます。 ",
               "フォルダ削除", "")

            If folderName.Trim = "" Then
                Exit Sub
            End If
        End If

        FillConnectionSettings(connection)

        AppGlobals.WebClient = New WebDavClient(connection, "", "", "", False)

        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

        AppGlobals.WebClient.VerboseLogging = True
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = True

        _statusBarLabel.Text = "フォルダ存在確認中。。。"
        _statusBarLabel.Refresh()

        ' Status 0 means not found and a negative status means the check itself failed. Only a
        ' positive status goes on to the delete.
        status = AppGlobals.WebClient.CheckItemExists(folderName, Nothing, True, True)

        If status <= 0 Then
            If status = 0 Then
                MessageBox.Show("指定されたフォルダは、存在していません。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                           "フォルダ= " + folderName + ChrW(13) + ChrW(10), "",
                                           MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                MessageBox.Show("フォルダ存在確認 失敗" + ChrW(13) + ChrW(10) + folderName + ChrW(13) + ChrW(10) +
                                           "Err=" + AppGlobals.WebClient.DescribeStatus(), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        _statusBarLabel.Text = "フォルダ削除中。。。"
        _statusBarLabel.Refresh()

        ' A positive status from DeleteDirectory is reported as success; zero or below shows
        ' DescribeStatus as the error.
        status = AppGlobals.WebClient.DeleteDirectory(folderName, Nothing, True)

        _statusBarLabel.Text = ""

        If status > 0 Then
            MessageBox.Show("フォルダ削除 成功" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                       "フォルダ= " + folderName + ChrW(13) + ChrW(10), "",
                                       MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            MessageBox.Show("フォルダ削除 失敗" + ChrW(13) + ChrW(10) + folderName + ChrW(13) + ChrW(10) +
                                       "Err=" + AppGlobals.WebClient.DescribeStatus(), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        _statusBarLabel.Text = ""

        AppGlobals.WebClient = Nothing


    End Sub

    ''' <summary>
    ''' The result of ClearManagementTables is not used.
    ''' </summary>
    Private Sub OnClearTablesClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearManagementTableButton.Click

        Dim result As Integer = ClearManagementTables(_settingNumberComboBox.SelectedIndex)

    End Sub

    ''' <summary>
    ''' After a Yes confirmation, deletes this server's rows from dav010 and dav012 and every row
    ''' from dav011. It returns 1 on success, 0 when the user declines, and -1 at the first table
    ''' whose delete returns a negative result. Tables after a failing one are left untouched, and
    ''' no error message is shown.
    ''' </summary>
    Private Function ClearManagementTables(ByVal index As Integer) As Integer

        Dim recordStore As OdbcRecordStore, gateway As OdbcRecordGateway = Nothing,
                    tableAccess As OdbcTableAccess

        Dim answer As Integer, result As Integer, sql As String
        Dim serverName As String

        ' The server key is derived from the saved BasePath of the given slot, not from the form
        ' text.
        serverName = _pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(index).BasePath)

        result = 0

        answer = MessageBox.Show("管理テーブルを、クリアしますか？" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                "サーバ名= " + StartupModule.Ini.Settings.Servers(index).DisplayName, "",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Information)

        If answer <> DialogResult.Yes Then Return (0)

        recordStore = New OdbcRecordStore(AppGlobals.MainConnection)

        sql = ""
        sql = ""
        sql = sql + "delete from dav010 "
        ' Single quotes are doubled so the key fits inside the SQL string literal; for example,
        ' a'b becomes a''b.
        sql = sql + " where s_name ='" + Replace(serverName, "'", "''") + "' "

        result = recordStore.ExecuteSql(sql)

        If result < 0 Then
            recordStore.Dispose(False)
            Return (-1)
        End If

        recordStore.Dispose(False)

        ' dav011 and dav012 are cleared through AppGlobals.LogConnection, while dav010 uses
        ' MainConnection.
        gateway = New OdbcRecordGateway(AppGlobals.LogConnection)

        sql = ""
        ' This delete has no where clause, so dav011 is emptied for all servers, not just the
        ' selected one.
        sql = sql + "delete from dav011 "

        result = gateway.ExecuteSql(sql)

        If result < 0 Then
            gateway.Dispose(False)
            Return (-1)
        End If

        gateway.Dispose(False)

        tableAccess = New OdbcTableAccess(AppGlobals.LogConnection)

        sql = ""
        sql = sql + "delete from dav012 "
        sql = sql + " where s_name ='" + Replace(serverName, "'", "''") + "' "

        result = tableAccess.ExecuteSql(sql)

        If result < 0 Then
            tableAccess.DisposeResources(False)
            Return (-1)
        End If

        tableAccess.DisposeResources(False)

        MessageBox.Show("管理テーブル クリア 完了", "",
              MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return (1)
    End Function

    Private Sub OnProxyCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _webDetailCheckBox.CheckedChanged
        If _webDetailCheckBox.Checked = True Then
            _webDetailGroupBox.Visible = True
        Else
            _webDetailGroupBox.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Sets the file-name encryption password for the selected server slot and saves the ini at
    ''' once, separately from the Register buttons.
    ''' </summary>
    Private Sub OnFileNamePasswordClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _setFilePassWordButton.Click

        Dim dialog As ImportForm
        Dim result As Integer = 0, password As String
        password = ""

        dialog = New ImportForm
        dialog.Title = "ファイル名 暗号化 パスワード設定"
        dialog.Message = ""
        dialog.Mode = 4
        dialog.MinLength = 5
        dialog.RequireStrong = True
        dialog.Hint = _backupSettings.BuildHint(41, 131)

        dialog.ShowDialog()

        result = dialog.Result
        password = dialog.EnteredText

        dialog.Dispose()

        ' A dialog Result of zero or below means the entry was not accepted, and nothing changes.
        If result <= 0 Then Exit Sub

        Dim answer As Integer

        ' The warning appears only when file-name encryption is checked, a CodecKey is already
        ' stored, and the trimmed new entry differs from it. Only the comparison trims the entry;
        ' the text box and CodecKey receive the password exactly as the dialog returned it.
        If _fileBarcodeCheckBox.Checked = True And StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).CodecKey <> "" And
        password.Trim <> StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).CodecKey Then
            answer = MessageBox.Show("＜＜  注意 ＞＞" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                  "ファイル名を暗号化するパスワードを変更すると、" + ChrW(13) + ChrW(10) +
                                  "今までストレージに保存したものが読めなくなってしまいます。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                  "よろしいですか？" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + _currentSettingsPath, "",
                                  MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            If answer <> DialogResult.Yes Then Exit Sub
        End If


        _filePassWordTextBox.Text = password
        StartupModule.Ini.Settings.Servers(_settingNumberComboBox.SelectedIndex).CodecKey = password
        StartupModule.Ini.SaveSettings()

    End Sub

    Private Sub OnWebPasswordClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _loginPasswordButton.Click

        ShowWebPasswordDialog()

    End Sub

    Private Sub OnWebPasswordMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _basicPasswordTextBox.MouseDoubleClick

        ShowWebPasswordDialog()

    End Sub


    ''' <summary>
    ''' Fills the web login password box only. The value reaches the connection through
    ''' FillConnectionSettings and is not saved to the ini here.
    ''' </summary>
    Private Sub ShowWebPasswordDialog()

        Dim dialog As ImportForm, result As Integer = 0, password As String
        password = ""

        dialog = New ImportForm
        dialog.Title = "Web 接続 パスワード設定"
        dialog.Message = ""
        dialog.Mode = 0

        dialog.ShowDialog()

        result = dialog.Result
        password = dialog.EnteredText

        dialog.Dispose()

        If result > 0 Then

            _basicPasswordTextBox.Text = password
        End If


    End Sub

    Private Sub OnSecondaryPanelChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _localDetailCheckBox.CheckedChanged
        If _localDetailCheckBox.Checked = True Then
            _localDetailGroupBox.Visible = True
        Else
            _localDetailGroupBox.Visible = False
        End If
    End Sub

    Private Sub OnDataPasswordClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _userPassWdButton.Click

        ShowDataPasswordDialog()

    End Sub

    Private Sub OnDataPasswordMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _userPassWdTextBox.MouseDoubleClick

        ShowDataPasswordDialog()

    End Sub

    ''' <summary>
    ''' Asks for the data password and stores its trimmed value both in _backupFolderPath and in
    ''' UserPassword, then saves the ini. Because both are set to the same value,
    ''' OnSaveSettingsClick raises no change warning after this dialog.
    ''' </summary>
    Private Sub ShowDataPasswordDialog()

        Dim dialog As New ImportForm, result As Integer = 0, password As String
        password = ""

        dialog.Title = "Data パスワード設定"
        dialog.Message = ""
        dialog.Mode = 13
        dialog.MinLength = 10
        dialog.RequireStrong = True
        ' Compression index 2 or above uses mode 13. Indexes 0, 1 and -1 switch to mode 14 with a
        ' different hint.
        If _compressBarcodeComboBox.SelectedIndex >= 2 Then
            dialog.Mode = 13
            dialog.Hint = _backupSettings.BuildHint(43, 23)
        Else
            dialog.Mode = 14
            dialog.Hint = _backupSettings.BuildHint(43, 79)
        End If

        dialog.ShowDialog()

        result = dialog.Result
        password = dialog.EnteredText

        dialog.Dispose()

        If result > 0 Then

            ' The text box receives fixed filler text rather than the password, so the real value
            ' lives only in _backupFolderPath and the settings.
            _userPassWdTextBox.Text = "12345678901234"
            _backupFolderPath = password.Trim
            StartupModule.Ini.Settings.UserPassword = _backupFolderPath
            StartupModule.Ini.SaveSettings()

        End If

    End Sub

    Private Sub OnArchivePasswordClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _setCopyPassWdButton.Click

        ShowArchivePasswordDialog()

    End Sub

    Private Sub OnArchivePasswordMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _copyPassWdTextBox.MouseDoubleClick

        ShowArchivePasswordDialog()

    End Sub

    ''' <summary>
    ''' Asks for the copy-operation password, keeps it in _backupPath and CopPassword, and saves the
    ''' ini at once. The text box again shows only fixed filler text.
    ''' </summary>
    Private Sub ShowArchivePasswordDialog()

        Dim dialog As New ImportForm, result As Integer = 0, password As String
        password = ""

        dialog.Title = "Data パスワード設定"
        dialog.Message = ""
        dialog.Mode = 4
        dialog.MinLength = 10
        dialog.RequireStrong = True
        dialog.Hint = _backupSettings.BuildHint(43, 131)


        dialog.ShowDialog()

        result = dialog.Result
        password = dialog.EnteredText

        dialog.Dispose()

        If result > 0 Then

            _copyPassWdTextBox.Text = "12345678901234"
            _backupPath = password.Trim

            ' A blank entry after trimming falls back to AppGlobals.CONCopy操作パスワード初期値.
            If _backupPath = "" Then
                _backupPath = AppGlobals.CONCopy操作パスワード初期値
            End If

            StartupModule.Ini.Settings.CopPassword = _backupPath
            StartupModule.Ini.SaveSettings()

        End If

    End Sub

    ''' <summary>
    ''' Opens a fixed password-strength web page through Explorer, then warns that any password
    ''' tried there must not actually be used. The warning also gives guidance on building a strong
    ''' password.
    ''' </summary>
    Private Sub OnIntelPasswordLinkClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _passwordStrengthLabel.Click
        Dim url As String = "https://www-ssl.intel.com/content/www/us/en/forms/passwordwin.html"
        System.Diagnostics.Process.Start("EXPLORER.EXE", url)


        MessageBox.Show("＜＜ 注意 ＞＞" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                   "ここでチェックしたパスワードは、" + ChrW(13) + ChrW(10) +
                                   "実際には、使わないで下さい。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                   "理由：もう、漏洩しています。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                   "作成方針の目安です。" + ChrW(13) + ChrW(10) +
                                   "作成方針：" + ChrW(13) + ChrW(10) +
                                   "英大文字、小文字、数字、記号、全てを使用し、１２桁以上" + ChrW(13) + ChrW(10) +
                                   "例： viU#Fchy!dwGc    (解読に約１万年必要です。)" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                   "通信路、オンライン ストレージ 上のデータが、" + ChrW(13) + ChrW(10) +
                                   "この強度でガードされます。", "",
                                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub OnIntelLinkEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _passwordStrengthLabel.MouseHover
        ' The hand cursor marks the label as a link while the pointer rests on it; MouseLeave
        ' restores the default cursor.
        Cursor.Current = Cursors.Hand
    End Sub

    Private Sub OnIntelLinkLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _passwordStrengthLabel.MouseLeave
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens a fixed security-report web page through Explorer.
    ''' </summary>
    Private Sub OnDitLinkClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _encryptionStrengthLabel.Click
        Dim url As String = "http://www.dit.co.jp/service/report/security-threat_v3.html"
        System.Diagnostics.Process.Start("EXPLORER.EXE", url)
    End Sub

    Private Sub OnDitLinkEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _encryptionStrengthLabel.MouseHover
        Cursor.Current = Cursors.Hand
    End Sub

    Private Sub OnDitLinkLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _encryptionStrengthLabel.MouseLeave
        Cursor.Current = Cursors.Default
    End Sub


    ''' <summary>
    ''' Opens a fixed download page through Explorer.
    ''' </summary>
    Private Sub OnVectorLinkClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _extractToolLabel.Click
        Dim url As String = "http://www.vector.co.jp/soft/dl/winnt/util/se433376.html"
        System.Diagnostics.Process.Start("EXPLORER.EXE", url)
    End Sub


    Private Sub OnVectorLinkEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _extractToolLabel.MouseHover
        Cursor.Current = Cursors.Hand
    End Sub

    Private Sub OnVectorLinkLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _extractToolLabel.MouseLeave
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Despite the handler's name, this enables or disables the four proxy text boxes. Indexes 0
    ''' and 1 disable them, while index 2 and every other value, including -1, enable them.
    ''' </summary>
    Private Sub OnEncryptionModeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _proxyComboBox.SelectedIndexChanged
        Select Case _proxyComboBox.SelectedIndex
            Case 0
                DisableFileEncryptionControls()
            Case 1
                DisableFileNameEncryptionControls()
            Case 2
                EnableEncryptionControls()
            Case Else
                EnableEncryptionControls()
        End Select

    End Sub

    ''' <summary>
    ''' Sets the four proxy text boxes together from one flag; the three helpers below set the same
    ''' four boxes to a fixed value.
    ''' </summary>
    Private Sub SetEncryptionControlsEnabled(ByVal enabled As Boolean)
        _proxyUrlTextBox.Enabled = enabled
        _proxyIdTextBox.Enabled = enabled
        _proxyPasswordTextBox.Enabled = enabled
        _proxyBypassTextBox.Enabled = enabled
    End Sub

    Private Sub DisableFileEncryptionControls()
        _proxyUrlTextBox.Enabled = False
        _proxyIdTextBox.Enabled = False
        _proxyPasswordTextBox.Enabled = False
        _proxyBypassTextBox.Enabled = False
    End Sub

    Private Sub DisableFileNameEncryptionControls()
        _proxyUrlTextBox.Enabled = False
        _proxyIdTextBox.Enabled = False
        _proxyPasswordTextBox.Enabled = False
        _proxyBypassTextBox.Enabled = False
    End Sub

    Private Sub EnableEncryptionControls()
        _proxyUrlTextBox.Enabled = True
        _proxyIdTextBox.Enabled = True
        _proxyPasswordTextBox.Enabled = True
        _proxyBypassTextBox.Enabled = True
    End Sub

    Private Sub OnOpenFirstPathClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _openWorkFolderButton.Click

        ' The trailing backslash is trimmed before quoting, so C:\work\ is passed as "C:\work" and
        ' the path does not end in a backslash right before the closing quote.
        System.Diagnostics.Process.Start("EXPLORER.EXE", """" + _workFolderTextBox.Text.TrimEnd("\"c) + """")

    End Sub

    Private Sub OnOpenSecondPathClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _openOutFolderButton.Click

        System.Diagnostics.Process.Start("EXPLORER.EXE", """" + _outFolderTextBox.Text.TrimEnd("\"c) + """")

    End Sub

    Private Sub OnOpenStorageFolderClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _openInFolderButton.Click

        System.Diagnostics.Process.Start("EXPLORER.EXE", """" + AppGlobals.UploadFolder.TrimEnd("\"c) + """")
        ' This blocks the UI thread for two seconds after Explorer is launched.
        Thread.Sleep(2000)
    End Sub

    Private Sub OnOpenThirdPathClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _openLogFolderButton.Click

        System.Diagnostics.Process.Start("EXPLORER.EXE", """" + _logFolderTextBox.Text.TrimEnd("\"c) + """")

    End Sub

    ''' <summary>
    ''' Checks the three batch-pattern rows, then saves the form's folder settings and the ini. The
    ''' result of SaveAllFolders is not checked.
    ''' </summary>
    Private Sub OnRegisterBatchFilesClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _registerPatternButton.Click

        Dim saveResult As Integer = 0, index As Integer = 0
        Dim extension As String


        Do While index < 3
            ' A row with a blank folder has its other five boxes cleared. Rows cleared before a
            ' later row fails validation stay cleared on the form, even though nothing is saved.
            If GetFolderBox(index).Text.Trim = "" Then
                GetExcludeMaskBox(index).Text = ""
                GetMatchMaskBox(index).Text = ""
                GetBatFileBox(index).Text = ""
                GetFileCountBox(index).Text = ""
                GetSizeBox(index).Text = ""
            Else
                If GetBatFileBox(index).Text.Trim <> "" Then
                    extension = System.IO.Path.GetExtension(GetBatFileBox(index).Text.Trim)

                    ' The extension test ignores case. For example, run.BAT passes, while run.cmd
                    ' or a name with no extension stops the whole save at that row.
                    If extension.Trim.ToLower <> ".bat" Then

                        MessageBox.Show("ファイルは、" + ChrW(13) + ChrW(10) +
                                "バッチファイルでありません。" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                                "File=" + GetBatFileBox(index).Text.Trim, "",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If

            End If
            index = index + 1
        Loop

        ' SaveFormToSettings runs before SaveAllFolders, so the folder file is written from the
        ' values just copied off the form.
        SaveFormToSettings()
        saveResult = FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)

        StartupModule.Ini.SaveSettings()

        MessageBox.Show("登録完了" + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) +
                        "注意）設定を有効にする為、" + ChrW(13) + ChrW(10) +
                        "         一旦、終了して下さい。", "",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub


End Class
