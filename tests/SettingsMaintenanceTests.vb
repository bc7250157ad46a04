Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' 設定画面 MainForm2: 画面の表示、メンテナンス タブ（管理情報の戻し、テーブルのクリア、最適化、
''' ログ整理、dav013 復元、予約削除）、復号（ファイル、パス）、設定シートと画面印刷。
''' </summary>
<TestFixture>
Public Class SettingsMaintenanceTests
    Inherits SettingsWindowFixture

    ''' <summary>
    ''' Runs before every test, so each test starts with server 0 selected and its base folder
    ''' already made on the server, which Upload and the decrypt tests rely on.
    ''' </summary>
    <SetUp>
    Public Sub StartUp()
        ' 利用者がサーバに用意しておくベースフォルダも作る
        TestHost.UseDavServer(0, makeRoot:=True)
    End Sub

    ''' <summary>画面のイベント処理（Private）を名前で呼び、出たメッセージを返す。</summary>
    Private Function Click(ByVal handler As String, Optional ByVal answer As DialogResult = DialogResult.Yes, Optional ByVal onForm As Action(Of Form) = Nothing) As List(Of String)
        ' Calls the named private handler through TestHost.RunHandler, with the form as sender,
        ' the answer for any dialog and an optional callback for a form it shows; returns the
        ' message texts in order, so tests check the last one or the whole list.
        Return TestHost.RunHandler(_form, handler, _form, answer, onForm)
    End Function

    ''' <summary>ドロップ後の送信と同じ BackupModule.UploadFile でサーバ 0 へ送る（サーバ、dav010、dav012、dav013）。</summary>
    Private Sub Upload(ByVal localPath As String)
        ' BeginRun(0) comes before UploadFile, which is called the way the drop path calls it; the
        ' assertion expects a return of 1 and shows the message text when it fails.
        TestHost.BeginRun(0)
        Dim errors As Integer = 0
        Dim message As Object = ""
        Assert.That(BackupModule.UploadFile(0, TestHost.DavUrl, localPath, "0001", 0, "", StartupModule.Ini.Settings.ReservedText2, errors, message, Nothing), [Is].EqualTo(1), CStr(message))
    End Sub

    ''' <summary>
    ''' The table name is joined into the SQL text, so only the fixed table names used in these
    ''' tests go in.
    ''' </summary>
    Private Function Rows(ByVal connection As OdbcConnection, ByVal table As String) As Integer
        Return TestHost.RowCount(connection, "select count(*) from " & table)
    End Function

    <Test>
    Public Sub WindowOpensWithItsTabs()
        OpenWindow()
        ' Reads the tab captions in display order; the assertion compares the whole ordered array,
        ' so adding, removing or reordering a tab fails this test.
        Dim pages = _form._mainTabControl.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray()
        Assert.That(pages, [Is].EqualTo(New String() {"Web接続", "ファイル", "データベース", "暗号化・プロキシ", "一般設定", "メンテナンス", "フォルダ", "環境"}))
        Assert.That(_form.Visible, [Is].True)
        ' The zip library ships beside the exe, so no warning of a missing DotNetZip.
        Assert.That(_form._dotNetZipMessageLabel.Text, [Is].EqualTo("Zip圧縮には、DotNetZip を使用しています。"))
    End Sub

