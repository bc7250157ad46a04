''' <summary>
''' Queues dropped files and folders as rows in the dav011 table and later uploads them one at a
''' time through a WebDAV client; it also uploads and restores the Fonline.mdb management database.
''' RegisterUploadFile checks a path and inserts a row under p_code 0001. UploadWithRetry fills the
''' shared Ini.Settings work fields, replaces AppGlobals.WebClient, then calls UploadFileOrFolder
''' repeatedly. Each call takes the oldest row for the name through BkUp_UpLoad_File_Search, uploads
''' it as a file or a folder, and removes the row with DeleteReservation. The loop ends when no row
''' is left, on a -99999 result, or when the user stops after an error. OnlineDbUploader sets the
''' same work fields with code 0101 and moves the database through AccessBackup and StorageSync.
''' </summary>
Module FileUploader
    Private backupSettings As New BackupSettings
    Private fileCollector As New FileCollector
    Private pathBuilder As New PathBuilder

    ''' <summary>
    ''' Module-level, so its value carries from one UploadFileOrFolder call to the next; it is
    ''' handed to BackupFolderRows on every folder upload and nothing in this module resets it.
    ''' </summary>
    Private folderRowCount As Integer = 0

    '   UploadFileOrFolder の、 上位関数。
    '警告！！！
    '　　下位関数の戻り値がマイナスの時は、Errとする。
    '　　呼び出し側で、UploadFileOrFolder の戻り値を Return し、
    '　　上位処理で、処理中断のものがある。
    Public Function UploadWithRetry(ByVal clientNo As Integer, ByVal fileName As String, ByVal checkPath As String, ByVal destFolder As String, Optional ByRef progressLabel As Windows.Forms.Label = Nothing, Optional ByRef messageLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      clientNo       in   ClientInfo.cjo(clientNo) ( 接続番号)
        '//      fileName       in   ファイル名
        '//      checkPath      in   パス　（ズレ検査用）
        '//      destFolder     in   転送先フォルダ
        '//      progressLabel  in/out   プログレスバー メッセージラベル
        '//      messageLabel   in/out   プログレスバーラベル
        '//         RETURNS     0  正常終了（転送対象なし）
        '//                     -1 エラー（要求）
        '//                     -99999 エラー（データ壊れなど）
        '//                     1以上  正常終了 アップロードした件数
        '//

        If fileName.Trim = "" Then
            ' A blank or whitespace-only name returns before any shared setting or the shared web
            ' client is changed.
            Return (0)
        End If

        Dim stopRequested As Boolean
        Dim result As Integer
        Dim retryCount As Integer = 0

        result = 0
        stopRequested = False
        StartupModule.Log.WriteTrace("dav011_UpLoad in  " & CStr(clientNo))

        ' The Ini.Settings work fields are set per run. cly "0001" is the same code used as p_code in
        ' every dav011 query and in UploadFile.
        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(clientNo).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = "0001"
        ' UploadManagementDb also sets 1 here, while DownloadManagementDb sets 2.
        StartupModule.Ini.Settings.ReservedNumber1 = 1
        ' One timestamp for the whole run; each item gets its own startTime inside
        ' UploadFileOrFolder.
        StartupModule.Ini.Settings.ReservedText2 = backupSettings.bmfGetTimeStamp()

        ' Each run replaces the shared client in AppGlobals.WebClient with a new one for this
        ' connection.
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(clientNo), "", "", "", False)

        ' The new client is configured before its log path is set.
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

        'クローズ識別
        FileTransferModule.SetUpDnStopFlag(False)

        ' Each pass handles one queued row. Example: three rows that upload cleanly give results
        ' 1, 1, 1 and then 0, so the function returns 3. A failed row (-1) without a stop also
        ' counts and the loop goes on to the next row.
        Do
            'リトライ
            result = UploadFileOrFolder(clientNo, fileName, checkPath, destFolder, progressLabel, messageLabel, stopRequested)
            ' Any value of -99999 or below is passed up unchanged and ends the run.
            If result <= (-99999) Then
                'エラー（データ壊れなど）
                Return (result)
            End If
            ' No row left for this name, so the number of passes made so far is the result.
            If result = 0 Then
                'アップロードのものがない。
                Return (retryCount)
            End If
            retryCount = retryCount + 1
            ' stopRequested becomes true only when the user answers Yes in the error dialog. The
            ' run then returns -1, even if earlier rows succeeded.
            If stopRequested Then
                'メッセージを出力している。これ以上のリトライをしない。
                Return (-1)
            End If
        Loop

    End Function


    '   UploadWithRetry の、 下位関数。
    '　　
    '　　処理対象別に処理を分ける。
    '　　１．ファイル
    '　　２．フォルダ
    '　　
    'TRUE =   stopRequested.True  （終了）
    Public Function UploadFileOrFolder(ByVal clientNo As Integer, ByVal fileName As String, ByVal checkPath As String, ByVal destFolder As String, Optional ByRef progressLabel As Windows.Forms.Label = Nothing, Optional ByRef messageLabel As Windows.Forms.Label = Nothing, Optional ByRef stopRequested As Boolean = False) As Integer
        '//
        '//      clientNo        in   ClientInfo.cjo(clientNo) ( 接続番号)
        '//      fileName        in   ファイル名
        '//      checkPath       in   パス　（ズレ検査用）
        '//      destFolder      in   転送先フォルダ
        '//      progressLabel   in/out   プログレスバー メッセージラベル
        '//      messageLabel    in/out   プログレスバーラベル
        '//      stopRequested   in/out   TRUE = 中止が選ばれた。
        '//                      メッセージを出力している。TRUE = だった場合、これ以上のリトライをしない。
        '//
        '//         戻り値= 0  正常終了（転送対象なし）終了
        '//         戻り値= -1  エラー（要求）
        '//         戻り値= -99999 エラー（データ壊れなど）
        '//         戻り値=  1  正常終了 アップロードした 継続
        '//
        Dim result As Integer
        Dim extraText As String
        Dim uploadCount As Integer

        Dim fullPath As String = ""

        Dim kind As Integer = 0
        ' Taken once per item and passed to both UploadFile and BackupFolderRows.
        Dim startTime As String = backupSettings.bmfGetTimeStamp()
        uploadCount = 0
        extraText = ""

        Dim logText As String
        Dim folderFileCount As Integer
        Dim totalBytes As Long = 0
        folderFileCount = 0

        result = 0

        Dim succeeded As Boolean = True

        StartupModule.Log.WriteTrace("dav011_UpLoad_sub in  " & CStr(clientNo) & ":" & StartupModule.Ini.Settings.ReservedText1)

        ' When the stop flag is set, the function returns -99999 before the queue is read, which
        ' ends UploadWithRetry.
        If FileTransferModule.IsUpDnStopEnabled() = True Then
            Return (-99999)
        End If
        '
        '   ファイル検索
        '
        result = BkUp_UpLoad_File_Search(fileName, fullPath, messageLabel)
        ' A negative count from the query is passed up unchanged.
        If result < 0 Then
            'エラー（要求）
            Return (result)
        End If
        ' Zero means the queue holds no row for this name; UploadWithRetry ends its loop on it.
        If result = 0 Then
            'ファイルが存在しない。
            Return (0)
        End If
        '
        '   DAV011に登録後、ファイルかフォルダかサーチ
        '
        If LicenseCheck.emp() = False Then
            End
        End If
        ' The code treats a negative kind as a path that could not be handled, 1 as a file, and
        ' any other value as a folder.
        kind = fileCollector.buq(fullPath)
        Dim deleteResult As Integer
        ' The row is removed even though nothing was uploaded. If that delete fails the result is
        ' -99999, so the same row is not picked again. Otherwise -1 lets the loop move on.
        If kind < 0 Then
            '   DB更新　DeleteReservation
            deleteResult = DeleteReservation(fileName, fullPath, messageLabel)
            If deleteResult < 0 Then
                ' Dialogs in this module are shown only for connection 0, except for the error
                ' prompt and the insert failure further down.
                If clientNo = 0 Then
                    MessageBox.Show("不正予約データ削除" & vbCrLf & "（ファイルが存在しなかった。）" & vbCrLf & vbCrLf &
                               fullPath & vbCrLf, "",
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                End If
                Return (-99999)
            End If

            Return (-1)

        End If
        ' The stop flag is checked again after the path lookup, before any transfer starts.
        If FileTransferModule.IsUpDnStopEnabled() = True Then
            Return (-99999)
        End If

        Dim progressText As String
        Dim answer As Integer

        If kind = 1 Then
            '
            '           ファイル
            '
            'プログレスバー
            StartupModule.Log.WriteTrace("dav011_UpLoad_sub ファイル  " & StartupModule.Ini.Settings.ReservedText1 & ":" & fullPath)
            ' The progress label shows the server key and the bare file name.
            progressText = StartupModule.Ini.Settings.ReservedText1 & "：" & System.IO.Path.GetFileName(fullPath)
            backupSettings.SetLabelText(progressText, progressLabel)
            'メッセージ
            backupSettings.SetLabelText("", messageLabel)
            '   転送、DB登録
            result = BackupModule.CheckFileNameLength(fullPath, fullPath, checkPath, uploadCount, extraText, messageLabel, False)
            ' A failure here is only recorded; UploadFile still runs for the same file.
            If result < 0 Then
                succeeded = False
            End If
            '   DB更新
            If StartupModule.Ini.Settings.ReservedNumber2 = 1 Then
                'イニシャルモードによる転送の時に、DBを最新とする場合
                result = BackupModule.UploadFile(clientNo, fileName, fullPath, "0001", 0, "", startTime, uploadCount, Nothing, messageLabel)
            Else
                ' Outside ReservedNumber2 = 1, extraText from CheckFileNameLength is passed on;
                ' the branch above passes Nothing in its place.
                result = BackupModule.UploadFile(clientNo, fileName, fullPath, "0001", 0, "", startTime, uploadCount, extraText, messageLabel)
            End If
            If result < 0 Then
                succeeded = False
            End If
            'プログレスバー
            backupSettings.SetLabelText("", progressLabel)
            'メッセージ
            backupSettings.SetLabelText("", messageLabel)
        Else
            '
            '           フォルダ
            'プログレスバー
            StartupModule.Log.WriteTrace("dav011_UpLoad_sub フォルダ  " & fullPath)

            '　　フォルダのバックアップ
            result = BackupModule.BackupFolderRows(clientNo, fileName, totalBytes, folderFileCount, 0, startTime, fullPath, checkPath, destFolder, "", uploadCount, extraText, folderRowCount, progressLabel, messageLabel, False)
            If result < 0 Then
                succeeded = False
            End If
            'プログレスバー
            backupSettings.SetLabelText("", progressLabel)
            'メッセージ
            backupSettings.SetLabelText("", messageLabel)

        End If

        '   エラーでも、予約ファイル　削除  DeleteReservation
        logText = ""
        ' When the upload failed, a Yes/No prompt is shown for every connection number, not only
        ' connection 0.
        If succeeded = False Then
            If kind = 1 Then
                'ファイルログ
                logText = "このファイルは、エラーの為、アップできません。" & vbCrLf &
                     "作業を中止しました。" & vbCrLf &
                     "必要なら、再度、ドラッグドロップして下さい。" & vbCrLf &
                     fullPath
            Else
                'フォルダログ
                logText = "このフォルダは、エラーの為、アップできません。" & vbCrLf &
                     "作業を中止しました。" & vbCrLf &
                     "必要なら、再度、ドラッグドロップして下さい。" & vbCrLf &
                     fullPath
            End If
            answer = MessageBox.Show("＜＜ 送信エラー ＞＞   ：" & StartupModule.Ini.Settings.ReservedText1 & vbCrLf & vbCrLf &
                                 logText & vbCrLf & vbCrLf &
                                 "中止しますか？" & vbCrLf,
                                 "",
                                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Error)
            ' No leaves stopRequested false, so UploadWithRetry goes on with the next queued row.
            If answer = Windows.Forms.DialogResult.Yes Then
                stopRequested = True
            End If
        End If

        ' The queue row is deleted even after an error, so the next pass moves on to the next
        ' item. To retry a failed item, the user has to drop it again. A row that cannot be
        ' deleted would be picked again, so the loop ends.
        result = DeleteReservation(fileName, fullPath, messageLabel)
        If result < 0 Then
            Return (-99999)
        End If

        ' A failure gives -1 whether or not the user chose to stop. UploadWithRetry tells the two
        ' cases apart by stopRequested.
        If succeeded = False Then
            Return (-1)
        End If
        ' stopRequested is set only in the failure branch above, so this test can succeed only if
        ' the caller passed it in as true.
        If stopRequested Then
            Return (-1)
        End If

        ' 1 tells UploadWithRetry that one row was handled and the queue should be read again.
        Return (1)

    End Function

    '   予約されたファイルの検索
    '
    Private Function BkUp_UpLoad_File_Search(ByVal fileName As String, ByRef fullPath As String, Optional ByRef messageLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      fileName        in    ファイル名
        '//      fullPath        in/out    バックアップのフルパス(1つのみ)
        '//      messageLabel    in/out    メッセージラベル
        '//   リターン=  0以下  対象なし、エラー
        '//    1          正常終了 ある
        '//

        Dim gateway As New OdbcRecordGateway(AppGlobals.LogConnection)
        Dim record As OdbcRecordGateway.DataRecord
        record = Nothing
        Dim count As Integer
        Dim sql As String = ""

        count = 0
        ' The same key that RegisterUploadFile stores in Name, so search, insert and delete match
        ' the same rows.
        Dim storedName As String = pathBuilder.bzuMakeServerKey(fileName)

        fullPath = ""

        sql = ""
        sql = sql & "select * from dav011 "
        ' Single quotes are doubled so that a name containing an apostrophe still forms a valid
        ' SQL literal.
        sql = sql & " where s_name ='" & storedName.Trim.Replace("'", "''") & "' "
        sql = sql & "   and p_code ='0001' "
        ' QinTime is the queue time written by RegisterUploadFile, so rows come oldest first.
        sql = sql & " order by QinTime "

        count = gateway.LoadBySql(sql, record)
        ' A count of 0 (no row) or a negative error is returned as is, and fullPath stays empty.
        If count < 1 Then
            Return (count)
        End If

        ' The stored full path is handed back to UploadFileOrFolder through the ByRef parameter.
        fullPath = record.FullFileName
        gateway.Dispose(False)

        Return (1)

    End Function


    '   ＤＢ登録の為のファイル削除
    '
    '   リターン  1       正常
    '             1未満   データなし、エラー
    Public Function DeleteReservation(ByVal fileName As String, ByVal fullPath As String, Optional ByRef messageLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      fileName        in    ファイル名
        '//      fullPath        in    バックアップのフルパス(1つのみ)
        '//      messageLabel    in/out    メッセージ
        '//

        Dim gateway As New OdbcRecordGateway(AppGlobals.LogConnection)
        Dim count As Integer

        Dim sql As String = ""

        count = 0
        Dim storedName As String = pathBuilder.bzuMakeServerKey(fileName)

        ' When the trimmed path is empty, the fullfname condition below is left out, and every
        ' 0001 row for the name is deleted.
        fullPath = fullPath.Trim

        sql = ""
        sql = sql & "Delete from dav011 "
        sql = sql & " where s_name ='" & storedName.Trim.Replace("'", "''") & "' "
        sql = sql & "   and p_code ='0001' "
        If fullPath <> "" Then
            sql = sql & "   and fullfname ='" & fullPath.Replace("'", "''") & "' "
        End If

        ' Zero deleted rows returns 0. UploadFileOrFolder treats only negative values as failures,
        ' so a missing row does not stop the run.
        count = gateway.ExecuteSql(sql)
        If count < 1 Then
            Return (count)
        End If
        gateway.Dispose(False)

        Return (1)

    End Function


    '   ＤＢ登録の為のファイル予約、書き込み
    '
    Public Function RegisterUploadFile(ByVal clientNo As Integer, ByVal fileName As String, ByVal fullPath As String, Optional ByRef messageLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      clientNo        in    接続番号 ClientInfo.cjo(clientNo)
        '//      fileName        in    ファイル名
        '//      fullPath        in    フルパス
        '//      messageLabel    in/out    メッセージ
        '//   リターン= 　0  正常終了 対象なし
        '//              -1         エラー
        '//               1         正常終了
        '//

        If fileName.Trim = "" Then
            Return (0)
        End If

        Dim gateway As New OdbcRecordGateway(AppGlobals.LogConnection)
        Dim record As OdbcRecordGateway.DataRecord
        record = Nothing
        Dim result As Integer = 0

        ' Pending window messages are processed so the form stays responsive while paths are
        ' registered.
        System.Windows.Forms.Application.DoEvents()

        fullPath = fullPath.Trim
        ' The limit counts the trimmed path. A 251-character path returns -1 and nothing is
        ' queued.
        If fullPath.Length > 250 Then
            If clientNo = 0 Then
                MessageBox.Show("ファイル名が長すぎます。" & vbCrLf & vbCrLf & CStr(250) & "  文字以下にして下さい。" & vbCrLf & vbCrLf & fullPath, "",
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
            Return (-1)
        End If

        Dim extension As String = System.IO.Path.GetExtension(fullPath)
        ' The extension is compared in upper case, so ".lnk" and ".Lnk" are rejected as well.
        If extension.ToUpper.Trim = ".LNK" Then
            If clientNo = 0 Then
                MessageBox.Show("ドラッグされたファイルは、" & vbCrLf & "リンクファイルです。" & vbCrLf & vbCrLf & "File=" & fullPath & vbCrLf & vbCrLf & "注）ファイルはアップロードされません。", "",
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            End If
            Return (-1)
        End If

        ' IndexOf = 0 means the path begins with the download folder text. The check is
        ' case-sensitive and compares the trimmed folder string.
        If fullPath.IndexOf(AppGlobals.DownloadFolder.Trim) = 0 Then
            If clientNo = 0 Then
                MessageBox.Show("ダウンロードフォルダのファイルは" & vbCrLf & "アップロードできません。" & vbCrLf & vbCrLf & fullPath & vbCrLf, "",
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
            Return (-1)
        End If

        ' The same prefix rule keeps files in the system work folder out of the queue.
        If fullPath.IndexOf(AppGlobals.WorkFolder.Trim) = 0 Then
            If clientNo = 0 Then
                MessageBox.Show("システム作業フォルダのファイルは" & vbCrLf & "アップロードできません。" & vbCrLf & vbCrLf & fullPath & vbCrLf, "",
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
            Return (-1)
        End If

        gateway.ClearRecord(record)
        record.Name = pathBuilder.bzuMakeServerKey(fileName)
        ' Must match the p_code '0001' used by BkUp_UpLoad_File_Search and DeleteReservation, or
        ' the row is never found.
        record.Code = "0001"
        ' This queue time sets the order in which BkUp_UpLoad_File_Search returns rows.
        record.QinTime = backupSettings.bmfGetTimeStamp()
        record.FullFileName = fullPath.Trim
        record.TmpFileName = ""
        record.WkFlag = 0
        record.FileFolderFlag = 7
        record.StartTime = ""
        record.Extra01 = ""
        record.Extra02 = ""
        record.Extra03 = ""
        record.Extra04 = ""
        record.Extra05 = ""

        result = gateway.InsertRecord(record)
        ' An insert failure is logged and shown for any connection number, and the gateway is
        ' disposed before -1 is returned.
        If result < 0 Then
            Dim errorText As String = ""
            errorText = "dav010.wkfg = 3.4（更新、新規） の挿入に失敗した。" & vbCrLf & "ファイル名=" & fullPath
            StartupModule.Log.WriteError(2, "BkUp_UpLoad_File Error" & vbCrLf & errorText, "")
            MessageBox.Show(errorText, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            gateway.Dispose(False)
            Return (-1)
        End If

        gateway.Dispose(False)

        Return (1)

    End Function

End Module

''' <summary>
''' Sends the Fonline.mdb management database from the work folder to the configured server, and
''' replaces the local copy with the one stored there.
''' </summary>
Module OnlineDbUploader
    Private backupSettings As New BackupSettings
    Private fileCollector As New FileCollector
    Private commandRunner As New DbCommandRunner
    Private pathBuilder As New PathBuilder

    '   初期セットアップ　管理用ＤＢアップロード
    Public Function UploadManagementDb(Optional ByVal clientNo As Integer = 0, Optional ByRef infoLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      clientNo     in     接続先区分
        '//      infoLabel    in    表示先ラベル（インフォメーション）
        '//   リターン= 0 終了（中止も含む）
        '//             マイナス  エラー
        '//
        Dim answer As Integer
        Dim result As Integer

        Dim errorText As String = ""
        result = 0

        ' Any answer but Yes returns 0 before the shared web client or settings are touched.
        answer = MessageBox.Show("管理用ＤＢをアップロードします。" & vbCrLf & vbCrLf &
                                        "会社と、自宅で、オンラインデータを共有したい場合に使います。" & vbCrLf & vbCrLf &
                                        "前準備：会社と自宅のパソコンの資料フォルダ構成を揃えて置きます" & vbCrLf &
                                        "退社時：管理用ＤＢを、アップしておきます。" & vbCrLf &
                                        "自宅で：管理用ＤＢを、ダウンロードします。" & vbCrLf &
                                        "            会社と同じ状態で作業が出来ます。" & vbCrLf &
                                        "        ", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
        If answer <> Windows.Forms.DialogResult.Yes Then
            Return (0)
        End If

        ' Replaces the shared client in the same way UploadWithRetry does.
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(clientNo), "", "", "", False)

        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)

        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

        'バックアップ
        AppGlobals.WebClient.ShowProgress = False

        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(clientNo).BasePath)
        ' Code 0101 marks this work apart from the 0001 file queue.
        StartupModule.Ini.Settings.ReservedText3 = "0101"
        StartupModule.Ini.Settings.ReservedNumber1 = 1
        StartupModule.Ini.Settings.ReservedText2 = backupSettings.bmfGetTimeStamp()

        Dim localDbPath As String
        ' Built from the connection's BackupSuffix. DownloadManagementDb reads from the same base
        ' with /0 added.
        Dim remotePath As String = pathBuilder.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(clientNo).BackupSuffix.Trim & "/^~!ac", "/")
        ' WorkFolder is joined without a separator, so it must already end with one.
        localDbPath = AppGlobals.WorkFolder & "Fonline.mdb"
        result = AccessBackup.UploadAccessFile(clientNo, 0, remotePath, localDbPath, AppGlobals.MainDbPassword, errorText, infoLabel)
        If result < 0 Then
            MessageBox.Show("bakupOnline.mdb のバックアップに失敗しました。" & vbCrLf & errorText, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("アップロード 完了" & vbCrLf & vbCrLf & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' The AccessBackup result is returned as is, so a positive value can come back even though
        ' the header lists only 0 or negative.
        Return result

    End Function

    '   管理用ＤＢダウンロード（UploadManagementDb でアップした管理用ＤＢで、作業フォルダの Fonline.mdb を置き換える）
    Public Function DownloadManagementDb(Optional ByVal clientNo As Integer = 0, Optional ByRef infoLabel As Windows.Forms.Label = Nothing) As Integer
        '//
        '//      clientNo     in     接続先区分
        '//      infoLabel    in    表示先ラベル（インフォメーション）
        '//   リターン= 0 終了（中止も含む）、1 置換え完了
        '//             マイナス  エラー
        '//
        Dim answer As Integer
        Dim result As Integer
        Dim errorText As Object = ""

        answer = MessageBox.Show("管理用ＤＢをダウンロードします。" & vbCrLf & vbCrLf &
                                        "このパソコンの管理用ＤＢは、ダウンロードしたもので置き換えられます。" & vbCrLf & vbCrLf &
                                        "よろしいですか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If answer <> Windows.Forms.DialogResult.Yes Then
            Return (0)
        End If

        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(clientNo), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = False

        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(clientNo).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = "0101"
        ' 2 here, against 1 in the upload paths.
        StartupModule.Ini.Settings.ReservedNumber1 = 2
        StartupModule.Ini.Settings.ReservedText2 = backupSettings.bmfGetTimeStamp()

        ' アップロード先（UploadAccessFile の 送信先 ^~!ac/0/fonline.mdb）から、作業用フォルダへ受信・解凍する
        Dim remoteFolder As String = pathBuilder.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(clientNo).BackupSuffix.Trim & "/^~!ac/0", "/")
        ' A temporary folder receives the file, so the live database is not overwritten until the
        ' download has succeeded.
        Dim receiveFolder As String = fileCollector.NormalizePath(AppGlobals.TempFolder & "\ManagementDb\")
        Dim localDbPath As String = AppGlobals.WorkFolder & "Fonline.mdb"
        result = StorageSync.DownloadFile(clientNo, remoteFolder, receiveFolder, "fonline.mdb", AppGlobals.TempFolder, 0, errorText, infoLabel)
        ' Only a positive result from DownloadFile leads to the replace step.
        If result > 0 Then
            ' 開いている管理用ＤＢを閉じて置き換え、開き直す
            Try
                ' The open connection is closed first so that the database file can be
                ' overwritten. A failed copy sets result to -1 and keeps the message.
                AppGlobals.MainConnection.Close()
                System.IO.File.Copy(receiveFolder & "fonline.mdb", localDbPath, True)
            Catch ex As Exception
                errorText = ex.Message
                result = -1
            End Try
            ' Placed outside the Try, so the connection is reopened whether the copy worked or
            ' failed.
            AppGlobals.MainConnection.Open()
        End If
        ' The received copy is deleted whatever the outcome.
        fileCollector.DeleteFile(receiveFolder & "fonline.mdb")
        If result <= 0 Then
            MessageBox.Show("管理用ＤＢ のダウンロードに失敗しました。" & vbCrLf & CStr(errorText), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A zero result (nothing received) is turned into -1; negative results are kept.
            Return If(result < 0, result, -1)
        End If
        MessageBox.Show("ダウンロード 完了" & vbCrLf & vbCrLf & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' On success, the positive result from DownloadFile is returned.
        Return result

    End Function

End Module
