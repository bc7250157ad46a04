' Uploads up to three Access databases and up to three SQL Server backup files to the WebDAV
' server chosen by FuncNo, and records each successful upload in dav010. Each batch function
' creates the shared AppGlobals.WebClient and makes sure the root folder exists. It then calls the
' per-file function for each configured setting; the per-file functions and AccessUploadError read
' that client directly. A per-file upload prepares a local copy and packs it through
' FileTransferModule.UploadFile, which its messages call compression and encryption. It then sends
' the archive in parts, writes a transfer log row and inserts or updates the dav010 row. Errors go
' into LocalBackUp_Body when the caller passes one and otherwise to a dialog; a stop request ends
' a batch with -99999.
Option Strict Off
Option Explicit On

Imports System.IO

Friend Module AccessBackup

    ''' <summary>
    ''' Module-private helpers: ObjFileTime is used here only to set progress labels, ObjCONV for
    ''' local paths, deletes and file sizes, and ObjDAVUnit for web paths and the dav010 server key.
    ''' </summary>
    Private ObjFileTime As New BackupSettings
    Private ObjCONV As New FileCollector

    Private ObjDB2 As New DbCommandRunner
    Private ObjDAVUnit As New PathBuilder

    ''' <summary>
    ''' Returns the number of Access settings uploaded, -1 when the root folder cannot be made, and
    ''' -99999 when a stop is requested before a setting. TotalCopyCnt and TotalSendPacketCnt are
    ''' added to, while TotalSendByteCnt and ErrorCnt are overwritten at the end. add becomes the
    ''' client's ShowProgress.
    ''' </summary>
    Public Function UploadAccessBackups(ByVal FuncNo As Integer, ByRef TotalSendByteCnt As Long, ByRef TotalCopyCnt As Long, ByRef TotalSendPacketCnt As Integer, ByRef ErrorCnt As Integer, ByRef LocalBackUp_Body As Object, Optional ByRef Labelfile As System.Windows.Forms.Label = Nothing, Optional ByRef LabelWebPath As System.Windows.Forms.Label = Nothing, Optional ByRef add As Boolean = True) As Integer
        ' With no BasePath the function exits with its default 0, before any client is created or
        ' any counter is touched.
        If StartupModule.Ini.Settings.Servers(FuncNo).BasePath.Trim = "" Then
            Exit Function
        End If
        Dim rtn As Integer = 0
        Dim iCount As Integer
        Dim WebPath As String = ""
        iCount = 0

        'クラス変数の初期化
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(FuncNo), "", "", "", False)
        'パスコードの設定
        Call WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        ' The client is kept in AppGlobals.WebClient because UploadAccessFile and
        ' AccessUploadError use it without a parameter, so it must stay set until the totals are
        ' read below.
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = add

        Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：Access フォルダ作成中。。。")

        Call ObjFileTime.SetLabelText(LabelWebPath, "")

        ' Root folder of the batch, "/<BackupSuffix>/^~!ac" after CollapseSeparators;
        ' UploadAccessFile puts each setting in a numbered subfolder of it, so setting 2 goes
        ' under ".../^~!ac/2".
        WebPath = ObjDAVUnit.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(FuncNo).BackupSuffix.Trim() & "/^~!ac", "/")
        rtn = AppGlobals.WebClient.CheckPathExists(WebPath, Nothing, True, False)

        ' Only a negative result aborts. ErrorCnt is the client's count plus one for this failure,
        ' because the copy from ErrorCount at the end is skipped on this path. The dialog is shown
        ' here even when LocalBackUp_Body was passed.
        If rtn < 0 Then
            StartupModule.Log.Write(3, "Accessバックアップ  転送先フォルダ作成 失敗", "")
            StartupModule.Log.WriteDetail(CStr(LocalBackUp_Body))
            StartupModule.Log.WriteEnd()
            System.Windows.Forms.MessageBox.Show("アップロード先 フォルダ作成失敗" & vbCrLf & vbCrLf & AppGlobals.WebClient.LastErrorMessage & vbCrLf, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ErrorCnt = AppGlobals.WebClient.ErrorCount + 1
            AppGlobals.WebClient = Nothing
            Return -1
        End If

        ' Each setting is skipped when its path is blank, leaving the counters alone. The stop
        ' check runs before each upload, so a stop requested during one file takes effect before
        ' the next and returns at once, skipping the label clearing and total assignments at the
        ' end.
        If StartupModule.Ini.Settings.AccessDb1.Trim <> "" Then
            If FileTransferModule.IsUpDnStopEnabled() = True Then Return -99999
            Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：Access 設定１ アップロード中。。")
            rtn = UploadAccessFile(FuncNo, 1, WebPath, StartupModule.Ini.Settings.AccessDb1.Trim, StartupModule.Ini.Settings.AccessPassword1, LocalBackUp_Body, LabelWebPath)
            If rtn >= 0 Then
                iCount = iCount + 1
                TotalSendPacketCnt = TotalSendPacketCnt + 1
                ' TotalCopyCnt grows by the size of the original Access file, not the archive that
                ' was sent; sent bytes come from the client's BytesUploaded.
                TotalCopyCnt = TotalCopyCnt + ObjCONV.GetFileSize(StartupModule.Ini.Settings.AccessDb1)
            End If
        End If

        If StartupModule.Ini.Settings.AccessDb2.Trim <> "" Then
            If FileTransferModule.IsUpDnStopEnabled() = True Then Return -99999
            Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：Access 設定２ アップロード中。。")
            rtn = UploadAccessFile(FuncNo, 2, WebPath, StartupModule.Ini.Settings.AccessDb2.Trim, StartupModule.Ini.Settings.AccessPassword2, LocalBackUp_Body, LabelWebPath)
            If rtn >= 0 Then
                iCount = iCount + 1
                TotalSendPacketCnt = TotalSendPacketCnt + 1
                TotalCopyCnt = TotalCopyCnt + ObjCONV.GetFileSize(StartupModule.Ini.Settings.AccessDb2)
            End If
        End If

        If StartupModule.Ini.Settings.AccessDb3.Trim <> "" Then
            If FileTransferModule.IsUpDnStopEnabled() = True Then Return -99999
            Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：Access 設定３ アップロード中。。")
            rtn = UploadAccessFile(FuncNo, 3, WebPath, StartupModule.Ini.Settings.AccessDb3.Trim, StartupModule.Ini.Settings.AccessPassword3, LocalBackUp_Body, LabelWebPath)
            If rtn >= 0 Then
                iCount = iCount + 1
                TotalSendPacketCnt = TotalSendPacketCnt + 1
                TotalCopyCnt = TotalCopyCnt + ObjCONV.GetFileSize(StartupModule.Ini.Settings.AccessDb3)
            End If
        End If
        Call ObjFileTime.SetLabelText(Labelfile, "")
        Call ObjFileTime.SetLabelText(LabelWebPath, "")

        ' Replaced rather than added to, with the client's running totals for this batch only, so
        ' a caller that wants totals across several calls must sum them itself.
        TotalSendByteCnt = AppGlobals.WebClient.BytesUploaded
        ErrorCnt = AppGlobals.WebClient.ErrorCount
        AppGlobals.WebClient = Nothing
        ' UploadAccessFile only returns 1 or -1, so this counts the settings that succeeded.
        UploadAccessBackups = iCount
    End Function

    '   Access DB ファイル１つをバックアップする（Access 設定１～３、Fonline.mdb）
    '   DB を BkOnTmp に最適化コピーし、圧縮・暗号化して Local_DataBase_Dir/AppCode/ にアップロードする。
    '   dav012 に転送ログ、dav010 に p_code "0101"・fullfname "\\~!ac\AppCode\ファイル名" の行を書く。
    '   AppGlobals.WebClient を使う（呼出し側で作成済み）。
    '   戻り値  1 = 成功、-1 = エラー（LocalBackUp_Body が Nothing でなければ、そこにエラー内容）
    Public Function UploadAccessFile(ByVal FuncNo As Integer, ByVal AppCode As Integer, ByVal Local_DataBase_Dir As String, ByVal AccFileName As String, ByVal AccPassword As String, Optional ByRef LocalBackUp_Body As Object = Nothing, Optional ByRef Labelfile As System.Windows.Forms.Label = Nothing) As Integer
        ' For AccFileName "D:\db\Sales.MDB" and AppCode 1: FileName is "Sales.MDB", the temp copy
        ' is TempFolder\Sales.MDB, and WebPath is Local_DataBase_Dir & "/1/sales.mdb" plus
        ' extName. The web name is lowercased while the local copy keeps its case.
        Dim FileName As String = Path.GetFileName(AccFileName.Trim())
        Dim LocalFName As String = ObjCONV.NormalizePath(AppGlobals.TempFolder & "\" & FileName)
        Dim extName As String = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)
        Dim Local_ZipName As String = LocalFName & extName
        Dim WebDir As String = ObjDAVUnit.CollapseSeparators(Local_DataBase_Dir & "/" & AppCode.ToString(), "/")
        Dim WebPath As String = ObjDAVUnit.CollapseSeparators(WebDir & "/" & FileName.ToLower() & extName, "/")
        ' The mask clears the sign bit so the tick stays in 0..2147483647; a TickCount of -5
        ' becomes 2147483643. This start tick covers the whole method, so ElapsedTime and the
        ' final log include compaction and compression as well as the send.
        Dim StartTime As Integer = System.Environment.TickCount And &H7FFFFFFF
        Dim ElapsedTime As Integer
        Dim SendBytes As Long
        Dim rtn As Integer

        StartupModule.Log.WriteSeparator("=")
        StartupModule.Log.Write(0, "Access Up開始 " & AccFileName, "")

        ' Like every failure handled by AccessUploadError here, this adds one to the client's
        ' error count and writes a failure row for AccFileName to the transfer log.
        If Not File.Exists(AccFileName) Then
            Return AccessUploadError("Accessファイルが、存在しません。" & vbCrLf & "ファイル名=" & AccFileName, AccFileName, LocalBackUp_Body, Labelfile)
        End If

        '使用中の DB でも壊れたコピーを送らないよう、最適化したコピーを送る
        Call ObjFileTime.SetLabelText(Labelfile, "File=" & FileName & "  最適化コピー 中。。")
        ' Leftovers from an earlier run are removed first, so neither the compaction nor the
        ' packing step finds an old output in place.
        Call ObjCONV.DeleteFile(LocalFName, 3)
        Call ObjCONV.DeleteFile(Local_ZipName, 3)
        ' A result below 1 is a failure, so 0 fails as well as negative values.
        If AccessDbCompactor.CompactAccessDbWithPassword(AccFileName, LocalFName, AccPassword) < 1 Then
            Return AccessUploadError("Accessファイルの最適化コピーに失敗" & vbCrLf & "ファイル名=" & AccFileName, AccFileName, LocalBackUp_Body, Labelfile)
        End If

        Call ObjFileTime.SetLabelText(Labelfile, "File=" & FileName & "  ファイル圧縮 中。。")
        ' LocalBackUp_Body is passed ByRef, so the message built from it shows whatever UploadFile
        ' left there.
        If FileTransferModule.UploadFile(LocalFName, Local_ZipName, LocalBackUp_Body, Labelfile) < 0 Then
            Return AccessUploadError("圧縮暗号化失敗    " & CStr(LocalBackUp_Body), AccFileName, LocalBackUp_Body, Labelfile)
        End If

        Call ObjFileTime.SetLabelText(Labelfile, "File=" & FileName & "  Web UpLoad 中。。")
        ' Only the root folder was ensured by UploadAccessBackups; the numbered folder for this
        ' setting is checked before each file.
        If AppGlobals.WebClient.CheckPathExists(WebDir, Nothing, False, True) < 0 Then
            Return AccessUploadError("転送先フォルダ作成 失敗   " & WebDir & vbCrLf & AppGlobals.WebClient.LastErrorMessage, AccFileName, LocalBackUp_Body, Labelfile)
        End If
        StartupModule.Log.WriteDetail("Local  =" & Local_ZipName)
        StartupModule.Log.WriteDetail("Logical=" & WebPath)
        rtn = AppGlobals.WebClient.UploadInParts(WebPath, Local_ZipName, StartupModule.Ini.Settings.Servers(FuncNo).RetryCount, LocalBackUp_Body)
        ' SendBytes is the archive size, read before the temp files are deleted just below.
        ElapsedTime = (System.Environment.TickCount And &H7FFFFFFF) - StartTime
        SendBytes = ObjCONV.GetFileSize(Local_ZipName)
        ' Both temp files are removed before the result is checked, so neither a failed nor a
        ' successful send leaves a local copy behind.
        Call ObjCONV.DeleteFile(LocalFName, 3)
        Call ObjCONV.DeleteFile(Local_ZipName, 3)
        ' The failure row carries the elapsed time and archive size of the attempt.
        If rtn < 0 Then
            'エラー件数は WebClient が数えている
            Return AccessUploadError("送信失敗   " & AppGlobals.WebClient.LastErrorMessage, AccFileName, LocalBackUp_Body, Labelfile, ElapsedTime, SendBytes, False)
        End If
        ' Status 2 marks the send as done and is written before dav010 is touched; the dav010
        ' failure paths below pass an empty LogFileName, so no failure row is added after this
        ' success row.
        rtn = TransferLogQueries.InsertTransferLog(2, AccFileName, ElapsedTime, SendBytes, "", "")

        'dav010 に登録（更新 wkfg 3、新規 wkfg 4）
        Dim dav010 As New OdbcRecordStore(AppGlobals.MainConnection)
        Dim SPara As OdbcRecordStore.FileRecord = Nothing
        ' The dav010 key is the server key from BasePath, code "0101" and the BuildAcPath of the
        ' lowercased name, so files differing only in case share one row.
        Dim sServer As String = ObjDAVUnit.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(FuncNo).BasePath)
        Dim sKey As String = FileTransferModule.BuildAcPath(AppCode, FileName.ToLower())
        Dim sNow As String = Now.ToString("yyMMddHHmmss")
        ' As used below, a negative result is a lookup failure, 0 means no row and a positive
        ' value means SPara holds the existing row.
        rtn = dav010.GetRecordByKey(sServer, "0101", sKey, SPara)
        If rtn < 0 Then
            dav010.Dispose(False)
            Return AccessUploadError("dav010の 検索に失敗した。" & vbCrLf & "WebServer=" & sServer & " ファイル名=" & AccFileName, "", LocalBackUp_Body, Labelfile)
        End If
        ' A new row gets its identity fields and empty extras; History starts empty so the prepend
        ' below yields just "I" plus the timestamp and a comma.
        If rtn = 0 Then
            dav010.ClearRecord(SPara)
            SPara.SiteName = sServer
            SPara.Code = "0101"
            SPara.FullFileName = sKey
            SPara.WebFileName = AppGlobals.WebClient.NormalizePath(WebPath)
            SPara.BaseFolder = System.IO.Path.GetDirectoryName(sKey)
            SPara.History = ""
            SPara.Extra01 = "" : SPara.Extra02 = "" : SPara.Extra03 = "" : SPara.Extra04 = ""
            SPara.Extra05 = "" : SPara.Extra06 = "" : SPara.Extra07 = "" : SPara.LockFlag = ""
        End If
        SPara.WorkNo = AppCode
        SPara.WorkFlag = If(rtn > 0, 3, 4)
        ' FileUpdated and Lot share the same 12-digit sNow; FileSize records the original Access
        ' file, and WebSize is set to 0.
        SPara.FileUpdated = sNow
        SPara.FileSize = ObjCONV.GetFileSize(AccFileName)
        SPara.WebSize = 0
        SPara.Lot = sNow
        SPara.ClientName = System.Environment.MachineName
        ' Newest entry first: an existing "U<t1>,I<t0>," becomes "U<t2>,U<t1>,I<t0>,", so History
        ' grows by one entry per upload.
        SPara.History = If(rtn > 0, "U", "I") & sNow & "," & SPara.History
        SPara.ErrorMessage = ""
        SPara.ReferenceUpdated = Now.ToString("yy/MM/dd HH:mm:ss")
        SPara.ReferenceWebDate = Now.ToString("yy/MM/dd HH:mm:ss")
        SPara.IsEnabled = "1"
        If rtn > 0 Then
            rtn = dav010.UpdateRecord(SPara)
        Else
            rtn = dav010.Insert(SPara)
            ' Only a successful insert registers the folder path; an update means the row already
            ' existed.
            If rtn >= 0 Then Call PathRegistry.RegisterFolderPath(SPara.SiteName, SPara.Code, SPara.FullFileName)
        End If
        ' Disposed before rtn is checked, so the store is released on both the failure and the
        ' success path.
        dav010.Dispose(False)
        If rtn < 0 Then
            Return AccessUploadError("dav010 の更新・挿入に失敗した。" & vbCrLf & "WebServer=" & sServer & " ファイル名=" & AccFileName, "", LocalBackUp_Body, Labelfile)
        End If

        StartupModule.Log.WriteLog(0, "UpLoad 成功 File=" & FileName & "  時間=" & ((System.Environment.TickCount And &H7FFFFFFF) - StartTime), "")
        Call ObjFileTime.SetLabelText(Labelfile, "")
        Return 1
    End Function

    '   UploadAccessFile のエラー処理：ログ、メッセージ、エラー件数、dav012（LogFileName が空なら書かない）
    Private Function AccessUploadError(ByVal ErrMessage As String, ByVal LogFileName As String, ByRef LocalBackUp_Body As Object, ByRef Labelfile As System.Windows.Forms.Label, Optional ByVal ElapsedTime As Integer = 0, Optional ByVal SendBytes As Long = 0, Optional ByVal CountError As Boolean = True) As Integer
        StartupModule.Log.WriteError(2, "BkUp_UpLoad_Access Error" & vbCrLf & ErrMessage, "")
        If Not IsNothing(LocalBackUp_Body) Then
            LocalBackUp_Body = ErrMessage
        Else
            MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        If CountError Then AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
        If LogFileName <> "" Then
            Call TransferLogQueries.InsertTransferLog(-1, LogFileName, ElapsedTime, SendBytes, ErrMessage, "")
        End If
        Call ObjFileTime.SetLabelText(Labelfile, "")
        Return -1
    End Function