#Region "メンテナンス"

    <Test>
    Public Sub RebuildRecordsFromServerReplacesTheServersRows()
        ' One uploaded file gives one server entry, so after the restore dav010 holds exactly one
        ' row, marked with the restore text and pointing at the local path.
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        OpenWindow()
        Dim texts = Click("OnRestoreFromWebClick")
        Assert.That(texts.Last(), [Does].StartWith("DAV010 戻し完了"))
        Assert.That(Rows(AppGlobals.MainConnection, "dav010"), [Is].EqualTo(1))
        Assert.That(Scalar(AppGlobals.MainConnection, "select err_msg from dav010"), [Is].EqualTo("Webよりデータ戻し"))
        Assert.That(CStr(Scalar(AppGlobals.MainConnection, "select fullfname from dav010")), [Does].EndWith("src\a.txt"))
    End Sub

    <Test>
    Public Sub ClearButtonsEmptyTheirTables()
        ' The upload fills dav010 and dav012, and the registration fills dav011; the clear below
        ' must empty all three.
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        FileUploader.RegisterUploadFile(0, TestHost.DavUrl, TestHost.MakeFile("src\b.txt", 10))
        OpenWindow()
        Click("OnClearTablesClick")
        Assert.That({Rows(AppGlobals.MainConnection, "dav010"), Rows(AppGlobals.LogConnection, "dav011"), Rows(AppGlobals.LogConnection, "dav012")}, [Is].EqualTo({0, 0, 0}))

        ' Refill with a new upload, then clear in two steps: the receive-log clear leaves dav010
        ' at 1 and empties dav012, and the upload-table clear then empties dav010.
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        Click("OnClearReceiveLogClick")
        Assert.That({Rows(AppGlobals.MainConnection, "dav010"), Rows(AppGlobals.LogConnection, "dav012")}, [Is].EqualTo({1, 0}))
        Click("OnClearUploadTableClick")
        Assert.That(Rows(AppGlobals.MainConnection, "dav010"), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ClearAllEmptiesEveryTableAndOptimises()
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        FileUploader.RegisterUploadFile(0, TestHost.DavUrl, TestHost.MakeFile("src\b.txt", 10))
        OpenWindow()
        ' Unlike the separate clear buttons, this one also empties dav013, and it ends with the
        ' message checked here.
        Assert.That(Click("OnClearDatabaseClick").Last(), [Is].EqualTo("終了しました。"))
        Assert.That({Rows(AppGlobals.MainConnection, "dav010"), Rows(AppGlobals.MainConnection, "dav013"), Rows(AppGlobals.LogConnection, "dav011"), Rows(AppGlobals.LogConnection, "dav012")}, [Is].EqualTo({0, 0, 0, 0}))
    End Sub

    <Test>
    Public Sub OptimiseCompactsBothDatabasesAndKeepsTheirRows()
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        OpenWindow()
        Assert.That(Click("OnOptimizeClick").Last(), [Is].EqualTo("完了"))
        ' Compaction must leave both database files under their names in the work folder and keep
        ' the one row in each.
        Assert.That(File.Exists(AppGlobals.WorkFolder & "Fonline_001.mdb") And File.Exists(AppGlobals.WorkFolder & "BakupLog_001.mdb"), [Is].True)
        Assert.That({Rows(AppGlobals.MainConnection, "dav010"), Rows(AppGlobals.LogConnection, "dav012")}, [Is].EqualTo({1, 1}))
    End Sub

    <Test>
    Public Sub OrganiseLogsDeletesOnlyOlderRows()
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        Upload(TestHost.MakeFile("src\b.txt", 10))
        ' Sets a.txt's send_date to a fixed value the test treats as older; b.txt keeps its upload
        ' time, so with a period of 30 only a.txt's row should be removed.
        Scalar(AppGlobals.LogConnection, "update dav012 set send_date = ? where fullfname like ?", "100101000000", "%a.txt")
        OpenWindow()
        ' OnRestoreItemClick is the handler that organises the log, using this combo text as the
        ' period.
        _form._dav012OldComboBox.Text = "30"
        Click("OnRestoreItemClick")
        Assert.That(Rows(AppGlobals.LogConnection, "dav012"), [Is].EqualTo(1))
        Assert.That(CStr(Scalar(AppGlobals.LogConnection, "select fullfname from dav012")), [Does].EndWith("b.txt"))
    End Sub

    <Test>
    Public Sub RestoreFolderIndexRebuildsDav013FromDav010()
        Upload(TestHost.MakeFile("src\a.txt", 3000))
        ' The count is taken right after the upload and before dav013 is emptied, so the rebuild
        ' must produce exactly that many rows again.
        Dim before = Rows(AppGlobals.MainConnection, "dav013")
        Scalar(AppGlobals.MainConnection, "delete from dav013")
        OpenWindow()
        ' Joins all messages and checks the last part: one dav010 row means a count of 1.
        Assert.That(String.Join("/", Click("OnRestoreFolderClick")), [Does].EndWith("処理件数=1"))
        Assert.That(before, [Is].GreaterThan(0))
        Assert.That(Rows(AppGlobals.MainConnection, "dav013"), [Is].EqualTo(before))
    End Sub

    <Test>
    Public Sub CleanHistoryDeletesOldGenerationsAndRowsOfRemovedFiles()
        Dim a = TestHost.MakeFile("src\a.txt", 3000)
        Upload(a)
        ' Moving the write time one minute ahead makes the second upload a new generation, so
        ' a.txt has two generations on the server.
        File.SetLastWriteTime(a, File.GetLastWriteTime(a).AddMinutes(1))
        Upload(a)
        Upload(TestHost.MakeFile("src\b.txt", 10))
        ' ローカルで消されたファイルと同じく、b の現世代を _b1 へ繰り下げる
        AppGlobals.WebClient.UploadSplitFile(CStr(Scalar(AppGlobals.MainConnection, "select webfname from dav010 where fullfname like ?", "%b.txt")), StartupModule.Ini.Settings.Servers(0).RetryCount)
        OpenWindow()
        ' 削除は「Web より管理情報を戻す」が書く行と同じキーで行を探す
        Click("OnRestoreFromWebClick")
        ' The restore rebuilds one row each for a and b from what is on the server.
        Assert.That(Rows(AppGlobals.MainConnection, "dav010"), [Is].EqualTo(2))
        ' With 0 older generations kept, only a.txt's current part may stay; b's row goes because
        ' its current generation was moved away.
        _form._backupVersionComboBox.Text = "0"
        Assert.That(Click("OnCleanHistoryClick").Last(), [Does].StartWith("終了しました。"))
        Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot & "/").Select(Function(f) Path.GetFileName(f)), [Is].EqualTo({"a.txt.Fx-s001"}))
        Assert.That(Rows(AppGlobals.MainConnection, "dav010"), [Is].EqualTo(1))
        Assert.That(CStr(Scalar(AppGlobals.MainConnection, "select fullfname from dav010")), [Does].EndWith("a.txt"))
    End Sub

    <Test>
    Public Sub ReservationFormDeletesTheCheckedRow()
        FileUploader.RegisterUploadFile(0, TestHost.DavUrl, TestHost.MakeFile("src\a.txt", 10))
        FileUploader.RegisterUploadFile(0, TestHost.DavUrl, TestHost.MakeFile("src\b.txt", 10))
        OpenWindow()
        Dim deleted As String = Nothing
        ' The callback runs once on the ReservationDeleteForm: it remembers column 3 of the first
        ' row, ticks that row in column 0, deletes and closes, so one of the two rows must remain
        ' and not be the remembered one.
        Click("OnInfoDialogClick", DialogResult.Yes,
              TestHost.OnceOn(Of ReservationDeleteForm)(Sub(reservations)
                                                            deleted = CStr(reservations.ResultGrid.Item(3, 0).Value)
                                                            reservations.ResultGrid.Item(0, 0).Value = True
                                                            reservations.DeleteButton.PerformClick()
                                                            reservations.Close()
                                                        End Sub))
        Assert.That(Rows(AppGlobals.LogConnection, "dav011"), [Is].EqualTo(1))
        Assert.That(Scalar(AppGlobals.LogConnection, "select fullfname from dav011"), [Is].Not.EqualTo(deleted))
    End Sub

