Imports System.IO

''' <summary>
''' The main window's menu jobs (log viewer, queue, drop, backups, database file, shortcut, licence
''' key, shell openings, exit) through its own handlers, against the WebDAV host and the ODBC
''' stand-in. Load ends the process at its licence check (MainForm.vb:232), so the window is built
''' as the program builds it, brought to the state its Load leaves before that check, and shown.
''' </summary>
<TestFixture>
Public Class MainWindowTests
    Inherits ProgramFixture

    Private Window As MainForm
    Private Failure As Exception

    <SetUp>
    Public Sub StartUp()
        TestHost.UseDavServer(0, makeRoot:=True)
        Failure = Nothing
    End Sub

    <TearDown>
    Public Sub ShutDown()
        ' The timer is stopped first so that no tick runs against a window being disposed.
        If Window IsNot Nothing Then
            Window.Timer1.Stop()
            TestHost.SetPrivate(Window, "wbeReEntry", False)
            Window.Dispose()
            ' Cleared so that a later teardown does not dispose it again; the exit test clears it
            ' itself after the window closes.
            Window = Nothing
        End If
    End Sub

    Private Sub OpenWindow()
        Window = TestHost.OpenMainWindow()
    End Sub

    Private Function CallPrivate(ByVal name As String, ParamArray ByVal args() As Object) As Object
        Return TestHost.CallPrivate(Window, name, args)
    End Function

    ''' <summary>Runs a handler of the window as its menu click would.</summary>
    Private Sub Click(ByVal handler As String)
        ' Here the window is passed as the sender, together with empty event arguments.
        CallPrivate(handler, Window, EventArgs.Empty)
    End Sub

    ''' <summary>For DialogAnswerer.OnForm: runs <paramref name="steps"/> on the first modal T (TestHost.OnceOn), keeps what they throw in Failure, then closes it.</summary>
    Private Function Drive(Of T As Form)(ByVal steps As Action(Of T)) As Action(Of Form)
        ' The form is closed whether or not steps throws; this ends its modal loop so the Click
        ' under test can return. The test rethrows Failure afterwards.
        Return TestHost.OnceOn(Of T)(Sub(shown)
                                         Try
                                             steps(shown)
                                         Catch ex As Exception
                                             Failure = ex
                                         End Try
                                         shown.Close()
                                     End Sub)
    End Function

    Private Function Cells(ByVal grid As DataGridView, ByVal column As String) As List(Of String)
        ' Reads one named column of every row as text, in grid order.
        Return grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(column).Value)).ToList()
    End Function

    ' ---- transfer log viewer ----

    <Test>
    Public Sub LogViewer_ListsByPeriod_Summarises_Exports_CleansUp()
        With StartupModule.Ini.Settings
            .ReservedText1 = "srv" : .ReservedText3 = "0001" : .ReservedNumber1 = 1 : .ReservedText2 = "261201090000"
        End With
        ' One successful row with its sizes and one failed row with message "err" are written to
        ' the log database (dav012).
        TransferLogQueries.InsertTransferLog(2, TestHost.MakeFile("new.txt", 3000), 1000, 3000)
        TransferLogQueries.InsertTransferLog(-1, TestHost.MakeFile("old.txt", 10), 0, 0, "err")
        ' old.txt's send date is moved 40 days back, in the yyMMddHHmmss form the column holds.
        ' That puts it outside the opening period but inside 90 days, and older than the 30-day
        ' cleanup.
        TestHost.Scalar(AppGlobals.LogConnection, "update dav012 set send_date = ? where filename = 'old.txt'", DateTime.Now.AddDays(-40).ToString("yyMMddHHmmss"))
        ' The lists are filled inside the dialog and checked only after it has closed.
        Dim listed, widened, summary, cleaned As New List(Of String)
        Dim layout As String = ""
        OpenWindow()

        Using answers As New DialogAnswerer(DialogResult.Yes, Drive(Of OdbcLogViewerForm)(
            Sub(viewer)
                ' With no size saved it opens at its designed width, every control inside.
                layout = viewer.ClientSize.Width & "," & Math.Min(viewer.CleanupButton.Left, viewer.OldAgeComboBox.Left)
                listed.AddRange(Cells(viewer.LogGrid, "ファイル名"))
                ' Choosing 90 reloads the grid with the wider period and stores it as
                ' LogDisplayPeriod.
                viewer.PeriodComboBox.SelectedItem = "90"
                widened.AddRange(Cells(viewer.LogGrid, "ファイル名"))
                ' Display type 1 groups the rows by result; each result is paired with its count,
                ' e.g. "Er:1".
                viewer.DisplayTypeComboBox.SelectedIndex = 1
                summary.AddRange(Cells(viewer.LogGrid, "結果").Zip(Cells(viewer.LogGrid, "件数"), Function(a, b) a & ":" & b))
                ' The export in summary mode writes the summary file, and the export in row mode
                ' writes the filtered-log file; the shell opens both.
                viewer.ExportButton.PerformClick()
                viewer.DisplayTypeComboBox.SelectedIndex = 0
                viewer.ExportButton.PerformClick()
                viewer.OldAgeComboBox.Text = "30"
                ' Cleanup with an age of 30 deletes old.txt's row, and its message gives today
                ' minus 30 days as the cut-off date.
                viewer.CleanupButton.PerformClick()
                cleaned.AddRange(Cells(viewer.LogGrid, "ファイル名"))
            End Sub))
            Click("TSMログ表示_Click")
            ' A failure caught inside the dialog is raised here, after Click has returned.
            If Failure IsNot Nothing Then Throw New Exception(Failure.ToString())
            Assert.That(answers.Texts, Has.Some.Contains("削除日付=" & DateTime.Today.AddDays(-30).ToString("yyyy/MM/dd")))
        End Using

        ' The saved layout is "width,left": the form is at least 535 wide, and the cleanup button
        ' and the age combo both start inside it.
        Assert.That(CInt(layout.Split(","c)(0)), [Is].GreaterThanOrEqualTo(535), layout)
        Assert.That(CInt(layout.Split(","c)(1)), [Is].GreaterThanOrEqualTo(0), layout)
        Assert.That(listed, [Is].EqualTo({"new.txt"}))
        Assert.That(widened, [Is].EquivalentTo({"new.txt", "old.txt"}))
        Assert.That(summary, [Is].EquivalentTo({"○:1", "Er:1"}))
        Assert.That(StartupModule.Ini.Settings.LogDisplayPeriod, [Is].EqualTo(90))
        Dim summaryFile As String = AppGlobals.WorkFolder & "\送受信集計.xls"
        Dim gridFile As String = AppGlobals.WorkFolder & "\絞込ログ.xls"
        Assert.That(File.ReadAllText(summaryFile), Does.Contain(">Er<").And.Contain(">○<").And.Contain(">3000<"))
        Assert.That(File.ReadAllText(gridFile), Does.Contain(">new.txt<").And.Contain(">old.txt<").And.Contain("絞込ログ"))
        Assert.That(TestHost.ShellRequests(2), [Is].EqualTo({"EXPLORER.EXE" & vbTab & AppGlobals.WorkFolder & "送受信集計.xls", "EXPLORER.EXE" & vbTab & AppGlobals.WorkFolder & "絞込ログ.xls"}))
        Assert.That(cleaned, [Is].EqualTo({"new.txt"}))
        ' Cleanup removed the row from the database as well as from the grid.
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav012"), [Is].EqualTo(1))
    End Sub

    ' ---- queue: cancel queued uploads, files dropped on the window ----

    <Test>
    Public Sub CancelQueuedUploads_DeletesCheckedRows_ResetsBackMode()
        For Each name In {"q1.txt", "q2.txt"}
            ' Each registration adds a row to the queue table dav011 for server 0's base path.
            FileUploader.RegisterUploadFile(0, StartupModule.Ini.Settings.Servers(0).BasePath, TestHost.MakeFile(name, 10))
        Next
        ' BackMode is set to 1 so that the test can see the cancel put it back to 0.
        StartupModule.Ini.SetStartMode(AppGlobals.InstanceId, "BackMode", "1")
        Dim before, after As Integer
        OpenWindow()

        Using answers As New DialogAnswerer(DialogResult.Yes, Drive(Of ReservationDeleteForm)(
            Sub(form)
                before = form.ResultGrid.Rows.Count
                form.CheckAllButton.PerformClick()
                form.DeleteButton.PerformClick()
                ' After Check all and Delete, the grid is reloaded empty; its message reports 2
                ' rows.
                after = form.ResultGrid.Rows.Count
            End Sub))
            Click("TSM予約取消_Click")
            If Failure IsNot Nothing Then Throw New Exception(Failure.ToString())
            Assert.That(answers.Texts, Has.Some.Contains("件数=2"))
        End Using

        Assert.That({before, after}, [Is].EqualTo({2, 0}))
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011"), [Is].EqualTo(0))
        Assert.That(StartupModule.Ini.GetStartMode(AppGlobals.InstanceId, "BackMode"), [Is].EqualTo("0"))
    End Sub

    <Test>
    Public Sub DroppedFiles_AreQueuedPerServer_ThenUploaded()
        Dim dropped As String = TestHost.MakeFile("drop/d.bin", 5000)
        Dim basePath As String = StartupModule.Ini.Settings.Servers(0).BasePath
        OpenWindow()
        ' A FileDrop of one path is what the drop handler queues and then starts Timer1 for.
        CallPrivate("Form1_DragDrop", Window, New DragEventArgs(New DataObject(DataFormats.FileDrop, {dropped}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        ' Its Timer1 tick uploads the queue through UploadWithRetry, whose per-item licence check
        ' (FileUploader.vb:156) ends the process: the upload is run from behind that check.
        Assert.That(Window.Timer1.Enabled, [Is].True)
        Window.Timer1.Stop()
        ' The drop queued exactly one row, keyed by the dropped path.
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011 where fullfname = '" & dropped & "'"), [Is].EqualTo(1))

        TestHost.BeginRun(0)
        Dim errors As Integer = 0
        Dim message As Object = ""
        Assert.That(BackupModule.UploadFile(0, basePath, dropped, "0001", 0, "", StartupModule.Ini.Settings.ReservedText2, errors, message), [Is].EqualTo(1), CStr(message))
        ' Removing the reservation deletes the one queue row, so the queue ends empty, as an
        ' upload run through the tick would leave it.
        Assert.That(FileUploader.DeleteReservation(basePath, dropped), [Is].EqualTo(1))

        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011"), [Is].EqualTo(0))
        Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot & "/"), Has.Some.Contains("/drop/d.bin"))
    End Sub

    ' ---- backups: now, in the background, stop ----

    <Test>
    Public Sub BackupNow_SendsNestedFolderSlotsAndTheManagementDatabase_StopsAtAMissingSlotFolder()
        Dim docs As String = Path.Combine(TestHost.TestFolder, "Docs")
        Dim missing As String = Path.Combine(TestHost.TestFolder, "Missing")
        TestHost.MakeFile("Docs/A.txt", 1200, 1)
        TestHost.MakeFile("Docs/Sub/B.txt", 800, 2)
        TestHost.MakeFile("Docs/Sub/Deep/C.txt", 500, 3)
        TestHost.MakeFile("Other/D.txt", 100, 4)
        Dim batch As String = Path.Combine(TestHost.TestFolder, "Make.sh")
        ' Each time the script runs, it appends one line to ran.log, so the line count tells how
        ' many backup runs invoked it.
        File.WriteAllText(batch, "#!/bin/sh" & vbLf & "echo ran >> '" & TestHost.TestFolder & "/ran.log'" & vbLf)
        Process.Start("chmod", "+x """ & batch & """").WaitForExit()
        ' Slot 0 is Docs with its batch, slot 1 a folder that does not exist yet, and slot 2
        ' Other; saving them to the ini file is what lets the window read them.
        FolderSettings.FolderSlots(0).FolderPath = docs
        FolderSettings.FolderSlots(0).BatchFile = batch
        FolderSettings.FolderSlots(1).FolderPath = missing
        FolderSettings.FolderSlots(2).FolderPath = Path.Combine(TestHost.TestFolder, "Other")
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)
        OpenWindow()

        ' A failed login makes an error run: no success box, and the error log opens through the shell.
        StartupModule.Ini.Settings.Servers(0).Password = "wrong"
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMバックアップ_随時_Click")
            Assert.That(answers.Texts, Has.None.Contains("バックアップに成功しました"), String.Join(vbLf, answers.Texts))
        End Using
        Assert.That(TestHost.ShellRequests(1), Has.Some.Contains(AppGlobals.SysLogFile))
        StartupModule.Ini.Settings.Servers(0).Password = TestHost.DavPassword

        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMバックアップ_随時_Click")
            ' The run stops at missing slot 1: Docs (slot 0), including its deepest file, is sent,
            ' but Other and the management database are not.
            Assert.That(answers.Texts, Has.Some.Contains("指定されたフォルダが存在していません").And.None.Contains("バックアップに成功しました"), String.Join(vbLf, answers.Texts))
        End Using
        Dim remote = TestHost.DavFiles("/" & TestHost.RemoteRoot & "/")
        ' Server names begin with "^" followed by the lowered path without its leading slash.
        Dim remoteDocs As String = "^" & docs.TrimStart("/"c).ToLower
        Assert.That(remote, Has.Some.Contains(remoteDocs & "/sub/deep/c.txt").And.None.Contains("/other/").And.None.Contains("fonline.mdb"))

        ' Once the folder exists, the third run goes through every slot and ends with the success
        ' box.
        Directory.CreateDirectory(missing)
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMバックアップ_随時_Click")
            Assert.That(answers.Texts, Has.Some.Contains("バックアップに成功しました").And.Contains("送信件数  = 2 件"), String.Join(vbLf, answers.Texts))
        End Using
        remote = TestHost.DavFiles("/" & TestHost.RemoteRoot & "/")
        Assert.That(remote, Has.Some.Contains(remoteDocs & "/a.txt").And.Some.Contains(remoteDocs & "/sub/b.txt").And.Some.Contains("/other/d.txt").And.Some.Contains("/^~!ac/0/fonline.mdb"))
        ' The index keeps the files by their share form, each folder under its parent.
        Dim folder As String = "\\" & docs.TrimStart("/"c).Replace("/", "\").ToLower
        ' The deepest file is indexed as "\\tmp\...\docs\sub\deep\c.txt", and its folder row names
        ' "\\tmp\...\docs\sub" as its parent.
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where fullfname = ?", folder & "\sub\deep\c.txt"), [Is].EqualTo(1))
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav013 where folder = ? and parent = ?", folder & "\sub\deep", folder & "\sub"), [Is].EqualTo(1))
        ' The slot's batch ran before each of the two runs that reached the folders.
        Assert.That(File.ReadAllLines(Path.Combine(TestHost.TestFolder, "ran.log")).Length, [Is].EqualTo(2))
        ' The main menu is enabled again after the runs.
        Assert.That(Window.MSpMain.Enabled, [Is].True)
    End Sub

    <Test>
    Public Sub BackgroundBackupAndStop_StartTheExeAgainWithTheirSwitches()
        ' Maps the pid of each child process to its command line, as last read.
        Dim started As New Dictionary(Of Integer, String)
        Dim watching As Boolean = True
        ' A child whose command line still equals this process's own has not yet started its new
        ' program, so it is not recorded until that changes.
        Dim own As String = File.ReadAllText("/proc/self/cmdline")
        Dim self As String = Process.GetCurrentProcess().Id.ToString()
        ' Processes already found not to be children of this one; later passes skip them.
        Dim others As New HashSet(Of String)
        ' Records the command line of each process this one starts (a /S start lives a few ms).
        Dim watcher As New Threading.Thread(
            Sub()
                Do While watching
                    For Each entry In Directory.GetDirectories("/proc")
                        If others.Contains(entry) Then Continue For
                        Try
                            Dim stat As String = File.ReadAllText(entry & "/stat")
                            ' The command name in stat may hold spaces or brackets, so the fields
                            ' are taken after the last ")": "1234 (mono) S 987 ..." gives "S 987
                            ' ...", and field 1, "987", is the parent pid.
                            If stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1) <> self Then
                                others.Add(entry)
                                Continue For
                            End If
                            Dim line As String = File.ReadAllText(entry & "/cmdline")
                            ' An empty command line is skipped without being added to others, so a
                            ' later pass reads that process again.
                            If line <> own AndAlso line <> "" Then
                                SyncLock started
                                    ' NUL separators become spaces, so a recorded line ends with a
                                    ' space, e.g. "... /BK /EM ".
                                    started(CInt(Path.GetFileName(entry))) = line.Replace(ChrW(0), " ")
                                End SyncLock
                            End If
                        Catch
                        End Try
                    Next
                Loop
            End Sub)
        watcher.Start()
        OpenWindow()
        Try
            Using answers As New DialogAnswerer(DialogResult.Yes)
                Click("TSMバックアップ_バックグランド_Click")
                Click("TSMUpDownStop_Click")
                ' The sleep gives the watcher time to see the short-lived /S start before it is
                ' stopped.
                Threading.Thread.Sleep(500)
            End Using
        Finally
            ' The watcher is joined before the kills, so no process is recorded after the loop
            ' over started begins; children that have already exited throw, and the error is
            ' ignored.
            watching = False
            watcher.Join()
            For Each pid In started.Keys
                Try
                    Process.GetProcessById(pid).Kill()
                Catch
                End Try
            Next
        End Try
        Dim exe As String = GetType(MainForm).Assembly.Location
        ' The background backup starts the program's assembly with /BK /EM, and the stop starts
        ' Application.ExecutablePath with /S.
        Assert.That(started.Values, Has.Some.EndsWith(exe & " /BK /EM "), String.Join(vbLf, started.Values))
        Assert.That(started.Values, Has.Some.EndsWith(Application.ExecutablePath & " /S "), String.Join(vbLf, started.Values))
    End Sub

    ' ---- management database file up and down ----

    <Test>
    Public Sub ManagementDatabase_UploadThenDownload_BringsItsRowsBack()
        Dim runner As New DbCommandRunner
        ' A marker row shows whether the downloaded database replaced the local one.
        runner.ExecuteSql(AppGlobals.MainConnection, "insert into dav013 (s_name, p_code, folder, parent, delfg) values ('mark', '0001', 'marked', '', '0')")
        OpenWindow()
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSM管理DBアップ_Click")
            Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot & "/"), Has.Some.Contains("/^~!ac/0/fonline.mdb"))
            ' The marker is deleted after the upload, so only the download can bring it back.
            runner.ExecuteSql(AppGlobals.MainConnection, "delete from dav013 where s_name = 'mark'")
            Click("TSM管理DBダウン_Click")
            Assert.That(answers.Texts, Has.Some.StartsWith("アップロード 完了").And.Some.StartsWith("ダウンロード 完了"), String.Join(vbLf, answers.Texts))
        End Using
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav013 where s_name = 'mark'"), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub ManagementDatabase_DownloadMissingOnServer_KeepsTheLocalFile()
        Dim before As Byte() = File.ReadAllBytes(AppGlobals.WorkFolder & "Fonline.mdb")
        Using answers As New DialogAnswerer(DialogResult.Yes)
            ' Run without a window: with no database on the server, the call returns a negative
            ' result and shows the failure box.
            Assert.That(OnlineDbUploader.DownloadManagementDb(0, Nothing), [Is].LessThan(0))
            Assert.That(answers.Texts, Has.Some.StartsWith("管理用ＤＢ のダウンロードに失敗しました。"))
        End Using
        ' The failed download leaves the local database file byte for byte unchanged, and the main
        ' connection stays open.
        Assert.That(File.ReadAllBytes(AppGlobals.WorkFolder & "Fonline.mdb"), [Is].EqualTo(before))
        Assert.That(AppGlobals.MainConnection.State, [Is].EqualTo(ConnectionState.Open))
    End Sub

    ' ---- shortcut, licence key, shell openings ----

    <Test>
    Public Sub DesktopShortcut_IsWrittenForTheExe()
        Dim desktop As String = Path.Combine(TestHost.TestFolder, "desktop")
        ' XDG_DESKTOP_DIR points the shortcut at the test folder; the Finally clears it so that
        ' later tests do not see it.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desktop)
        Try
            OpenWindow()
            Click("TSMアイコン作成_Click")
        Finally
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
        End Try
        Assert.That(File.ReadAllText(Path.Combine(desktop, "AppFileSync_.lnk")), Does.Contain("Exec=mono """ & Path.Combine(Application.StartupPath, "AppFileSync.exe") & """"))
    End Sub

    <Test>
    Public Sub LicenceKey_IsRefused()
        OpenWindow()
        Using answers As New DialogAnswerer(DialogResult.OK)
            Click("TSM解除キー登録_Click")
            ' Exactly one box is shown, refusing the key, and the program stays unlicensed.
            Assert.That(answers.Texts, [Is].EqualTo({"解除キーを登録できません。"}))
        End Using
        Assert.That(StartupModule.IsLicensed, [Is].False)
    End Sub

    <Test>
    Public Sub DownloadFolder_LogFolder_Manual_GoThroughTheShell()
        Dim manual As String = Path.Combine(Application.StartupPath, "_FonlineDB_Manual.pdf")
        ' The manual is copied only when it is absent, so the Finally deletes only a copy the test
        ' made.
        Dim placed As Boolean = Not File.Exists(manual)
        ' The manual ships beside the exe; under the test runner the exe is the runner's agent.
        If placed Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "_FonlineDB_Manual.pdf"), manual)
        Try
            OpenWindow()
            Using boxes As New DialogAnswerer()
                Click("TSMダウンロードフォルダ_Click")
                Click("作業フォルダ_Click")
                Click("TSMマニュアル_Click")
                Assert.That(boxes.Texts, [Is].Empty)
            End Using
        Finally
            If placed Then File.Delete(manual)
        End Try
        ' Three shell requests are made in click order; both folders are passed without their
        ' trailing backslash.
        Assert.That(TestHost.ShellRequests(3), [Is].EqualTo({
            "EXPLORER.EXE" & vbTab & AppGlobals.DownloadFolder.TrimEnd("\"c),
            "EXPLORER.EXE" & vbTab & AppGlobals.LogFolder.TrimEnd("\"c),
            "EXPLORER.EXE" & vbTab & Application.StartupPath & "\_FonlineDB_Manual.pdf"}))
    End Sub

    ' ---- exit ----

    <Test>
    Public Sub Exit_AsksThenSavesServerKindAndPath_ForTheNextStart()
        OpenWindow()
        Assert.That(Window.Visible AndAlso Window.Icon IsNot Nothing, [Is].True)
        ' These are the combo texts a start shows before any choice has been saved.
        Assert.That({Window.CmbWebServer.Text, Window.CmbProjC.Text}, [Is].EqualTo({"1:dav0", "File"}))
        Window.CmbWebServer.SelectedIndex = 1
        Window.CmbProjC.SelectedIndex = 2
        ' Listing "c:\data\" makes it the folder that is later saved as FileDownloadFolder.
        CallPrivate("sbShowFileList", "c:\data\")
        Window.Bounds = New Rectangle(40, 30, 640, 480)

        ' When the answer is No, the window stays open; the answer then changes to Yes and the
        ' button is clicked for real, so the question is asked twice.
        Using answers As New DialogAnswerer(DialogResult.No)
            Click("Btn終了_Click_1")
            Assert.That(Window.Visible, [Is].True)
            answers.Answer = DialogResult.Yes
            Window.Btn終了.PerformClick()
            Assert.That(answers.Texts, [Is].EqualTo({"閉じますか?", "閉じますか?"}))
        End Using
        Assert.That(Window.IsDisposed, [Is].True)
        ' Cleared so that TearDown does not dispose the closed window again.
        Window = Nothing

        ' The next start: settings written at the end of the run and read back at the next one.
        StartupModule.Ini.SaveSettings(Nothing)
        StartupModule.Ini = New AppConfig(AppGlobals.IniFilePath)
        StartupModule.Ini.LoadSettings()
        StartupModule.Sync = New SettingsStore(ConnectionDefaults.DefaultUser, "")
        StartupModule.Sync.Initialize(AppGlobals.WorkFolder, "")
        With StartupModule.Ini.Settings
            ' The saved server number and project index match the entries chosen before exit.
            Assert.That({ .FileDownloadUrlNo, .FileDownloadProjectIndex}, [Is].EqualTo({1, 2}))
            Assert.That(.FileDownloadFolder, [Is].EqualTo("c:\data\"))
        End With
        OpenWindow()
        Assert.That({Window.CmbWebServer.Text, Window.CmbProjC.Text}, [Is].EqualTo({"2:", "DB"}))
        ' The saved folder comes back as the path for server entry 1.
        Assert.That(CallPrivate("bueMakeUpConPath", 1), [Is].EqualTo("c:\data\"))
        ' Only the size is checked after the restart, not the position.
        Assert.That(Window.Bounds.Size, [Is].EqualTo(New Size(640, 480)))
    End Sub

End Class
