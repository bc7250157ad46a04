Imports System.IO
Imports System.Data.Odbc

''' <summary>
''' The program's command-line jobs (StartupModule.Main after its licence check): /S, /BK, files
''' dropped on the exe (update and reserve) and the end of a session, against the WebDAV host
''' and the ODBC stand-in. Main and RunBackgroundBackup reach licence checks and End, so each
''' test calls what they call, in their order.
''' </summary>
<TestFixture>
Public Class EngineTests
    Inherits ProgramFixture

    <SetUp>
    Public Sub StartUp()
        ' Every test starts against server 0's WebDAV host with its remote root folder already
        ' created.
        TestHost.UseDavServer(0, makeRoot:=True)
    End Sub

    ''' <summary>Server 0's remote folder of a local folder, as UploadFileCore builds it (without RootFolder): "/tmp/x" is indexed as "\\tmp\x", sent to "/bkup/^tmp/x".</summary>
    Private Function RemoteFolderOf(ByVal localFolder As String) As String
        ' The whole local path is lower-cased and its leading slash is dropped, so "/Tmp/X" also
        ' maps to "/bkup/^tmp/x".
        Return "/" & StartupModule.Ini.Settings.Servers(0).BackupSuffix & "/^" & localFolder.ToLower.TrimStart("/"c)
    End Function

    Private Function RemoteNames() As List(Of String)
        ' This lists every file under the remote root and cuts "/" plus the root name from each.
        ' With a root of "r", the path "/r/bkup/a" becomes "/bkup/a", the same form RemoteFolderOf
        ' gives.
        Return TestHost.DavFiles("/" & TestHost.RemoteRoot & "/").Select(Function(x) x.Substring(TestHost.RemoteRoot.Length + 1)).ToList()
    End Function

    ''' <summary>Brings one backed-up file back through the program's restore path (download, join, unpack/decrypt).</summary>
    Private Function Restore(ByVal remoteFolder As String, ByVal fileName As String, Optional ByVal generation As Integer = 0) As Byte()
        Dim message As Object = ""
        ' Each generation restores into its own folder (restore0, restore1 and so on), so an older
        ' generation does not overwrite a newer one. The acc.mdb row check reads from restore0.
        Dim target As String = Path.Combine(TestHost.TestFolder, "restore" & generation)
        ' The client is connected first because the download uses it. The message from a failed
        ' download becomes the assertion text.
        TestHost.Connect(0)
        Assert.That(StorageSync.DownloadFile(0, remoteFolder, target, fileName, AppGlobals.DownloadFolder, generation, message, Nothing), [Is].EqualTo(1), CStr(message))
        Return File.ReadAllBytes(Path.Combine(target, fileName))
    End Function

    ''' <summary>A small database file in the ODBC stand-in's format, with <paramref name="rows"/> rows.</summary>
    Private Function MakeDatabase(ByVal fullPath As String, ByVal rows As Integer) As String
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        ' The copy starts from the log database template next to the test binaries and then gets a
        ' table t holding the values 1 to rows, one insert per row. File.Copy throws if the path
        ' is already taken.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BakupLog_org.mdb"), fullPath)
        Using connection As New OdbcConnection(New DbCommandRunner().BuildConnectionString(fullPath, ""))
            connection.Open()
            Using command As New OdbcCommand("create table t (x integer)", connection)
                command.ExecuteNonQuery()
                For i = 1 To rows
                    command.CommandText = "insert into t values (" & i & ")"
                    command.ExecuteNonQuery()
                Next
            End Using
        End Using
        Return fullPath
    End Function

    Private Function DatabaseRows(ByVal fullPath As String) As Integer
        Using connection As New OdbcConnection(New DbCommandRunner().BuildConnectionString(fullPath, ""))
            connection.Open()
            ' The database is opened with an empty password, as MakeDatabase created it.
            Return TestHost.RowCount(connection, "select count(*) from t")
        End Using
    End Function

    ''' <summary>One pass of RunBackgroundBackup's server loop (StartupModule.vb:917-1013) for server <paramref name="index"/>; returns its error count.</summary>
    Private Function BackupServer(ByVal index As Integer, ByVal status As TrayStatusForm, ByRef uploads As Integer) As Integer
        Dim size, transfer As Long
        Dim files, errors, folders, total As Integer
        Dim message As String = ""
        TestHost.BeginRun(index, "9999")
        With StartupModule.Ini.Settings
            Assert.That(WebSettingsHelper.TestConnection(.Servers(index), message, AppGlobals.WebLogFilePath, False), [Is].EqualTo(1), message)
            ' ReservedText3 is switched before each part: 0101 for Access files, 0102 for SQL
            ' Server backups and 0001 for folders. The dav010 checks in the first test count rows
            ' by these codes.
            .ReservedText3 = "0101"
            uploads = AccessBackup.UploadAccessBackups(index, size, transfer, files, errors, message, status.LblStatusFileName, status.LblStatusBar, False)
            total += errors
            .ReservedText3 = "0102"
            uploads += SqlServerBackup.UploadSqlBackups(index, size, transfer, files, errors, message, status.LblStatusFileName, status.LblStatusBar, False)
            total += errors
            .ReservedText3 = "0001"
            ' The folder backup must return 1. Its error count is added to the total, and its file
            ' count to the uploads.
            Assert.That(BackupModule.RunFolderBackup(index, size, transfer, files, errors, message, folders, status.LblStatusFileName, status.LblStatusBar, False, False), [Is].EqualTo(1))
            total += errors
            uploads += files
            .ReservedText3 = "0101"
            TestHost.Connect(index)
            ' The program's own Fonline.mdb goes to the ^~!ac folder with the main password.
            ' Math.Max stops a negative result from lowering the upload count, and this call's
            ' errors are taken from the client's ErrorCount instead.
            uploads += Math.Max(0, AccessBackup.UploadAccessFile(index, 0, "/" & .Servers(index).BackupSuffix & "/^~!ac", AppGlobals.WorkFolder & "Fonline.mdb", AppGlobals.MainDbPassword, message, Nothing))
            total += AppGlobals.WebClient.ErrorCount
        End With
        Return total
    End Function

    ' ---- /BK -------------------------------------------------------------------------------

    <Test>
    Public Sub BackgroundBackup_SendsDatabasesAndFolders_SkipsUnchanged_KeepsGenerations()
        Dim src As String = Path.Combine(TestHost.TestFolder, "src")
        Dim first = TestHost.MakeFile("src/a.txt", 3000, 1)
        Dim big = TestHost.MakeFile("src/sub/big.bin", 1500000, 2)
        TestHost.MakeFile("src/skip.log", 10, 3)
        Dim gone = TestHost.MakeFile("src/gone.txt", 100, 4)
        Dim other = TestHost.MakeFile("other/b.dat", 500, 5)
        Dim access = MakeDatabase(Path.Combine(TestHost.TestFolder, "db", "acc.mdb"), 7)
        Dim bak As String = Path.Combine(TestHost.TestFolder, "db", "sales.bak")
        Dim bat As String = Path.Combine(TestHost.TestFolder, "db", "make_bak.bat")
        ' The backup batch is a shell script that writes "bak of" and its first argument into the
        ' .bak path. The restore check expects "bak of salesdb", so the program passes SqlId1 as
        ' that argument.
        File.WriteAllText(bat, "#!/bin/sh" & vbLf & "printf 'bak of %s' ""$1"" > '" & bak & "'" & vbLf)
        ' The script needs the execute bit to run on Linux.
        Process.Start("chmod", "+x """ & bat & """").WaitForExit()
        With StartupModule.Ini.Settings
            .ArchiveMode = 2
            .SyncEnabled = True
            ' With a 1 MB split size, the 1,500,000-byte big.bin is expected as two pieces, -s001
            ' and -s002.
            .Servers(0).SplitSizeMb = 1
            .Servers(0).RetryCount = 2
            .AccessDb1 = access
            .SqlBatchFile1 = bat : .SqlBackupFile1 = bak : .SqlId1 = "salesdb" : .SqlPassword1 = "pw"
        End With
        FolderSettings.FolderSlots(0).FolderPath = src
        ' The mask keeps a.txt, sub/big.bin and gone.txt and leaves out skip.log. Slot 1 has no
        ' mask, so b.dat is sent.
        FolderSettings.FolderSlots(0).IncludeMask = "*.txt,*.bin"
        FolderSettings.FolderSlots(1).FolderPath = Path.Combine(TestHost.TestFolder, "other")
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)

        Dim status As New TrayStatusForm
        status.Visible = False
        status.Opacity = 0
        ' Opacity 0 keeps the status form unseen once Show makes it visible, while the backup
        ' writes to its labels.
        status.Show()
        Dim uploads As Integer
        Using answerer As New DialogAnswerer()
            Assert.That(BackupServer(0, status, uploads), [Is].EqualTo(0))
            ' No dialog text may have been collected during the whole server pass.
            Assert.That(answerer.Texts, [Is].Empty)
        End Using
        ' There are seven uploads: acc.mdb, sales.bak, a.txt, big.bin, gone.txt, b.dat and
        ' Fonline.mdb. big.bin counts once even though it goes up in two pieces.
        Assert.That(uploads, [Is].EqualTo(7))

        Dim folder As String = RemoteFolderOf(src)
        Assert.That(RemoteNames(), [Is].SupersetOf({"/bkup/^~!ac/1/acc.mdb.zip-s001", "/bkup/^~!db/1/sales.bak.zip-s001", "/bkup/^~!ac/0/fonline.mdb.zip-s001",
                                                    folder & "/a.txt.zip-s001", folder & "/sub/big.bin.zip-s001", folder & "/sub/big.bin.zip-s002", folder & "/gone.txt.zip-s001",
                                                    RemoteFolderOf(Path.GetDirectoryName(other)) & "/b.dat.zip-s001"}))
        Assert.That(RemoteNames().Where(Function(x) x.Contains("skip")), [Is].Empty)
        ' Each of the same seven uploads leaves one log row with status 2.
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav012 where status = 2"), [Is].EqualTo(7))
        ' The piece on the server differs from the source, so mode 2 changes the bytes, and
        ' Restore must bring back the original.
        Assert.That(TestHost.DavGet("/" & TestHost.RemoteRoot & folder & "/a.txt.zip-s001"), [Is].Not.EqualTo(File.ReadAllBytes(first)))
        Assert.That(Restore(folder, "a.txt"), [Is].EqualTo(File.ReadAllBytes(first)))
        ' These bytes are kept so that the second run can check that generation 1 still gives the
        ' first content.
        Dim oldBig As Byte() = File.ReadAllBytes(big)
        Assert.That(Restore(folder & "/sub", "big.bin"), [Is].EqualTo(oldBig))
        Assert.That(System.Text.Encoding.Default.GetString(Restore("/bkup/^~!db/1", "sales.bak")), [Is].EqualTo("bak of salesdb"))
        Restore("/bkup/^~!ac/1", "acc.mdb")
        Assert.That(DatabaseRows(Path.Combine(TestHost.TestFolder, "restore0", "acc.mdb")), [Is].EqualTo(7))
        ' After the first run, the four folder files (a.txt, big.bin, gone.txt and b.dat) are
        ' indexed under code 0001 with work flag 4.
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where p_code = '0001' and wkfg = 4"), [Is].EqualTo(4))
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where p_code = '0101' and fullfname like '%acc.mdb'"), [Is].EqualTo(1))
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where p_code = '0102'"), [Is].EqualTo(1))
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav013"), [Is].GreaterThan(0))

        ' second run: one file changed, one deleted, the rest unchanged
        TestHost.MakeFile("src/sub/big.bin", 1200000, 9)
        ' Moving the write time a minute ahead makes the change visible even if both writes fall
        ' in the same clock tick.
        File.SetLastWriteTime(big, DateTime.Now.AddMinutes(1))
        File.Delete(gone)
        Dim size, transfer As Long
        Dim files, errors, folders As Integer
        Dim message As String = ""
        ' BackupServer left the code at 0101, so the folder code is set again.
        StartupModule.Ini.Settings.ReservedText3 = "0001"
        Assert.That(BackupModule.RunFolderBackup(0, size, transfer, files, errors, message, folders, status.LblStatusFileName, status.LblStatusBar, False, False), [Is].EqualTo(1))
        status.Close()
        status.Dispose()
        ' Only the changed big.bin is uploaded. The unchanged a.txt and b.dat are skipped, and the
        ' deleted gone.txt has nothing to send.
        Assert.That(files, [Is].EqualTo(1))
        Assert.That(errors, [Is].EqualTo(0))
        ' After the second run, the unchanged a.txt row has work flag 1, and the deleted gone.txt
        ' row has work flag 2 with enabled '0'.
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where fullfname like '%a.txt' and wkfg = 1"), [Is].EqualTo(1))
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where fullfname like '%gone.txt' and wkfg = 2 and enabled = '0'"), [Is].EqualTo(1))
        ' The first run's pieces are kept under the _b1 suffix: the old big.bin piece, and
        ' gone.txt's piece, which no longer exists under its plain name.
        Assert.That(RemoteNames(), Has.Member(folder & "/sub/big.bin.zip-s001_b1").And.Member(folder & "/gone.txt.zip-s001_b1").And.No.Member(folder & "/gone.txt.zip-s001"))
        Assert.That(Restore(folder & "/sub", "big.bin"), [Is].EqualTo(File.ReadAllBytes(big)))
        ' Generation 0 gives the new 1,200,000-byte content, and generation 1 gives the bytes kept
        ' from the first run.
        Assert.That(Restore(folder & "/sub", "big.bin", 1), [Is].EqualTo(oldBig))
    End Sub

    <Test>
    Public Sub BackgroundBackup_LoginTestFailsWithWrongPassword()
        Dim message As String = ""
        Dim server As WebDavClient.ConnectionSettings = StartupModule.Ini.Settings.Servers(0)
        server.Password = "wrong"
        Assert.That(WebSettingsHelper.TestConnection(server, message, AppGlobals.WebLogFilePath, False), [Is].EqualTo(-1))
        Assert.That(message, Does.Contain("接続失敗"))
    End Sub

    <Test>
    Public Sub ArchiveModes_RoundTrip()
        ' A split size of 0 sends each file whole, so the remote name is the file name plus the
        ' mode's extension, with no -s001 suffix.
        StartupModule.Ini.Settings.Servers(0).SplitSizeMb = 0
        ' A data password with a space at its end packs and unpacks alike, with no error box.
        StartupModule.Ini.Settings.UserPassword = TestHost.DataPassword & " "
        Using New DialogAnswerer()
            ' Each mode gets its own file, m0.txt to m4.txt, so one mode's upload cannot stand in
            ' for another's.
            For Each mode In {0, 1, 2, 3, 4}
                Dim errors As Integer
                Dim original = TestHost.MakeFile("modes/m" & mode & ".txt", 20000, mode)
                Dim folder As String = RemoteFolderOf(Path.GetDirectoryName(original))
                StartupModule.Ini.Settings.ArchiveMode = mode
                TestHost.Connect(0)
                Assert.That(BackupModule.UploadFile(0, TestHost.DavUrl, original, "0001", 1, "", "lot", errors, ""), [Is].EqualTo(1), "mode " & mode)
                Dim sent As Byte() = TestHost.DavGet("/" & TestHost.RemoteRoot & folder & "/m" & mode & ".txt" & FileTransferModule.GetExtensionByMode(mode))
                ' Only mode 0 puts the source bytes on the server unchanged, and every mode must
                ' restore them.
                Assert.That(sent.SequenceEqual(File.ReadAllBytes(original)), [Is].EqualTo(mode = 0), "mode " & mode)
                Assert.That(Restore(folder, "m" & mode & ".txt"), [Is].EqualTo(File.ReadAllBytes(original)), "mode " & mode)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' An upload goes out with its length, not as a chunked body: under Mono the last write of a chunked
    ''' body can wait for good on the window's thread, which it blocks. The server gets the whole file.
    ''' </summary>
    <Test>
    Public Sub Upload_SendsTheFileWithItsLength()
        Dim original As String = TestHost.MakeFile("sent/big.bin", 100000)
        ' Binding port 0 lets the system pick a free port. That listener is stopped and the port
        ' number is reused for the HTTP listener.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim url As String = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        free.Stop()
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        Dim length, received As Long
        ' The server task takes a single request and records two values: ContentLength64, which is
        ' -1 when the request has no Content-Length, and the number of body bytes actually read.
        Dim server As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Dim context As Net.HttpListenerContext = listener.GetContext()
                Dim body As New MemoryStream
                length = context.Request.ContentLength64
                context.Request.InputStream.CopyTo(body)
                received = body.Length
                ' The server answers 201, a success status, so the upload is treated as accepted.
                context.Response.StatusCode = 201
                context.Response.Close()
            End Sub)
        StartupModule.Ini.Settings.Servers(0).BasePath = url.TrimEnd("/"c)
        Assert.That(New WebDavClient(StartupModule.Ini.Settings.Servers(0)).UploadWithRetry("/big.bin", original, Nothing, False), [Is].GreaterThanOrEqualTo(0))
        ' Waiting for the task makes sure both values are written before they are compared.
        server.Wait()
        listener.Close()
        ' Both values must equal the file's 100,000 bytes, since a length of -1 would mean the
        ' body was sent chunked.
        Assert.That({length, received}, [Is].EqualTo({100000L, 100000L}))

        ' A copy that the server renamed with the rename prefix is reported, not taken for a file never sent.
        StartupModule.Ini.Settings.Servers(0).BasePath = TestHost.DavUrl
        ' Uploading to /copy_big.bin leaves the server with only the prefixed copy. The private
        ' check for /big.bin is then called directly through CallPrivate.
        StartupModule.Ini.Settings.Servers(0).RenamePrefix = "copy_"
        TestHost.Connect(0)
        Assert.That(AppGlobals.WebClient.UploadWithRetry("/copy_big.bin", original, Nothing, False), [Is].GreaterThanOrEqualTo(0))
        Assert.That(TestHost.CallPrivate(AppGlobals.WebClient, "VerifyUploadedFile", "/big.bin", original), [Is].EqualTo(WebDavClient.ExecFailureCode))
    End Sub

    ' ---- /S --------------------------------------------------------------------------------

    <Test>
    Public Sub StopRequest_FromAnotherProcess_StopsTheRunningUpload()
        TestHost.MakeFile("src/a.txt", 100, 1)
        FolderSettings.FolderSlots(0).FolderPath = Path.Combine(TestHost.TestFolder, "src")
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)
        ' the /S process: its own settings object on the same file, Yes answered
        Dim running As AppConfig = StartupModule.Ini
        StartupModule.Ini = New AppConfig(AppGlobals.IniFilePath)
        FileTransferModule.SetUpDnStopFlag(True)
        StartupModule.Ini = running

        Dim size, transfer As Long
        Dim files, errors, folders As Integer
        ' -99999 is what a stopped run returns, and nothing may have reached the server.
        Assert.That(BackupModule.RunFolderBackup(0, size, transfer, files, errors, "", folders, Nothing, Nothing, False, False), [Is].EqualTo(-99999))
        Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot & "/"), [Is].Empty)

        ' A stop seen in a subfolder ends the run as well.
        TestHost.MakeFile("nest/sub/b.txt", 100, 2)
        FolderSettings.FolderSlots(0).FolderPath = Path.Combine(TestHost.TestFolder, "nest")
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)
        ' The flag is not set again here, so the second run must still see the first stop request.
        Assert.That(BackupModule.RunFolderBackup(0, size, transfer, files, errors, "", folders, Nothing, Nothing, False, False), [Is].EqualTo(-99999))
    End Sub

    ' ---- files dropped on the exe ----------------------------------------------------------

    ''' <summary>
    ''' UploadWithRetry (FileUploader.vb:20) for one server, each queued dav011 row, oldest first, taken as
    ''' UploadFileOrFolder takes it after its licence check (FileUploader.vb:156): a file or a folder, then the row removed.
    ''' </summary>
    Private Function DrainQueue(ByVal server As Integer, ByVal status As TrayStatusForm) As Integer
        Dim keys As New PathBuilder
        Dim gateway As New OdbcRecordGateway(AppGlobals.LogConnection)
        Dim record As OdbcRecordGateway.DataRecord = Nothing
        Dim count, errors, files, rows As Integer
        Dim size As Long
        TestHost.BeginRun(server)
        With StartupModule.Ini.Settings
            Dim url As String = .Servers(server).BasePath
            ' Rows are read one at a time, oldest first, for this server's key and code 0001. A
            ' server with no base URL drains nothing, which is why the third server gives 0.
            Do While url <> "" AndAlso gateway.LoadBySql("select * from dav011 where s_name = '" & keys.bzuMakeServerKey(url) & "' and p_code = '0001' order by QinTime", record) > 0
                ' When buq gives 1, the row goes to the single-file upload. Any other result
                ' treats the path as a folder.
                If New FileCollector().buq(record.FullFileName) = 1 Then
                    BackupModule.UploadFile(server, url, record.FullFileName, "0001", 0, "", .ReservedText2, errors, Nothing, status.LblStatusBar)
                Else
                    BackupModule.BackupFolderRows(server, url, size, files, 0, .ReservedText2, record.FullFileName, .IconExcludeMask, .IconMatchMask, "", errors, "", rows, status.LblStatusFileName, status.LblStatusBar, False)
                End If
                ' Removing the row after each pass is what lets the next query return the
                ' following row.
                FileUploader.DeleteReservation(url, record.FullFileName)
                count += 1
            Loop
        End With
        Return count
    End Function

    <Test>
    Public Sub DroppedFiles_AreQueuedUploadedAndLogged_ErrorsCounted()
        Dim dropped = TestHost.MakeFile("Drop/One.txt", 2000, 1)
        Dim folder As String = Path.Combine(TestHost.TestFolder, "DropDir")
        TestHost.MakeFile("DropDir/In.txt", 300, 2)
        TestHost.MakeFile("DropDir/Deep/In2.txt", 300, 3)
        TestHost.MakeFile("DropDir/out.log", 300, 4)
        ' Server 1 uses the same host under localhost, so its URL and key differ from server 0's.
        ' Its wrong password makes every upload to it fail.
        TestHost.UseDavServer(1, False)
        With StartupModule.Ini.Settings
            .Servers(1).BasePath = TestHost.DavUrl.Replace("127.0.0.1", "localhost")
            .Servers(1).Password = "wrong"
            .Servers(1).PauseSeconds = 1
            .Servers(1).RetryWaitMs = 0
            ' out.log matches the exclude mask and must not be sent, while everything else matches
            ' *.*.
            .IconExcludeMask = "*.log"
            .IconMatchMask = "*.*"
        End With

        Dim status As New TrayStatusForm
        status.Visible = False
        status.Opacity = 0
        status.Show()
        ' Any dialog shown during registration or upload is answered No.
        Using answerer As New DialogAnswerer(DialogResult.No)
            For server = 0 To AppGlobals.ServerCount - 1
                For Each item In {dropped, folder}
                    Assert.That(FileUploader.RegisterUploadFile(server, StartupModule.Ini.Settings.Servers(server).BasePath, item, status.LblStatusBar), [Is].GreaterThanOrEqualTo(0))
                Next
            Next
            ' Two items for each of servers 0 and 1 give four queued rows, and server 2 adds none.
            Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011"), [Is].EqualTo(4))
            Assert.That(Enumerable.Range(0, AppGlobals.ServerCount).Select(Function(x) DrainQueue(x, status)).ToList(), [Is].EqualTo({2, 2, 0}))
        End Using
        status.Close()
        status.Dispose()

        Dim ext As String = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)
        Dim names = RemoteNames()
        Assert.That(names, Has.Member(RemoteFolderOf(Path.GetDirectoryName(dropped)) & "/one.txt" & ext & "-s001"))
        Assert.That(names, Has.Member(RemoteFolderOf(folder) & "/deep/in2.txt" & ext & "-s001").And.Member(RemoteFolderOf(folder) & "/in.txt" & ext & "-s001"))
        Assert.That(names.Where(Function(x) x.Contains("out.log")), [Is].Empty)
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011"), [Is].EqualTo(0))
        ' Server 0 sends One.txt, In.txt and Deep/In2.txt, giving three rows with status 2. The
        ' same three fail on server 1, giving three rows with status -1, and each failure counts
        ' in ErrorCount.
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav012 where status = 2"), [Is].EqualTo(3))
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav012 where status = -1"), [Is].EqualTo(3))
        Assert.That(AppGlobals.ErrorCount, [Is].EqualTo(3))
        ' The upload log is read as Shift_JIS. ○ and ★ both appear because the run had both
        ' successes and failures.
        Dim log As String = File.ReadAllText(AppGlobals.UploadLogFile, System.Text.Encoding.GetEncoding("shift_jis"))
        Assert.That(log, Does.Contain("○").And.Contain("★").And.Contain("One.txt"))
        ' The index keeps a Linux path in its share form.
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010 where fullfname = ?", "\\" & dropped.TrimStart("/"c).Replace("/", "\").ToLower), [Is].EqualTo(1))
        Assert.That(Restore(RemoteFolderOf(Path.GetDirectoryName(dropped)), "one.txt"), [Is].EqualTo(File.ReadAllBytes(dropped)))
    End Sub

    <Test>
    Public Sub DroppedWhileARunIsActive_QueuedOnly()
        Dim dropped = TestHost.MakeFile("drop/one.txt", 100, 1)
        ' the active run's flag, read by the second start through its own settings object
        Dim second As New AppConfig(AppGlobals.IniFilePath)
        ' The flag is set through the running settings object and read through a second one on the
        ' same file, the way a second start of the program reads it.
        StartupModule.Ini.SetStartMode(AppGlobals.InstanceId, StartupModule.BackModeKey, StartupModule.FlagOn)
        Assert.That(second.GetStartMode(AppGlobals.InstanceId, StartupModule.BackModeKey, StartupModule.FlagOff), [Is].EqualTo(StartupModule.FlagOn))

        For server = 0 To AppGlobals.ServerCount - 1
            FileUploader.RegisterUploadFile(server, StartupModule.Ini.Settings.Servers(server).BasePath, dropped, Nothing)
        Next
        ' The file is queued once under code 0001, and nothing is uploaded while the flag is on.
        Assert.That(TestHost.RowCount(AppGlobals.LogConnection, "select count(*) from dav011 where p_code = '0001'"), [Is].EqualTo(1))
        Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot & "/"), [Is].Empty)
    End Sub

    ' ---- end of a session ------------------------------------------------------------------

    <Test>
    Public Sub FinalizeSession_Parts_CompactOversizedDatabase_SaveSettingsAndReport()
        Dim runner As New DbCommandRunner
        Dim mainDb As String = AppGlobals.WorkFolder & "Fonline.mdb"
        StartupModule.Ini.Settings.SystemTitle = "after session"
        ' Both connections are closed so that the main file can be resized and then compacted.
        runner.CloseConnection(AppGlobals.MainConnection, Nothing)
        runner.CloseConnection(AppGlobals.LogConnection, Nothing)
        Using stream As New FileStream(mainDb, FileMode.Open)
            stream.SetLength(500000001)     ' sparse: over FinalizeSession's threshold without the disk space
        End Using

        Assert.That(New FileInfo(mainDb).Length, [Is].GreaterThan(500000000))
        ' The oversized file is compacted into a new file under its own name, below 10,000,000
        ' bytes, while Fonline_001.mdb keeps the 500,000,001-byte original.
        Assert.That(JetDbCompactor.CompactMdbFile(mainDb, AppGlobals.MainDbPassword, 3, Nothing), [Is].EqualTo(1))
        Assert.That(New FileInfo(mainDb).Length, [Is].LessThan(10000000))
        Assert.That(New FileInfo(AppGlobals.WorkFolder & "Fonline_001.mdb").Length, [Is].GreaterThan(500000000))
        Dim errorMessage As String = ""
        ' The main connection is reopened. This test wrote no dav010 rows, so the compacted table
        ' is empty.
        Assert.That(runner.OpenConnection(AppGlobals.MainConnection, AppGlobals.MainConnectionString, errorMessage), [Is].GreaterThan(0), errorMessage)
        Assert.That(TestHost.RowCount(AppGlobals.MainConnection, "select count(*) from dav010"), [Is].EqualTo(0))

        ' The ini file is copied aside, rotated into its generation files, and copied back. This
        ' leaves the current file in place beside generation 1, which is checked below.
        File.Copy(AppGlobals.IniFilePath, AppGlobals.IniFilePath + "_bkup", True)
        Call New FileCollector().RotateBackups(AppGlobals.IniFilePath, 15)
        File.Copy(AppGlobals.IniFilePath + "_bkup", AppGlobals.IniFilePath, True)
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, Nothing)
        StartupModule.Ini.SaveSettings(Nothing)
        ' A fresh AppConfig reads the file back, so the title check shows that SaveSettings wrote
        ' it.
        Dim reread As New AppConfig(AppGlobals.IniFilePath)
        reread.LoadSettings()
        Assert.That(reread.Settings.SystemTitle, [Is].EqualTo("after session"))
        Assert.That(File.Exists(AppGlobals.IniFilePath & FileCollector.GenerationMark & "1"))
        ' The settings report is expected to write a non-empty Fonline.dat in WorkFolder.
        Assert.That(SettingsReport.SaveSettingsReport(), [Is].GreaterThanOrEqualTo(0))
        Assert.That(New FileInfo(AppGlobals.WorkFolder & "Fonline.dat").Length, [Is].GreaterThan(0))
    End Sub

End Class
