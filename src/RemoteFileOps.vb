' Fetches, lists and deletes backed-up files on the configured WebDAV servers, tying each server
' action to the dav010 file records and the transfer log. The remote folder comes from the
' server's BackupSuffix plus the client-normalised local directory. ListRemoteFiles reads the
' number after _b in a matching name as that file's version. The two delete methods look up the
' dav010 record before contacting the server. When sik is set, each one repeats itself once for
' every other server.
Imports System.IO

''' <summary>
''' Server-side helpers. Each call builds a new client for server index Si in
''' AppGlobals.WebClient, replacing the one any earlier call left there.
''' </summary>
Module RemoteFileOps
  '############################################################################################################################################################
  '#
  '# update_2009_03

#Region "const"
  Public Const PrimaryMode As Integer = 1
  Public Const SecondaryMode As Integer = 2
#End Region

#Region "Structure"

  '----------------------------------------------------
  '   サーバ上のファイル情報
  '----------------------------------------------------

  Public Structure RemoteFileInfo
    ''' <summary>
    ''' One entry per distinct version found by ListRemoteFiles. FileName and FolderPath repeat the
    ''' requested name and path, and ModifiedText is the entry's time as yy/MM/dd HH:mm:ss.
    ''' </summary>
    Public VersionNumber As Integer
    Public ModifiedText As String
    Public FileName As String
    Public FolderPath As String
  End Structure


#End Region
#Region "Declare"
  Private stringTool As New BackupSettings
  Private fileTool As New FileCollector
  Private pathTool As PathBuilder = New PathBuilder

