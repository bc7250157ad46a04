Imports System.IO
Imports System.Data.Odbc

''' <summary>
''' 2 つのデータベース（Fonline.mdb: dav010・dav013、BakupLog.mdb: dav011・dav012）、送受信ログの表示 SQL、最適化。
''' </summary>
<TestFixture>
Public Class DatabaseTests
    Inherits ProgramFixture

    ' 起動時にひな形から 2 つの DB ができ、4 つのテーブルに各クラスで書いた行が読み戻せる
    <Test>
    Public Sub RowsWrittenThroughEachTableClassReadBack()
        ' Startup, not this test, must have created both files; the inserts below rely on their
        ' tables already existing.
        Assert.IsTrue(File.Exists(AppGlobals.WorkFolder + "Fonline.mdb") AndAlso File.Exists(AppGlobals.WorkFolder + "BakupLog.mdb"))
        Assert.AreNotEqual("", AppGlobals.DataAccess.CreateTable(), "dav013 は起動時に作られている")

        Dim file010 As OdbcRecordStore.FileRecord
        ' ClearRecord runs first so that fields the test leaves unset carry the values ClearRecord
        ' gives them rather than the structure's empty defaults.
        AppGlobals.RecordStore.ClearRecord(file010)
        file010.SiteName = "srv" : file010.Code = "0001" : file010.FullFileName = "C:\data\本.txt"
        ' A 400-character web name and a size of 123,456,789,012, far past the Int32 limit of
        ' 2,147,483,647, check that long text and large sizes come back unchanged.
        file010.WebFileName = New String("w"c, 400) : file010.FileSize = 123456789012D : file010.WorkFlag = 3 : file010.Lot = "250102030405"
        Assert.AreEqual(1, AppGlobals.RecordStore.Insert(file010))
        Dim read010 As OdbcRecordStore.FileRecord
        ' The row is read back through a second OdbcRecordStore on the same main connection, so
        ' the values come from the table and not from the object that wrote them. The key is
        ' server, code and full path.
        Assert.AreEqual(1, New OdbcRecordStore(AppGlobals.MainConnection).GetRecordByKey("srv", "0001", "C:\data\本.txt", read010))
        Assert.AreEqual({file010.WebFileName, "250102030405"}, {read010.WebFileName, read010.Lot})
        ' CDec gives both arrays the Decimal element type, so the work flag 3 is compared with 3D
        ' element by element.
        Assert.AreEqual({123456789012D, 3D}, {read010.FileSize, CDec(read010.WorkFlag)})

        Dim folder013 As OdbcDataAccess.Record
        AppGlobals.DataAccess.ClearRecord(folder013)
        folder013.SName = "srv" : folder013.PCode = "0001" : folder013.Folder = "C:\data\sub" : folder013.Parent = "C:\data" : folder013.DelFlag = "0"
        Assert.AreEqual(1, AppGlobals.DataAccess.InsertRecord(folder013))
        Dim read013 As OdbcDataAccess.Record
        ' The dav013 row is found the same way, by server, code and folder path, and its parent
        ' must come back as written.
        Assert.AreEqual(1, AppGlobals.DataAccess.GetRecordByKey("srv", "0001", "C:\data\sub", read013))
        Assert.AreEqual("C:\data", read013.Parent)

        Dim queued As String = TestHost.MakeFile("data\queued.txt", 10)
        ' Registering the file for server 0 queues it in dav011 of the log database. The row is
        ' then read back with a plain SQL filter on the code.
        Assert.AreEqual(1, FileUploader.RegisterUploadFile(0, "http://dav.example.com/", queued))
        Dim read011 As OdbcRecordGateway.DataRecord
        Assert.AreEqual(1, New OdbcRecordGateway(AppGlobals.LogConnection).LoadBySql("select * from dav011 where p_code = '0001'", read011))
        ' The expected flag 7 is what a file registered this way is stored with. The full path is
        ' kept as given.
        Assert.AreEqual({queued, "7"}, {read011.FullFileName, CStr(read011.FileFolderFlag)})

        Dim sent As String = TestHost.MakeFile("data\sent.txt", 1536)
        WriteLog(sent, 1, 2, 2500, 2048000, "1500")
        Dim read012 As OdbcTableAccess.StoredRecord
        Assert.AreEqual(1, AppGlobals.LogStore.GetRecordBySql("select * from dav012", read012))
        ' Each expected value follows from WriteLog's inputs: work type 1 shows as 送, status 2
        ' shows as ○, the folder is dropped from the file name, and the lot is the ReservedText2
        ' value.
        Assert.AreEqual({"送", "○", "sent.txt", "250102030405", "1500"}, {read012.WkDevStr, read012.Results, read012.FileName, read012.Lot, read012.Yo01})
        ' The file size of 1536 is the length of the file that was made. The sent size and the
        ' time are stored exactly as passed.
        Assert.AreEqual({1536D, 2048000D, 2500D}, {read012.FileSize, read012.SendSize, CDec(read012.TimeRequired)})
    End Sub

    ' 送受信ログの SQL（DavLogUtil の組立て、ログ表示画面の一覧・集計）が計算列を返す
    <Test>
    Public Sub TransferLogQueriesReturnTheirComputedColumns()
        Dim sent As String = TestHost.MakeFile("data\sent.txt", 1536)
        WriteLog(sent, 1, 2, 2500, 2048000, "1500")
        ' The second row has a time of 0 ms and a yo01 value that is not a plain number, so the
        ' queries must handle both.
        WriteLog(TestHost.MakeFile("data\other.txt", 100), 1, 2, 0, 2048000, "2500ms")

        Dim table As DataTable = Nothing
        ' BuildLogSelectQuery(1) runs through the same loader the screens use, and both rows must
        ' come back.
        Assert.AreEqual(2, New GridLoader().DBデータセット取得(AppGlobals.LogConnection, TransferLogQueries.BuildLogSelectQuery(1), table))
        Dim row As DataRow = table.Select("ファイル名 = 'sent.txt'")(0)
        ' Worked values for sent.txt: 2,500 ms shows as 2 seconds, 1,536 bytes as 2 KB, and
        ' 2,048,000 bytes as 2,000 KB sent. The speed of 2,000 / 2.5 = 800 uses the exact time,
        ' not the rounded 2 seconds, which would give 1,000.
        Assert.AreEqual({2L, 2L, 2000L, 800L}, {CLng(row("秒__L")), CLng(row("サイズ__C")), CLng(row("送受信S__C")), CLng(row("速度__C"))})
        ' With a time of 0 the speed column gives 0 instead of a division error.
        Assert.AreEqual(0L, CLng(table.Select("ファイル名 = 'other.txt'")(0)("速度__C")))

        ' ログ表示画面（MainForm の「ログ表示」と同じ開き方）：一覧と集計
        Dim viewer As New OdbcLogViewerForm
        viewer.Connection = AppGlobals.LogConnection
        Dim logRows, sumRows As List(Of Object()), logColumns As String() = Nothing, sumColumns As String() = Nothing
        Using New DialogAnswerer(DialogResult.OK, Sub(shown)
                                                      logColumns = ColumnNames(viewer.LogGrid) : logRows = GridRows(viewer.LogGrid)
                                                      viewer.DisplayTypeComboBox.SelectedIndex = 1
                                                      sumColumns = ColumnNames(viewer.LogGrid) : sumRows = GridRows(viewer.LogGrid)
                                                      shown.Close()
                                                  End Sub)
            viewer.ShowDialog()
        End Using
        ' Cells are looked up by bound column name, so the check holds whatever order the grid
        ' gives its columns.
        Dim sentRow As Object() = logRows.First(Function(r) CStr(r(Array.IndexOf(logColumns, "ファイル名"))) = "sent.txt")
        Assert.AreEqual({2L, 2L, 2000L, 800L}, {"秒", "サイズ", "送受信S", "速度"}.Select(Function(c) CLng(sentRow(Array.IndexOf(logColumns, c)))).ToArray)
        Assert.AreEqual(1, sumRows.Count)
        ' The single lot gives one summary row. The lot 250102030405 is shown as a date and time,
        ' the count is 2, the sent total is 2 × 2,048,000 = 4,096,000, and the size total is 1,536
        ' + 100 = 1,636, all formatted with separators.
        Assert.AreEqual({"25/01/02 03:04:05", "srv", "送", "○", "2", "4,096,000", "1,636", "4,000"}, sumRows(0).Select(Function(v) CStr(v)).ToArray)
        Assert.AreEqual("_lot", sumColumns(0))
    End Sub

    ' 終了時の最適化（JetDbCompactor）と AccessDbCompactor：行は残り、元のファイルは世代名で残る
    <Test>
    Public Sub CompactionKeepsTheRows()
        WriteLog(TestHost.MakeFile("data\sent.txt", 1536), 1, 2, 2500, 2048000, "1500")
        Dim file010 As OdbcRecordStore.FileRecord
        AppGlobals.RecordStore.ClearRecord(file010)
        file010.SiteName = "srv" : file010.Code = "0001" : file010.FullFileName = "C:\data\a.txt"
        Assert.AreEqual(1, AppGlobals.RecordStore.Insert(file010))
        Dim logDb As String = AppGlobals.WorkFolder + "BakupLog.mdb", mainDb As String = AppGlobals.WorkFolder + "Fonline.mdb"
        Dim errorText As Object = ""
        ' errorText becomes the assertion message, so a result other than 1 shows the compactor's
        ' reason.
        Assert.AreEqual(1, JetDbCompactor.CompactMdbFile(logDb, AppGlobals.LogDbPassword, 3, errorText), CStr(errorText))
        Assert.AreEqual(1, AccessDbCompactor.CompactAccessDb(mainDb, AppGlobals.MainDbPassword, 3, errorText), CStr(errorText))
        Assert.IsTrue(File.Exists(AppGlobals.WorkFolder + "BakupLog_001.mdb") AndAlso File.Exists(AppGlobals.WorkFolder + "Fonline_001.mdb"))

        Dim runner As New DbCommandRunner, compacted As OdbcConnection = Nothing
        ' Each compacted file is reopened under its original name, with its password, through the
        ' program's own connection builder, and its surviving rows are counted.
        Assert.AreEqual(1, runner.OpenConnection(compacted, runner.BuildConnectionString(logDb, AppGlobals.LogDbPassword), ""))
        Assert.AreEqual(1, TestHost.RowCount(compacted, "select count(*) from dav012 where filename = 'sent.txt'"))
        runner.CloseConnection(compacted)
        Assert.AreEqual(1, runner.OpenConnection(compacted, runner.BuildConnectionString(mainDb, AppGlobals.MainDbPassword), ""))
        Assert.AreEqual(1, TestHost.RowCount(compacted, "select count(*) from dav010 where fullfname = 'C:\data\a.txt'"))
        Assert.AreEqual(2, TestHost.RowCount(compacted, "select count(*) from sqlite_master where name in ('dav010', 'dav013')"))
        runner.CloseConnection(compacted)
    End Sub

    ' DavLogUtil.InsertTransferLog で 1 行書く（送受信の処理と同じく、サーバ・ロットは Ini.Settings の作業値から）
    Private Shared Sub WriteLog(ByVal fullPath As String, ByVal workType As Integer, ByVal status As Integer, ByVal milliseconds As Integer, ByVal sentBytes As Long, ByVal yo01 As String)
        ' These working values stay set after the call, so anything later in the same test sees
        ' server srv, lot 250102030405, code 0001 and this work type.
        With StartupModule.Ini.Settings
            .ReservedText1 = "srv" : .ReservedText2 = "250102030405" : .ReservedText3 = "0001" : .ReservedNumber1 = workType
        End With
        Assert.AreEqual(1, TransferLogQueries.InsertTransferLog(status, fullPath, milliseconds, sentBytes, "", yo01))
    End Sub

    Private Shared Function ColumnNames(ByVal grid As DataGridView) As String()
        ' DataPropertyName is the bound field name, so it matches the query's column names, such
        ' as ファイル名, whatever the header text is.
        Return grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName).ToArray
    End Function

    Private Shared Function GridRows(ByVal grid As DataGridView) As List(Of Object())
        ' Cells are taken in column index order, the same order ColumnNames returns, so an index
        ' found in one applies to the other.
        Return grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value).ToArray).ToList
    End Function

End Class