End Module

Friend Module SqlServerBackup

    ''' <summary>
    ''' Same helper set as the Access module, held separately for this module.
    ''' </summary>
    Private ObjFileTime As New BackupSettings
    Private ObjCONV As New FileCollector

    Private ObjDB2 As New DbCommandRunner
    Private ObjDAVUnit As New PathBuilder

    '   SQL Server バックアップ（設定１～３）：バッチでバックアップファイルを作り、/DAV_BaseFolder/^~!db/番号/ にアップロードする。
    '   戻り値  アップロードした件数、-1 = フォルダ作成失敗、-99999 = 中断
    Public Function UploadSqlBackups(ByVal FuncNo As Integer, ByRef TotalSendByteCnt As Long, ByRef TotalCopyCnt As Long, ByRef TotalSendPacketCnt As Integer, ByRef ErrorCnt As Integer, ByRef LocalBackUp_Body As Object, Optional ByRef Labelfile As System.Windows.Forms.Label = Nothing, Optional ByRef LabelWebPath As System.Windows.Forms.Label = Nothing, Optional ByRef add As Boolean = True) As Integer
        ' With no BasePath this returns 0 before any client is created or any counter is touched.
        If StartupModule.Ini.Settings.Servers(FuncNo).BasePath.Trim = "" Then
            Return 0
        End If
        Dim rtn As Integer = 0
        Dim iCount As Integer = 0
        Dim iNo As Integer
        ' The four arrays are indexed by setting number minus one, so index 0 holds setting 1.
        Dim BatFile() As String = {StartupModule.Ini.Settings.SqlBatchFile1, StartupModule.Ini.Settings.SqlBatchFile2, StartupModule.Ini.Settings.SqlBatchFile3}
        Dim BakFile() As String = {StartupModule.Ini.Settings.SqlBackupFile1, StartupModule.Ini.Settings.SqlBackupFile2, StartupModule.Ini.Settings.SqlBackupFile3}
        Dim SqlId() As String = {StartupModule.Ini.Settings.SqlId1, StartupModule.Ini.Settings.SqlId2, StartupModule.Ini.Settings.SqlId3}
        Dim SqlPw() As String = {StartupModule.Ini.Settings.SqlPassword1, StartupModule.Ini.Settings.SqlPassword2, StartupModule.Ini.Settings.SqlPassword3}

        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(FuncNo), "", "", "", False)
        Call WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = add

        ' Root folder "/<BackupSuffix>/^~!db"; each setting uploads into its numbered subfolder.
        Dim WebPath As String = ObjDAVUnit.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(FuncNo).BackupSuffix.Trim() & "/^~!db", "/")

        For iNo = 1 To 3
            ' A setting counts as configured by its backup file name alone; a batch file with a
            ' blank backup name is skipped.
            If BakFile(iNo - 1).Trim = "" Then Continue For
            If FileTransferModule.IsUpDnStopEnabled() = True Then Return -99999
            ' The root folder is checked while iCount is 0. Because iCount rises only on success,
            ' the check repeats before each later setting until one upload succeeds. With no
            ' setting configured, no check runs and the batch returns 0 with totals taken from the
            ' fresh client.
            If iCount = 0 Then
                Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：DB フォルダ作成中。。。")
                rtn = AppGlobals.WebClient.CheckPathExists(WebPath, Nothing, True, False)
                ' A negative result aborts the batch. The message goes into LocalBackUp_Body when
                ' it was passed, and ErrorCnt is the client's count plus one for this failure.
                If rtn < 0 Then
                    StartupModule.Log.Write(3, "DBバックアップ  転送先フォルダ作成 失敗", "")
                    StartupModule.Log.WriteEnd()
                    If Not IsNothing(LocalBackUp_Body) Then
                        LocalBackUp_Body = "アップロード先 フォルダ作成失敗" & vbCrLf & vbCrLf & AppGlobals.WebClient.LastErrorMessage
                    Else
                        MessageBox.Show("アップロード先 フォルダ作成失敗" & vbCrLf & vbCrLf & AppGlobals.WebClient.LastErrorMessage & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ErrorCnt = AppGlobals.WebClient.ErrorCount + 1
                    AppGlobals.WebClient = Nothing
                    Return -1
                End If
            End If
            Call ObjFileTime.SetLabelText(Labelfile, StartupModule.Ini.Settings.Servers(FuncNo).DisplayName & "：DB 設定" & iNo & " アップロード中。。")
            rtn = UploadSqlServerBackup(FuncNo, iNo, WebPath, BatFile(iNo - 1).Trim, BakFile(iNo - 1).Trim, SqlId(iNo - 1), SqlPw(iNo - 1), LocalBackUp_Body, LabelWebPath)
            If rtn >= 0 Then
                iCount = iCount + 1
                TotalSendPacketCnt = TotalSendPacketCnt + 1
                ' Adds the size of the original backup file, not the archive that was sent.
                TotalCopyCnt = TotalCopyCnt + ObjCONV.GetFileSize(BakFile(iNo - 1).Trim)
            End If
        Next
        Call ObjFileTime.SetLabelText(Labelfile, "")
        Call ObjFileTime.SetLabelText(LabelWebPath, "")

        ' Overwritten with this batch's client totals rather than added to.
        TotalSendByteCnt = AppGlobals.WebClient.BytesUploaded
        ErrorCnt = AppGlobals.WebClient.ErrorCount
        AppGlobals.WebClient = Nothing
        Return iCount
    End Function

    ''' <summary>
    ''' Uploads one SQL Server backup for setting AppCode to Local_DataBase_Dir/AppCode and records
    ''' it in dav010 under code "0102". With FuncNo 0 it first runs the batch, then copies BAKfname
    ''' into AppGlobals.WorkFolder and packs it. With any other FuncNo it only checks that BAKfname
    ''' exists and sends the archive already at Local_ZipName, which this method never deletes.
    ''' Returns 1 on success and -1 on any failure.
    ''' </summary>
    Public Function UploadSqlServerBackup(ByVal FuncNo As Integer, ByVal AppCode As Integer, ByVal Local_DataBase_Dir As String, ByVal Local_Backup_BAT As String, ByVal BAKfname As String, ByVal UserDBName As String, ByVal Passwd As String, Optional ByRef LocalBackUp_Body As Object = Nothing, Optional ByRef Labelfile As System.Windows.Forms.Label = Nothing) As Integer
        Dim LocalFName As String
        Dim Local_ZipName As String '圧縮後のファイル名

        Dim BkupRowCount As Integer
        Dim WebPath As String
        Dim LoopCount As Integer

        Dim BackupBatErrCode As Integer

        Dim Now_Time_NoMsec As String = ""
        Dim FileSize As Long
        Dim ErrMessage As String

        BkupRowCount = 0

        Dim DatabasePathStr As String
        Dim DatabasePathDrive As String
        Dim DatabasePathEXT As String

        DatabasePathDrive = Path.GetDirectoryName(Local_Backup_BAT)
        ' DatabasePathEXT holds the base name and DatabasePathStr the extension: "E:\bk\Sales.BAK"
        ' gives "Sales" and ".BAK", so LocalFName is WorkFolder\Sales.BAK.
        DatabasePathEXT = Path.GetFileNameWithoutExtension(BAKfname)
        DatabasePathStr = Path.GetExtension(BAKfname)

        LocalFName = ObjCONV.NormalizePath(AppGlobals.WorkFolder & "\" & DatabasePathEXT & DatabasePathStr)

        Local_ZipName = ""

        ' Start tick for the whole method, masked to 0..2147483647, used only by the final log;
        ' StartTime below times the send alone.
        LoopCount = System.Environment.TickCount And &H7FFFFFFF

        BackupBatErrCode = 0

        WebPath = ""

        FileSize = 0

        Dim BepHashValue As String
        Dim extName As String = ""

        extName = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)
        Local_ZipName = LocalFName & extName
        ' Web folder for this setting: a root of "/x/^~!db" with AppCode 2 gives "/x/^~!db/2"
        ' after CollapseSeparators.
        BepHashValue = ObjDAVUnit.CollapseSeparators(Local_DataBase_Dir & "/" & AppCode.ToString(), "/")

        StartupModule.Log.WriteSeparator("=")
        StartupModule.Log.Write(0, "SQLServer Up開始 " & Local_Backup_BAT, "")

        If FuncNo = 0 Then
            Call ObjFileTime.SetLabelText(Labelfile, "File=" & DatabasePathEXT & "  DataBase backup ファイル作成 中。。")
            Try
                ' The old backup is deleted first with errors ignored, so the existence check
                ' below passes only for a file the batch produced or one that could not be
                ' deleted.
                System.IO.File.Delete(BAKfname)
            Catch ex As Exception
            End Try
            BackupBatErrCode = 0
            ' With a blank batch path no process runs and the exit code stays 0.
            If Local_Backup_BAT.Trim <> "" Then
                If File.Exists(Local_Backup_BAT) = False Then
                    ErrMessage = "バッチファイルが存在しませんでした。" & vbCrLf & "ファイル名=" & Local_Backup_BAT
                    If Not IsNothing(LocalBackUp_Body) Then
                        LocalBackUp_Body = ErrMessage
                    Else
                        MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
                    BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, ErrMessage, "")
                    UploadSqlServerBackup = -1
                    Exit Function
                End If
                Try
                    Dim batProcessStart As New System.Diagnostics.ProcessStartInfo
                    Dim batProcess As System.Diagnostics.Process

                    batProcessStart.FileName = Local_Backup_BAT
                    ' The SQL id and password are joined by one space without quoting, so a value
                    ' containing a space reaches the batch as extra arguments.
                    batProcessStart.Arguments = UserDBName & " " & Passwd
                    batProcessStart.WindowStyle = ProcessWindowStyle.Hidden

                    batProcess = Process.Start(batProcessStart)
                    ' Blocks with no timeout until the batch ends, so the batch's run time adds
                    ' directly to this upload.
                    batProcess.WaitForExit()

                    BackupBatErrCode = batProcess.ExitCode
                Catch ex As Exception
                    ErrMessage = "バックアップバッチの実行に失敗" & vbCrLf & "ファイル名=" & Local_Backup_BAT & vbCrLf & ex.Message
                    If Not IsNothing(LocalBackUp_Body) Then
                        LocalBackUp_Body = ErrMessage
                    Else
                        MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
                    BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, ErrMessage, "")
                    UploadSqlServerBackup = -1
                    Exit Function
                End Try
            End If
            ' Only a negative exit code is a failure; 0 and positive codes go on to the existence
            ' check.
            If BackupBatErrCode < 0 Then
                ErrMessage = "バックアップバッチの実行に失敗 エラーを返した BatErrCode=" & BackupBatErrCode & vbCrLf & "ファイル名=" & Local_Backup_BAT & vbCrLf

                If Not IsNothing(LocalBackUp_Body) Then
                    LocalBackUp_Body = ErrMessage
                Else
                    MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
                BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, ErrMessage, "")

                UploadSqlServerBackup = -1
                Exit Function
            End If
        End If

        ' Checked for every FuncNo; for a nonzero FuncNo this is the only local check before the
        ' send.
        If Not File.Exists(BAKfname) Then
            ErrMessage = "バックアップファイルが、存在しません。" & vbCrLf & "ファイル名=" & BAKfname
            StartupModule.Log.Write(2, "", ErrMessage)
            StartupModule.Log.WriteEnd()
            If Not IsNothing(LocalBackUp_Body) Then
                LocalBackUp_Body = ErrMessage
            Else
                MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
            BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, ErrMessage, "")

            UploadSqlServerBackup = -1
            Exit Function
        End If

        'File Compress
        'データベースファイルを圧縮する

        If FuncNo = 0 Then
            Call ObjFileTime.SetLabelText(Labelfile, "File=" & DatabasePathEXT & "  ファイルコピー 中。。")
            Try
                ' The copy overwrites any earlier one in the work folder, and packing works on the
                ' copy, so BAKfname itself stays as the batch left it.
                File.Copy(BAKfname, LocalFName, True)
            Catch exp As Exception
                StartupModule.Log.Write(2, "コピー失敗 Error", exp.Message)
                StartupModule.Log.WriteDetail("Src=" & BAKfname)
                StartupModule.Log.WriteDetail("Dst=" & LocalFName)
                StartupModule.Log.WriteEnd()
                Call ObjFileTime.SetLabelText(Labelfile, "")

                AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
                BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, "作業フォルダへファイルコピー失敗    " & exp.Message, "")

                UploadSqlServerBackup = -1
                Exit Function
            End Try
            Call ObjFileTime.SetLabelText(Labelfile, "File=" & DatabasePathEXT & "  ファイル圧縮 中。。")
            ' BkupRowCount is reused as the status of each call in turn, with negative meaning
            ' failure; UploadFile may leave the detail in LocalBackUp_Body, which the log and
            ' failure row read.
            BkupRowCount = FileTransferModule.UploadFile(LocalFName, Local_ZipName, LocalBackUp_Body, Labelfile)

            If BkupRowCount < 0 Then
                StartupModule.Log.Write(2, "DB 暗号化、圧縮 Error", "")
                StartupModule.Log.WriteDetail(CStr(LocalBackUp_Body))
                StartupModule.Log.WriteEnd()
                Call ObjFileTime.SetLabelText(Labelfile, "")
                AppGlobals.WebClient.ErrorCount = AppGlobals.WebClient.ErrorCount + 1
                BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, 0, 0, CStr("圧縮暗号化失敗    " & LocalBackUp_Body), "")
                UploadSqlServerBackup = -1
                Exit Function
            End If
        End If

        Call ObjFileTime.SetLabelText(Labelfile, "File=" & DatabasePathEXT & "  Web UpLoad 中。。")

        BkupRowCount = AppGlobals.WebClient.CreateDirectory(BepHashValue, Nothing, False)
        ' The base name and extension are both lowercased before extName is appended: "Sales.BAK"
        ' becomes ".../sales.bak" & extName.
        WebPath = ObjDAVUnit.CollapseSeparators(BepHashValue & "/" & DatabasePathEXT.ToLower() & DatabasePathStr.ToLower() & extName, "/")

        StartupModule.Log.WriteDetail("Local  =" & Local_ZipName)
        StartupModule.Log.WriteDetail("Logical=" & WebPath)

        Dim StartTime As Integer
        Dim ElapsedTime As Integer
        Dim SendBytes As Long

        ' Unlike the Access upload, ElapsedTime here covers only the send, not the batch, copy or
        ' packing.
        StartTime = System.Environment.TickCount And &H7FFFFFFF

        BkupRowCount = AppGlobals.WebClient.UploadInParts(WebPath, Local_ZipName, StartupModule.Ini.Settings.Servers(FuncNo).RetryCount, LocalBackUp_Body)

        ElapsedTime = (System.Environment.TickCount And &H7FFFFFFF) - StartTime
        SendBytes = (ObjCONV.GetFileSize(Local_ZipName))

        If BkupRowCount < 0 Then
            StartupModule.Log.Write(2, "Web UpLoad Error", "")
            StartupModule.Log.WriteDetail(CStr("ファイルアップロード 失敗" & vbCrLf & vbCrLf & "Err=" & LocalBackUp_Body))
            StartupModule.Log.WriteEnd()
            Call ObjFileTime.SetLabelText(Labelfile, "")
            BkupRowCount = TransferLogQueries.InsertTransferLog(-1, BAKfname, ElapsedTime, SendBytes, CStr("送信失敗   " & LocalBackUp_Body), "")

            UploadSqlServerBackup = -1
            Exit Function
        End If

        ' Status 2 marks the send as done, written before dav010 so a later dav010 failure leaves
        ' this row as the only transfer log entry.
        BkupRowCount = TransferLogQueries.InsertTransferLog(2, BAKfname, ElapsedTime, SendBytes, "", "")

        Dim lf As FileInfo
        lf = New FileInfo(BAKfname)
        ' FileSize is the length of the original backup file, not the archive.
        FileSize = lf.Length

        Dim dav010 As New OdbcRecordStore(AppGlobals.MainConnection)
        Dim SPara As OdbcRecordStore.FileRecord

        Dim action_body As String
        Dim action_Logical_Path As String
        Dim action_Server_File_Path As String
        Dim rtn As Integer

        Dim TmpCancelDate As String

        action_body = ObjDAVUnit.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(FuncNo).BasePath)
        action_Logical_Path = ""

        rtn = 0

        ' The key is the BuildDbPath of the lowercased file name, and the lookup lowercases and
        ' trims it again; as in the Access path, negative means failure, 0 no row and positive a
        ' found row in SPara.
        action_Server_File_Path = FileTransferModule.BuildDbPath(AppCode, Path.GetFileName(BAKfname.Trim().ToLower()))

        rtn = dav010.GetRecordByKey(action_body, "0102", action_Server_File_Path.ToLower().Trim(), SPara)

        ' dav010 failures go to WriteLogEntry and the log instead of the transfer log, and they do
        ' not add to the client's error count.
        If rtn < 0 Then
            ErrMessage = "dav010の 検索に失敗した。" & vbCrLf & "WebServer=" & action_body & " ファイル名=" & BAKfname
            StartupModule.Log.WriteError(2, "BkUp_UpLoad_SQLServer Error" & vbCrLf & ErrMessage, "")
            Call FileTransferModule.WriteLogEntry(-1, StartupModule.Ini.Settings.Servers(FuncNo).BasePath, ErrMessage, 1)
            If Not IsNothing(LocalBackUp_Body) Then
                LocalBackUp_Body = ErrMessage
            Else
                MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            dav010.Dispose(False)
            UploadSqlServerBackup = -1
            Exit Function
        End If
        TmpCancelDate = Now.ToString("yyMMddHHmmss")
        ' An update keeps the stored identity fields and WebFileName and recomputes BaseFolder
        ' from the stored FullFileName.
        If rtn > 0 Then
            'Do Update
            With SPara
                .WorkNo = AppCode
                .WorkFlag = 3
                .FileUpdated = TmpCancelDate
                .FileSize = FileSize
                .WebSize = 0
                .Lot = TmpCancelDate
                .BaseFolder = System.IO.Path.GetDirectoryName(.FullFileName)
                .ClientName = System.Environment.MachineName
                ' Newest entry first, so "I<t0>," becomes "U<t1>,I<t0>,".
                .History = ("U" & TmpCancelDate & "," & .History)
                .ErrorMessage = ""
                .ReferenceUpdated = Now.ToString("yy/MM/dd HH:mm:ss")
                .ReferenceWebDate = Now.ToString("yy/MM/dd HH:mm:ss")
                .IsEnabled = 1
            End With

            BkupRowCount = dav010.UpdateRecord(SPara)
            If BkupRowCount < 0 Then
                ErrMessage = "dav010.wkfg = 1 の更新に失敗した。" & vbCrLf & "WebServer=" & action_body & " ファイル名=" & BAKfname
                StartupModule.Log.WriteError(2, "BkUp_UpLoad_SQLServer Error" & vbCrLf & ErrMessage, "")
                Call FileTransferModule.WriteLogEntry(-1, StartupModule.Ini.Settings.Servers(FuncNo).BasePath, ErrMessage, 1)
                If Not IsNothing(LocalBackUp_Body) Then
                    LocalBackUp_Body = ErrMessage
                Else
                    MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                dav010.Dispose(False)
                UploadSqlServerBackup = -1
                Exit Function
            End If

        ElseIf rtn = 0 Then
            'Do Insert

            With SPara
                ' A new row takes its WebFileName from the client's NormalizePath of WebPath and
                ' starts History with a single "I" entry.
                .SiteName = action_body
                .Code = "0102"
                .WorkNo = AppCode
                .FullFileName = action_Server_File_Path
                .WebFileName = AppGlobals.WebClient.NormalizePath(WebPath)
                .FileUpdated = TmpCancelDate
                .FileSize = FileSize
                .WebSize = 0
                .BaseFolder = System.IO.Path.GetDirectoryName(.FullFileName)
                .WorkFlag = 4
                .Lot = TmpCancelDate
                .ClientName = System.Environment.MachineName
                .History = ("I" & TmpCancelDate & ",")
                .ErrorMessage = ""
                .ReferenceUpdated = Now.ToString("yy/MM/dd HH:mm:ss")
                .ReferenceWebDate = Now.ToString("yy/MM/dd HH:mm:ss")
                .Extra01 = ""
                .Extra02 = ""
                .Extra03 = ""
                .Extra04 = ""
                .Extra05 = ""
                .Extra06 = ""
                .Extra07 = ""
                .LockFlag = ""
                .IsEnabled = "1"
            End With

            BkupRowCount = dav010.Insert(SPara)

            If BkupRowCount < 0 Then
                ErrMessage = "dav010.wkfg = 3.4（更新、新規） の挿入に失敗した。" & vbCrLf & "WebServer=" & action_body & "  ファイル名=" & BAKfname
                StartupModule.Log.WriteError(2, "BkUp_UpLoad_SQLServer Error" & vbCrLf & ErrMessage, "")
                Call FileTransferModule.WriteLogEntry(-1, StartupModule.Ini.Settings.Servers(FuncNo).BasePath, ErrMessage, 1)
                If Not IsNothing(LocalBackUp_Body) Then
                    LocalBackUp_Body = ErrMessage
                Else
                    MessageBox.Show(ErrMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                dav010.Dispose(False)
                UploadSqlServerBackup = -1
                Exit Function
            End If
            ' Only newly inserted rows have their folder path registered.
            BkupRowCount = PathRegistry.RegisterFolderPath(SPara.SiteName, SPara.Code, SPara.FullFileName)
        End If

        ' Reached only after a successful update or insert; each failure path above disposes the
        ' store itself before returning.
        dav010.Dispose(False)

        ' Stop計測ルーチン。
        Dim tmpNow_Time As Integer
        tmpNow_Time = System.Environment.TickCount And &H7FFFFFFF
        ' Milliseconds since method entry, including the batch run, copy, packing and dav010 work.
        StartupModule.Log.WriteLog(0, "UpLoad 成功 File=" & DatabasePathEXT & "  時間=" & (tmpNow_Time - LoopCount), "")

        Call ObjFileTime.SetLabelText(Labelfile, "")
        UploadSqlServerBackup = 1

    End Function

End Module