#End Region
#Region "Fonline共用メソッド　****************************************************************************************************************"
  '----------------------------------------------------
  '   サーバからファイルを取得する
  '----------------------------------------------------
  Public Function UploadSingleFile(ByVal kind As Integer, ByVal Si As Integer, ByVal remotePath As String, ByVal localPath As String, Optional ByVal transferOption As Integer = 0, Optional ByRef err_msg As Object = Nothing, Optional ByRef lab As Windows.Forms.Label = Nothing) As Integer

    AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Si), "", "", "", False)
    WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
    AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

    Dim num As Integer
    Dim fileName As String
    ' The directory part becomes the remote folder, while the bare file name is passed on
    ' separately.
    Dim dirName As String = Path.GetDirectoryName(remotePath)
    fileName = Path.GetFileName(remotePath)
    ' Joining with "/" on both sides doubles separators when BackupSuffix is empty or has its own
    ' slashes. The result goes through CollapseSeparators with "/".
    Dim folder As String = pathTool.CollapseSeparators("/" + StartupModule.Ini.Settings.Servers(Si).BackupSuffix.Trim + "/" + AppGlobals.WebClient.NormalizePath(dirName), "/")

    num = 0
    ' DownloadFile gets the folder, local path, name, WorkFolder and transferOption. Any result of
    ' 0 or more counts as success.
    num = StorageSync.DownloadFile(Si, folder, localPath, fileName, AppGlobals.WorkFolder, transferOption, err_msg, lab)
    If num >= 0 Then
      ' Both outcomes are logged with logKind 0, so they go to DownloadLogFile. Success is logged
      ' with status 1 whatever positive or zero value num held.
      FileTransferModule.WriteLogEntry(1, StartupModule.Ini.Settings.Servers(Si).BasePath, fileName, 0)
      Return num
    End If

    ' On failure the error text follows the file name in the display column, and status -1 raises
    ' ErrorCount.
    FileTransferModule.WriteLogEntry(-1, StartupModule.Ini.Settings.Servers(Si).BasePath, CStr(fileName + "    " & err_msg), 0)
    Return num

  End Function

  '----------------------------------------------------
  '   サーバ上のファイルの版の一覧を取得する
  '   戻り値  版番号順の一覧、取得失敗時はNothing
  '----------------------------------------------------
  Public Function ListRemoteFiles(ByVal Si As Integer, ByVal remotePath As String, Optional ByRef lab As Windows.Forms.Label = Nothing) As RemoteFileInfo()

    AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Si), "", "", "", False)
    WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
    AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

    Dim fileList() As RemoteFileInfo
    Dim count As Integer
    Dim num As Integer
    Dim fileName As String
    Dim entries() As WebDavClient.RemoteEntry
    Dim dirName As String = Path.GetDirectoryName(remotePath)
    fileName = Path.GetFileName(remotePath)
    Dim folder As String = pathTool.CollapseSeparators("/" + StartupModule.Ini.Settings.Servers(Si).BackupSuffix.Trim + "/" + AppGlobals.WebClient.NormalizePath(dirName), "/")

    num = 0
    entries = New WebDavClient.RemoteEntry() {}
    ' A negative result shows the status code and error text and returns Nothing, which callers
    ' have to check for.
    num = AppGlobals.WebClient.FetchEntries(folder, entries, lab, False)

    Dim ext As String
    Dim i As Integer
    Dim pos As Integer
    Dim verPos As Integer
    Dim found As Boolean
    Dim version As Integer
    Dim j As Integer

    If num < 0 Then
      MessageBox.Show("ファイルリストの取得に失敗しました。" + vbCrLf + remotePath + vbCrLf + CStr(CInt(AppGlobals.WebClient.StatusCode)) + vbCrLf + AppGlobals.WebClient.LastErrorMessage + vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return Nothing
    End If

    count = 0
    fileList = New RemoteFileInfo() {}
    ext = ""
    ' The mode's extension is added to the name so that only files packed under the current
    ' ArchiveMode match. For example, report.doc in mode 1 matches entries starting with
    ' report.doc.Fx.
    ext = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)

    For i = 0 To entries.Length - 1
      If entries(i).Kind = 1 Then
        ' pos must be 0, meaning the entry name starts with the name plus extension, compared
        ' after lower-casing.
        pos = entries(i).Name.ToLower.IndexOf((fileName + ext).Trim.ToLower)
        If pos = 0 Then
          verPos = entries(i).Name.LastIndexOf("_b")
          ' Entries without _b are skipped. The version is what Val reads after _b, so
          ' report.doc.Fx_b12 gives 12 and text with no digits gives 0.
          If verPos >= 0 Then
            version = CInt(Val(stringTool.TextAfter(entries(i).Name, "_b")))
            found = False
            ' A version already collected is skipped, so when several entries share a number, only
            ' the first one's time is kept.
            For j = 0 To fileList.Length - 1
              If fileList(j).VersionNumber = version Then
                found = True
                Exit For
              End If
            Next
            If Not found Then
              ' ReDim Preserve grows the array by one for each new version, and count is always
              ' the next free index.
              ReDim Preserve fileList(count)
              fileList(count).VersionNumber = version
              fileList(count).ModifiedText = entries(i).ModifiedAt.ToString("yy/MM/dd HH:mm:ss")
              fileList(count).FileName = fileName
              fileList(count).FolderPath = remotePath
              count += 1
            End If
          End If
        End If
      End If
    Next

    ' Sorted by ascending version. A listing with no matches returns an empty array, not Nothing.
    Array.Sort(fileList, Function(x As RemoteFileInfo, y As RemoteFileInfo) x.VersionNumber.CompareTo(y.VersionNumber))
    Return fileList

  End Function

  '----------------------------------------------------
  '   指定されたファイルをサーバとdav010から削除する
  '   戻り値  0:レコードがなかった、1:削除した、-1:Error
  '----------------------------------------------------
  Public Function DeleteOneFile(ByVal Si As Integer, ByVal F_name As String, Optional ByVal sik As Boolean = False, Optional ByRef err_msg As Object = Nothing, Optional ByRef lab As Windows.Forms.Label = Nothing) As Integer

    ' A server with no BasePath is treated as holding nothing and returns 0 without touching the
    ' database.
    If StartupModule.Ini.Settings.Servers(Si).BasePath.Trim = "" Then
      Return 0
    End If

    '***********************************
    '   dav010 Select
    '***********************************
    Dim store As OdbcRecordStore = New OdbcRecordStore(AppGlobals.MainConnection)
    Dim rec As OdbcRecordStore.FileRecord

    Dim kekka As String = ""
    Dim num As Integer
    Dim file_size As Long
    Dim err_m As String = ""

    num = 0
    Dim time As Integer
    Dim file_para As String = pathTool.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Si).BasePath)

    ' The record is found by the server key of BasePath, the code 0001 and the lower-cased,
    ' trimmed file name.
    num = store.GetRecordByKey(file_para, "0001", F_name.ToLower.Trim, rec)

    ' 0 means no record. Any text already in err_msg is appended to the message, which is then
    ' logged and either handed back through err_msg when the caller passed one or shown in a
    ' dialog.
    If num = 0 Then
      err_m = "削除処理エラー(dav010) 該当するファイルは、DBにありませんでした。" + vbCrLf
      err_m += "Server=" + StartupModule.Ini.Settings.Servers(Si).BasePath + vbCrLf
      err_m += F_name + vbCrLf
      err_m = CStr(err_m & err_msg)

      StartupModule.Log.Write(2, "Delete_OneFile Error" + vbCrLf + err_m, "")
      If Not IsNothing(err_msg) Then
        err_msg = err_m
      Else
        MessageBox.Show(err_m, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      store.Dispose(False)
      Return 0
    End If

    ' A negative lookup result is a read error and returns -1 after the same reporting.
    If num < 0 Then
      err_m = "削除処理エラー dav010読込エラー" + vbCrLf
      err_m += "Server=" + StartupModule.Ini.Settings.Servers(Si).BasePath + vbCrLf
      err_m += F_name + vbCrLf
      err_m = CStr(err_m & err_msg)
      StartupModule.Log.Write(2, "Delete_OneFile Error" + vbCrLf + err_m, "")
      If Not IsNothing(err_msg) Then
        err_msg = err_m
      Else
        MessageBox.Show(err_m, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      store.Dispose(False)
      Return -1
    End If

    '***********************************
    '   サーバ上の対象ファイルの削除
    '***********************************
    AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Si), "", "", "", False)
    WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

    AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

    ' Elapsed milliseconds are measured around the server delete only and go into the transfer log
    ' with size 0.
    Dim start_t As Integer = Environment.TickCount And Integer.MaxValue

    num = AppGlobals.WebClient.DeleteSplitParts(rec.WebFileName, lab, True)
    time = (Environment.TickCount And Integer.MaxValue) - start_t
    file_size = 0
    ' Both 0 (nothing on the server) and -1 count as failure, so the dav010 row is kept.
    If num < 1 Then
      '0:fileがない、１:削除した、-1:Error
      err_m = "削除処理エラー" + "  " + "Server=" + StartupModule.Ini.Settings.Servers(Si).BasePath + vbCrLf
      err_m += F_name + vbCrLf

      StartupModule.Log.Write(2, "Delete_OneFile Error" + vbCrLf + err_m, "")
      If Not IsNothing(err_msg) Then
        err_msg = err_m
      Else
        MessageBox.Show(err_m, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If

      '試行ログファイル書込み
      num = TransferLogQueries.InsertTransferLog(-1, rec.FullFileName, time, file_size, err_m, "")
      store.Dispose(False)
      Return -1
    End If

    '試行ログファイル書込み
    num = TransferLogQueries.InsertTransferLog(2, rec.FullFileName, time, file_size, "", "")

    '******************************
    '    dav010　update処理
    '******************************
    Dim del_Time As String = DateTime.Now.ToString("yyMMddHHmmss")

    ' A failure here is reported but does not change the result: the method goes on to the other
    ' servers and returns 1.
    num = store.DeleteRecord(rec, True)

    If num < 0 Then
      err_m = "Delete_OneFile ClsODBC_dav010.データリーダ アップデートに失敗した。" + vbCrLf
      err_m += "ファイル名=" + store.CurrentRecord.FullFileName
      StartupModule.Log.Write(2, "Delete_OneFile Error" + vbCrLf + err_m, "")
      If Not IsNothing(err_msg) Then
        err_msg = err_m
      Else
        MessageBox.Show(err_m, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If

    End If
    store.Dispose(False)

    '------------------------------------------------------------------------------
    '   複数サーバ削除時
    '------------------------------------------------------------------------------
    If sik = True Then
      For t As Integer = 0 To AppGlobals.ServerCount - 1
        If t <> Si Then
          num = DeleteOneFile(t, F_name, False, err_msg, lab)
        End If
      Next
    End If

    Return 1

  End Function

  '----------------------------------------------------
  '   指定されたファイルをdav010で論理削除する（サーバには過去履歴として残す）
  '   戻り値  0:レコードがなかった、1:削除した、-1:Error
  '----------------------------------------------------
  Public Function w_FileDelete(ByVal Si As Integer, ByVal F_name As String, Optional ByVal sik As Boolean = False, Optional ByRef err_msg As Object = Nothing, Optional ByRef lab As Windows.Forms.Label = Nothing) As Integer

    ' Same early 0 as DeleteOneFile for a server without BasePath.
    If StartupModule.Ini.Settings.Servers(Si).BasePath.Trim = "" Then
      Return 0
    End If

    Dim store As OdbcRecordStore = New OdbcRecordStore(AppGlobals.MainConnection)
    Dim rec As OdbcRecordStore.FileRecord = Nothing
    Dim err_m As String = ""
    Dim num As Integer
    ' Taken once, so the record's Lot and its history entry carry the same stamp.
    Dim lot As String = stringTool.bmfGetTimeStamp()

    num = store.GetRecordByKey(pathTool.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Si).BasePath), "0001", F_name.ToLower.Trim, rec)
    ' Not found and read error share one message here, and Math.Sign maps them to 0 and -1.
    If num <= 0 Then
      err_m = "論理削除エラー(dav010) 該当するファイルは、DBにありませんでした。" + vbCrLf
      err_m += "Server=" + StartupModule.Ini.Settings.Servers(Si).BasePath + vbCrLf
      err_m += F_name + vbCrLf
      ReportDeleteError(err_m, err_msg)
      store.Dispose(False)
      Return Math.Sign(num)
    End If

    '***********************************
    '   サーバ上のファイルは、過去履歴へ繰り下げて残す
    '***********************************
    AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Si), "", "", "", False)
    WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
    AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

    Dim start_t As Integer = Environment.TickCount And Integer.MaxValue
    ' The record's WebFileName and the server's RetryCount are passed. A negative result stops
    ' before the record is changed and logs the client's LastErrorMessage.
    num = AppGlobals.WebClient.UploadSplitFile(rec.WebFileName, StartupModule.Ini.Settings.Servers(Si).RetryCount, Nothing)
    Dim time As Integer = (Environment.TickCount And Integer.MaxValue) - start_t
    If num < 0 Then
      err_m = "論理削除エラー" + "  " + "Server=" + StartupModule.Ini.Settings.Servers(Si).BasePath + vbCrLf
      err_m += F_name + vbCrLf + AppGlobals.WebClient.LastErrorMessage
      ReportDeleteError(err_m, err_msg)
      num = TransferLogQueries.InsertTransferLog(-1, rec.FullFileName, time, 0, "ファイル削除失敗   " & AppGlobals.WebClient.LastErrorMessage, "")
      store.Dispose(False)
      Return -1
    End If
    num = TransferLogQueries.InsertTransferLog(2, rec.FullFileName, time, 0, "", "")

    '******************************
    '    dav010　論理削除としてレコードを更新
    '******************************
    rec.WorkNo = 0
    rec.WorkFlag = 2
    rec.FileUpdated = ""
    rec.FileSize = 0
    rec.WebSize = 0
    rec.Lot = lot
    rec.ClientName = Environment.MachineName
    rec.History &= "D" & lot & ","
    rec.ErrorMessage = ""
    rec.IsEnabled = "0"
    num = store.UpdateRecord(rec)
    store.Dispose(False)
    ' Unlike DeleteOneFile, a failed update returns -1 and skips the other servers.
    If num < 0 Then
      err_m = "w_FileDelete ClsODBC_dav010.データリーダ アップデートに失敗した。" + vbCrLf
      err_m += "ファイル名=" + rec.FullFileName
      ReportDeleteError(err_m, err_msg)
      Return -1
    End If

    '------------------------------------------------------------------------------
    '   複数サーバ削除時
    '------------------------------------------------------------------------------
    If sik = True Then
      ' Same one-level fan-out as DeleteOneFile, with sik False on each recursive call.
      For t As Integer = 0 To AppGlobals.ServerCount - 1
        If t <> Si Then
          num = w_FileDelete(t, F_name, False, err_msg, lab)
        End If
      Next
    End If

    Return 1

  End Function

  '   w_FileDelete のエラー：ログに書き、呼出し元が err_msg を渡していればそこへ、なければ画面に出す
  Private Sub ReportDeleteError(ByVal err_m As String, ByRef err_msg As Object)
    ' Logged at level 2. Any non-Nothing err_msg, even an empty string, stops the dialog, and its
    ' earlier content is replaced rather than appended to.
    StartupModule.Log.Write(2, "w_FileDelete Error" + vbCrLf + err_m, "")
    If Not IsNothing(err_msg) Then
      err_msg = err_m
    Else
      MessageBox.Show(err_m, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End If
  End Sub
#End Region
End Module