#End Region

#Region "復号"

    <Test>
    Public Sub DecryptRestoresDownloadedFilesByteForByte()
        ' Path encoding on, with a known key and a 1 MB split size; 2,500,000 bytes then becomes
        ' three parts, which the assertion below counts with the Fx-s00? mask.
        StartupModule.Ini.Settings.Servers(0).PathCodecEnabled = True
        StartupModule.Ini.Settings.Servers(0).CodecKey = "codec-key-1"
        StartupModule.Ini.Settings.Servers(0).SplitSizeMb = 1
        Dim original = TestHost.MakeFile("src\a.txt", 2500000)
        Upload(original)
        ' サーバのフォルダを、そのまま手元に落としたもの
        Dim download = Path.Combine(TestHost.TestFolder, "dl")
        Dim folder As String = ""
        ' Each server path is mapped under dl by dropping the root prefix (its length plus the
        ' leading slash); folder ends as the directory of the last file written.
        For Each href In TestHost.DavFiles("/" & TestHost.RemoteRoot & "/")
            Dim local = download & href.Substring(TestHost.RemoteRoot.Length + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(local))
            File.WriteAllBytes(local, TestHost.DavGet(href))
            folder = Path.GetDirectoryName(local)
        Next
        OpenWindow()
        ' The window picks up the codec key as the default password.
        Assert.That(_form._hbFilePassWordTextBox.Text, [Is].EqualTo("codec-key-1"))
        ' With no folder given, the handler stops with only this message.
        Assert.That(Click("OnDecryptClick"), [Is].EqualTo({"フォルダが指定されていません。"}))

        _form._hbFolderTextBox.Text = folder.Replace("/", "\")
        Assert.That(Click("OnDecryptClick"), [Is].Empty)
        ' The decoded tree is expected under bkup/^ followed by the original directory, with the
        ' joined file in a _解凍 subfolder.
        Dim decoded = download & "/bkup/^" & Path.GetDirectoryName(original).TrimStart("/"c)
        Assert.That(Directory.GetFiles(decoded, "a.txt.Fx-s00?").Length, [Is].EqualTo(3))
        Assert.That(File.ReadAllBytes(decoded & "/_解凍/a.txt"), [Is].EqualTo(File.ReadAllBytes(original)))
        ' Decrypting also asks the shell to open the _解凍 folder.
        Assert.That(TestHost.ShellRequests(1), Has.Some.Contains("_解凍"))
    End Sub

    <Test>
    Public Sub ShowPathDecodesAServerPath()
        StartupModule.Ini.Settings.Servers(0).PathCodecEnabled = True
        StartupModule.Ini.Settings.Servers(0).CodecKey = "codec-key-1"
        Dim original = TestHost.MakeFile("src\a.txt", 10)
        Upload(original)
        OpenWindow()
        ' A 10-byte file is below the split size, so the server holds exactly one file.
        _form._bNameSrcTextBox.Text = TestHost.DavFiles("/" & TestHost.RemoteRoot & "/").Single()
        Click("OnShowPathClick")
        ' The decoded name is lower-cased, gains the .Fx-s001 suffix and uses backslashes, as the
        ' expected string is built here.
        Assert.That(_form._bNameDstTextBox.Text, [Is].EqualTo(("/" & TestHost.RemoteRoot & "/bkup/^" & original.ToLower().TrimStart("/"c) & ".Fx-s001").Replace("/", "\")))
    End Sub

#End Region

#Region "設定シート・印刷"

    <Test>
    Public Sub SettingsSheetNeedsThePasswordAndShowsTheSettings()
        OpenWindow()
        ' 設定画面のパスワード設定で、小文字のパスワードにする
        Click("OpenPasswordDialog", DialogResult.OK, TestHost.OnceOn(Of PasswordDialog)(Sub(d)
                                                                                         d.NewTextBox.Text = "winpass7" : d.ConfirmTextBox.Text = "winpass7"
                                                                                         d.OkButton.PerformClick()
                                                                                     End Sub))
        Dim typed As String = "WRONG"
        ' The callback ignores any form that is not a PasswordForm; it reads typed when called, so
        ' setting typed below changes the next answer.
        Dim answer As Action(Of Form) = Sub(shown)
                                            Dim entry = TryCast(shown, PasswordForm)
                                            If entry Is Nothing Then Return
                                            entry.PasswordTextBox.Text = typed
                                            entry.OkButton.PerformClick()
                                        End Sub
        ' A wrong password gives only this message and writes no settings sheet into the log
        ' folder.
        Assert.That(Click("OnAdvancedSettingsClick", DialogResult.OK, answer), [Is].EqualTo({"パスワードが違います。"}))
        Assert.That(Directory.GetFiles(AppGlobals.LogFolder, "*設定シート*"), [Is].Empty)

        typed = "winpass7"
        Assert.That(Click("OnAdvancedSettingsClick", DialogResult.OK, answer), [Is].Empty)
        ' The sheet path is the second tab-separated field of the first shell request, with its
        ' quotes removed.
        Dim sheet = TestHost.ShellRequests(1)(0).Split(ControlChars.Tab)(1).Trim(""""c)
        Assert.That(File.ReadAllText(sheet), [Does].Contain("WebDAV URL   = " & TestHost.DavUrl).And.Contain("BaseFolder   = " & TestHost.RemoteRoot))
    End Sub

    <Test>
    Public Sub PrintWithoutPrinterFailsSoftly()
        OpenWindow()
        ' With no printer the handler shows no message and only updates the status bar.
        Assert.That(Click("PrintScreen"), [Is].Empty)
        Assert.That(_form._statusBarLabel.Text, [Is].EqualTo("画面印刷が終了しました。"))
    End Sub

#End Region

End Class
