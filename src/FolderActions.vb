' Runs three whole-folder operations against one configured server, chosen by its index into
' Ini.Settings.Servers: downloading the enabled file records under a folder, marking those records
' logically deleted, and physically deleting the folder on the web server. Each function first
' clears both optional status labels and goes on only if the user answers Yes in a confirmation
' dialog. The download and logical-delete functions then select dav010 rows by the server key and
' a fullfname prefix, and walk them with an OdbcRecordStore reader. Both delete functions put a
' new WebDavClient into the shared AppGlobals.WebClient, replacing any earlier one, before making
' any web call.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System
Imports System.Management
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.IO

Module FolderActions

    ''' <summary>
    ''' Module-level helpers shared by all three functions; this one supplies label updates, run
    ''' timestamps and suffix trimming.
    ''' </summary>
    Dim m_cmnFunc As New BackupSettings
    ''' <summary>
    ''' Supplies the server key built from a BasePath, and CollapseSeparators for web folder paths.
    ''' </summary>
    Dim m_clsEnCode As New PathBuilder
    ''' <summary>
    ''' Supplies the local folder path that a downloaded file is written into.
    ''' </summary>
    Dim m_clsFiles As New FileCollector
    ''' <summary>
    ''' Runs the raw DELETE statement in DeleteFolderPhysical.
    ''' </summary>
    Dim m_dcRsvc As New DbCommandRunner

    '' --------------------------------------------------------------------------------
    ''   機能     :  Main Folder一括 Download 処理
    ''   引数     :  int        plMsqOrder      -  I   : MyServer Order
    ''   　       :  string     pstrStartFolder - I : Download するフォルダ 
    ''   　       :  Label      fpoMsgLbl   -  I   : Msg Label
    ''   戻り値   :  処理件数  (0= 中止・対象なし、-1= エラー)
    ''   機能説明 :  
    ''   備考     :  
    '' --------------------------------------------------------------------------------
    Function RestoreFolderFiles(ByVal plMsqOrder As Integer, ByVal pstrStartFolder As String, _
                              Optional ByRef fpoMsgLbl As Label = Nothing, Optional ByRef fpoMsgLbl1 As Label = Nothing) As Integer
        ' The server key is built from the chosen server's BasePath; it picks this server's rows
        ' through the s_name column.
        Dim lstrServerKey As String = m_clsEnCode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(plMsqOrder).BasePath)   'server key

        Dim lstrLocalPath_pre As String = ""                '対象ファイル のLocalPath取得前 のみ

        Dim lstrMsgWork As String = ""

        ' Counts files whose download returned a negative result; the loop keeps going after each
        ' failure, and the total is shown at the end.
        Dim lintErrCnt As Integer = 0                       'Function完了時のエラーcnt計

        Dim lbcolSbFlg As Boolean

        ' Elapsed times are in milliseconds, taken from TickCount masked with Integer.MaxValue so
        ' each reading is non-negative.
        Dim lintdwExecTime As Integer
        Dim lintdwStartTime As Integer
        Dim lintdwlrecs As Integer      'rec数

        Dim lstrLogFname As String      'Logを記録するときのファイル名		

        Dim lintRCnt As Integer

        Dim lstrSQL As String

        'logfの初期化
        lstrSQL = ""
        ' Set only when the user's stop request ends the loop early; it chooses between the
        ' "stopped" and "complete" end messages.
        lbcolSbFlg = False

        lintRCnt = 0

        ' The folder is lowercased and trimmed, and its trailing "\" dropped, before it becomes
        ' the base passed to ResolveRemotePath; the LIKE takes it with "\" so that only files
        ' under this folder match (not those of a sibling such as "main_old").
        pstrStartFolder = pstrStartFolder.ToLower().Trim()
        pstrStartFolder = m_cmnFunc.RemoveSuffix(pstrStartFolder, "\")

        m_cmnFunc.SetLabelText("", fpoMsgLbl)
        m_cmnFunc.SetLabelText("", fpoMsgLbl1)

        ' A fresh timestamp gives each run its own log file name, LogFolder &
        ' "_DownLoadLog__<stamp>.txt"; the double underscore comes from the "_" added here.
        lstrLogFname = "_" & m_cmnFunc.bmfGetTimeStamp()

        ' DownloadLogFile is shared application state; its path is opened in Explorer when the run
        ' ends.
        AppGlobals.DownloadLogFile = AppGlobals.LogFolder & "_DownLoadLog_" & lstrLogFname & ".txt"

        '' 確認ダイアログ
        Dim lstrShori As String = ""
        ' Flag value 2 means restore to the original place; any other value restores under
        ' DownloadFolder, and the dialog states which.
        If StartupModule.Ini.Settings.DownloadDestination = 2 Then
            lstrShori = "元の場所に戻す"
        Else
            lstrShori = AppGlobals.DownloadFolder
        End If

        Dim lstrOsskakuninn As String = ""
        ' In this function the overwrite setting only changes the wording of the confirmation
        ' dialog.
        If StartupModule.Ini.Settings.DownloadOverwrite Then
            lstrOsskakuninn = "上書する"
        Else
            lstrOsskakuninn = "名前を変えて残す。"
        End If

        Dim lintShori As Integer
        lintShori = MessageBox.Show("指定されたフォルダのファイルを、一括で戻します。" & _
                  vbCrLf & vbCrLf & _
                  "戻し先= " & lstrShori & vbCrLf & vbCrLf & "同名ファイルが在った場合 = " & lstrOsskakuninn, _
                  "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' MessageBox.Show returns a DialogResult, and its Yes has the same value, 6, as
        ' MsgBoxResult.Yes, so this compare works under Option Strict Off. Any other answer
        ' returns the default 0.
        If lintShori <> MsgBoxResult.Yes Then
            Exit Function
        End If

        'データリーダにSELECTする
        lstrSQL = ""
        lstrSQL += "select * from dav010 "
        ' Doubling single quotes keeps the value inside its SQL literal; a key "o'x" is sent as
        ' 'o''x'.
        lstrSQL = lstrSQL + "where  s_name ='" & lstrServerKey.Trim().Replace("'", "''") & "' "
        lstrSQL = lstrSQL + "  and  fullfname like '" & pstrStartFolder.Replace("'", "''") & "\%' "
        lstrSQL += "  and  enabled = '1' "
        ' Rows arrive sorted by full path, so the files of a folder are downloaded together.
        lstrSQL += " order by fullfname "

        Dim lodbApplData As New OdbcRecordStore(AppGlobals.MainConnection)        'ODBCクラスの生成
        Dim lodbRec As OdbcRecordStore.FileRecord                'ODBCの構造体

        ' OpenReader's result is treated as a row count. A negative value returns -1 at once, and
        ' zero shows a notice, closes the reader and returns 0.
        lintRCnt = lodbApplData.OpenReader(lstrSQL)
        If lintRCnt < 0 Then
            lintErrCnt = lintErrCnt + 1
            MessageBox.Show("BkUp_UpLoad_mainFolder ClsODBC_dav010.データリーダ 作成エラー SQL=" & lstrSQL, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
        If lintRCnt = 0 Then
            MessageBox.Show("対象データが、一件もありませんでした。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            lintRCnt = lodbApplData.CloseReader()
            Exit Function
        End If

        ' The same server key, trimmed; here it only labels the start line of the log.
        Dim lstrServer_Folder As String = m_clsEnCode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(plMsqOrder).BasePath).Trim

        ' Start time for the whole run, read only after the confirmation and the row check.
        lintdwStartTime = Environment.TickCount And Integer.MaxValue

        FileTransferModule.WriteLogEntry(0, "", "-- DownLoad Start -- 凡例：○(成功) －(パス)  ★(エラー)  " & lstrServer_Folder & "    ", 0)
        ' Clears any earlier stop request, so a stale flag cannot end this run at its first row.
        FileTransferModule.SetUpDnStopFlag(False)

        lintdwlrecs = 0     '件数=0

        Try
            ' Reading stops as soon as ReadNext returns anything other than 1.
            While lodbApplData.ReadNext() = 1

                ' The count rises before the stop check, so the row at which a stop is noticed is
                ' counted but not downloaded.
                lintdwlrecs = lintdwlrecs + 1       '件数
                ' チェック中のファイル名と件数を表示
                System.Windows.Forms.Application.DoEvents()
                ' ReservedText1 is shared settings state; ScanFolderTotals in this program writes
                ' the server key into it.
                lstrMsgWork = StartupModule.Ini.Settings.ReservedText1 & "：" & lintdwlrecs & " : " & Path.GetFileName(lodbApplData.CurrentRecord.FullFileName)
                ' 処理中メッセージ
                m_cmnFunc.SetLabelText(lstrMsgWork, fpoMsgLbl)

                '中止チェック
                If FileTransferModule.IsUpDnStopEnabled() Then
                    lbcolSbFlg = True
                    Exit While
                End If

                ' A path for which HasMarkedPath is true always goes under DownloadFolder, even
                ' in original-place mode. That target is DownloadFolder plus the path
                ' ResolveRemotePath returns for the record's folder.
                If StartupModule.Ini.Settings.DownloadDestination = 2 And Not FileTransferModule.HasMarkedPath(lodbApplData.CurrentRecord.FullFileName) Then
                    '元の場所に戻す
                    lstrLocalPath_pre = Path.GetDirectoryName(lodbApplData.CurrentRecord.FullFileName)
                Else
                    ' strPrepareLocalFolder's return value becomes the folder the file is
                    ' downloaded into.
                    lstrLocalPath_pre = m_clsFiles.strPrepareLocalFolder(AppGlobals.DownloadFolder & "\" & _
                                    FileTransferModule.ResolveRemotePath( _
                                    PathRegistry.NormalizePath(lodbApplData.CurrentRecord.FullFileName) & "\", pstrStartFolder))
                End If

                '戻し先へ取得
                lintRCnt = RemoteFileOps.UploadSingleFile(2, plMsqOrder, lodbApplData.CurrentRecord.FullFileName, lstrLocalPath_pre, _
                                            0, Nothing, fpoMsgLbl1)

                ' A failed file only adds to the error count; the remaining rows are still
                ' processed.
                If lintRCnt < 0 Then
                    lintErrCnt = lintErrCnt + 1
                End If
            End While

            '終了処理
            lintRCnt = lodbApplData.CloseReader()

            '対象フォルダをExplorerで開く
            Dim lopenFolderDIr As String = ""
            ' Explorer opens the start folder only in original-place mode and only when
            ' HasMarkedPath is false for the folder itself; otherwise it opens DownloadFolder.
            If StartupModule.Ini.Settings.DownloadDestination = 2 And Not FileTransferModule.HasMarkedPath(pstrStartFolder) Then
                '元の場所に戻す、の場合
                lopenFolderDIr = pstrStartFolder
            Else
                lopenFolderDIr = AppGlobals.DownloadFolder
            End If
            ' The path is wrapped in quotes so spaces survive, and a trailing "\" is trimmed so it
            ' cannot sit right before the closing quote.
            Process.Start("EXPLORER.EXE", """" & lopenFolderDIr.TrimEnd("\"c) & """")

        Catch lexcpErr As Exception
            ' After an exception the reader is closed and the exception goes on to the caller,
            ' which shows it as a failed folder download.
            lintRCnt = lodbApplData.CloseReader()
            ' A bare Throw keeps the original stack trace. The end log line, the result labels and
            ' the summary dialog are skipped.
            Throw
        End Try

        ' Run duration in milliseconds.
        lintdwExecTime = (Environment.TickCount And Integer.MaxValue) - lintdwStartTime

        ' CInt rounds half to even, so 2500 ms logs as 2 s and 3500 ms logs as 4 s. UP counts
        ' every row reached, failed ones included.
        FileTransferModule.WriteLogEntry(0, "", _
            "--- End ------- " & CInt(lintdwExecTime / 1000) & " s/ UP=" & lintdwlrecs & _
            "  Err=" & lintErrCnt, 0)

        '処理結果Log表示
        Process.Start("EXPLORER.EXE", """" & AppGlobals.DownloadLogFile & """")

        If lbcolSbFlg Then
            m_cmnFunc.SetLabelText("強制停止 ", fpoMsgLbl)
            m_cmnFunc.SetLabelText("総件数= " & lintdwlrecs & "    エラー=" & lintErrCnt, fpoMsgLbl1)   '総件数ボックスへセット
            MessageBox.Show("強制停止 " & vbCrLf & vbCrLf & "件数=" & lintdwlrecs & vbCrLf & "エラー=" & lintErrCnt, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            m_cmnFunc.SetLabelText("ダウンロード 成功", fpoMsgLbl)
            m_cmnFunc.SetLabelText("総件数= " & lintdwlrecs & "    エラー=" & lintErrCnt, fpoMsgLbl1)   '総件数ボックスへセット
            MessageBox.Show("ダウンロード  完了" & vbCrLf & vbCrLf & "送件数=" & lintdwlrecs & vbCrLf & "エラー=" & lintErrCnt & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' The value is at least 1 here, because a query with no rows has already returned 0. It
        ' counts rows reached, not rows downloaded.
        RestoreFolderFiles = lintdwlrecs

        Exit Function

    End Function

    '' --------------------------------------------------------------------------------
    ''   機能     :  Main Folder一括 論理削除 処理
    ''   引数     :  int        plMsqOrder      -  I   : MyServer Order
    ''   　       :  string     pstrStartFolder - I : 削除するフォルダ 
    ''   　       :  Label      fpoMsgLbl   -  I   : Msg Label
    ''   戻り値   :  処理件数  (0= 中止・対象なし、-1= エラー)
    ''   機能説明 :  サーバーの指定されたフォルダーを、論理削除する
    ''   備考     :  
    '' --------------------------------------------------------------------------------
    Function DeleteFolderLogical(ByVal plMsqOrder As Integer, ByVal pstrStartFolder As String, _
                              Optional ByRef fpoMsgLbl As Label = Nothing, Optional ByRef fpoMsgLbl1 As Label = Nothing) As Integer

        ' Same server key as in RestoreFolderFiles; it filters rows by s_name.
        Dim lstrServerKey As String = m_clsEnCode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(plMsqOrder).BasePath)   'server key
        Dim lintErrCnt As Integer = 0                       'Function完了時のエラーcnt計
        ' One timestamp for the whole run is stamped into the Lot and History of every row it
        ' deletes, so those rows can be found together later.
        Dim lstrLot As String                               '処理ロット
        Dim lstrMsgWork As String = ""

        Dim lintDelCnt As Integer
        Dim lintdwlrecs As Integer      'rec数
        Dim lintdwExecTime As Integer
        Dim lintdwStartTime As Integer
        Dim llongSize As Long

        Dim lstrSQL As String

        lstrSQL = ""
        lstrLot = m_cmnFunc.bmfGetTimeStamp()
        lintDelCnt = 0
        ' The folder is lowercased and trimmed but keeps any trailing separator it was given.
        pstrStartFolder = pstrStartFolder.ToLower().Trim()

        m_cmnFunc.SetLabelText("", fpoMsgLbl)
        m_cmnFunc.SetLabelText("", fpoMsgLbl1)

        '' 確認ダイアログ
        Dim lintShori As Integer

        lintShori = MessageBox.Show("＜＜ 論理削除 ＞＞" & vbCrLf & vbCrLf & _
        "サーバのファイルを、フォルダごと、削除しますか。" & vbCrLf & vbCrLf & _
        "削除フォルダ=" & pstrStartFolder & vbCrLf & vbCrLf & vbCrLf & _
        "注意）サーバのファイルは、過去履歴として残しています。" & vbCrLf & _
        "後で、復活させることが可能です。" & vbCrLf, _
         "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Any answer other than Yes returns the default 0 without touching the server or the
        ' database.
        If lintShori <> MsgBoxResult.Yes Then
            Exit Function
        End If

        'Web接続の準備
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(plMsqOrder), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

        'データリーダにSELECTする
        lstrSQL = ""
        lstrSQL += "select * from dav010 "
        lstrSQL = lstrSQL + "where  s_name ='" & lstrServerKey.Trim().Replace("'", "''") & "' "
        ' Any fullfname that begins with the folder text matches, because % follows the folder
        ' directly.
        lstrSQL = lstrSQL + "  and  fullfname like '" & pstrStartFolder.Replace("'", "''") & "%' "
        lstrSQL += "  and  enabled = '1' "
        lstrSQL += " order by fullfname "

        Dim lodbApplData As New OdbcRecordStore(AppGlobals.MainConnection)        'ODBCクラスの生成
        Dim lodbRec As OdbcRecordStore.FileRecord                'ODBCの構造体

        ' Same row-count handling as in RestoreFolderFiles: a negative value returns -1, and zero
        ' returns 0 after closing the reader.
        lintDelCnt = lodbApplData.OpenReader(lstrSQL)
        If lintDelCnt < 0 Then
            lintErrCnt = lintErrCnt + 1
            MessageBox.Show("BkUp_UpLoad_mainFolder ClsODBC_dav010.データリーダ 作成エラー SQL=" & lstrSQL, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
        If lintDelCnt = 0 Then
            MessageBox.Show("対象データが、一件もありませんでした。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            lintDelCnt = lodbApplData.CloseReader()
            Exit Function
        End If

        lintdwlrecs = 0       '更新された件数=0

        Try
            While lodbApplData.ReadNext() = 1

                lintdwlrecs = lintdwlrecs + 1
                ' Keeps the form responsive between files. This loop has no stop check, so it runs
                ' until every row is done or an error occurs.
                System.Windows.Forms.Application.DoEvents()

                lstrMsgWork = lintdwlrecs & " : " & Path.GetFileName(lodbApplData.CurrentRecord.FullFileName)
                ' 処理中メッセージ
                m_cmnFunc.SetLabelText(lstrMsgWork, fpoMsgLbl)

                ' Timing is per file and is written to the transfer log.
                lintdwStartTime = Environment.TickCount And Integer.MaxValue

                ' The web call takes the record's WebFileName and the server's backup count. A
                ' negative result is logged with LastErrorMessage and returns -1 at once; rows
                ' already handled in this run stay logically deleted.
                lintDelCnt = AppGlobals.WebClient.UploadSplitFile(lodbApplData.CurrentRecord.WebFileName, _
                                StartupModule.Ini.Settings.Servers(plMsqOrder).RetryCount, Nothing)

                lintdwExecTime = (Environment.TickCount And Integer.MaxValue) - lintdwStartTime
                ' Size is logged as 0 for a deletion.
                llongSize = 0

                If lintDelCnt < 0 Then
                    lintDelCnt = TransferLogQueries.InsertTransferLog(-1, lodbApplData.CurrentRecord.FullFileName, lintdwExecTime, llongSize, _
                                    "ファイル削除失敗   " & AppGlobals.WebClient.LastErrorMessage, "")
                    DeleteFolderLogical = -1
                    Exit Function
                End If

                ' The success entry, code 2, is written before the database row is updated.
                lintDelCnt = TransferLogQueries.InsertTransferLog(2, lodbApplData.CurrentRecord.FullFileName, lintdwExecTime, llongSize, "", "")

                '論理削除としてレコードを更新
                lodbApplData.CurrentRecord.WorkNo = 0
                lodbApplData.CurrentRecord.WorkFlag = 2
                lodbApplData.CurrentRecord.FileUpdated = ""
                lodbApplData.CurrentRecord.FileSize = 0
                lodbApplData.CurrentRecord.WebSize = 0
                lodbApplData.CurrentRecord.Lot = lstrLot
                lodbApplData.CurrentRecord.ClientName = Environment.MachineName
                ' History is appended to, not replaced; a History of "X," becomes "X,D<lot>,".
                lodbApplData.CurrentRecord.History &= "D" & lstrLot & ","
                lodbApplData.CurrentRecord.ErrorMessage = ""
                lodbApplData.CurrentRecord.IsEnabled = "0"

                ' A negative UpdateCurrent result stops the run with -1. The web call for this row
                ' has already run, so that file's web state and its row differ.
                lintDelCnt = lodbApplData.UpdateCurrent()
                If lintDelCnt < 0 Then
                    lintErrCnt = lintErrCnt + 1
                    MessageBox.Show("＜＜ エラー ＞＞" & vbCrLf & vbCrLf & "フォルダ削除処理。" & vbCrLf & _
                                    "DBの更新に失敗しました。" & vbCrLf & vbCrLf & _
                                    lintdwlrecs & " : " & Path.GetFileName(lodbApplData.CurrentRecord.FullFileName), _
                                    "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    m_cmnFunc.SetLabelText("", fpoMsgLbl)
                    m_cmnFunc.SetLabelText("" & lintdwlrecs, fpoMsgLbl1)
                    DeleteFolderLogical = -1
                    Exit Function
                End If
            End While

            '終了処理
            lintDelCnt = lodbApplData.CloseReader()

        Catch lexcpErr As Exception
            ' Unlike RestoreFolderFiles, the exception is not rethrown. It is shown in a dialog
            ' and the function returns -1.
            lintDelCnt = lodbApplData.CloseReader()
            MessageBox.Show("＜＜ エラー ＞＞" & vbCrLf & vbCrLf & "フォルダ削除処理。" & vbCrLf & vbCrLf & lexcpErr.Message, _
                            "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            DeleteFolderLogical = -1
            Exit Function
        End Try

        m_cmnFunc.SetLabelText("フォルダ削除 成功", fpoMsgLbl)
        m_cmnFunc.SetLabelText("件数= " & lintdwlrecs, fpoMsgLbl1)   '総件数ボックスへセット
        MessageBox.Show("フォルダ  削除  完了" & vbCrLf & vbCrLf & "件数= " & lintdwlrecs, "", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Returns the number of rows marked deleted. Zero-row and cancelled cases have already
        ' returned 0.
        DeleteFolderLogical = lintdwlrecs

        Exit Function

    End Function

    '' --------------------------------------------------------------------------------
    ''   機能     :  Main Folder一括 物理削除 処理
    ''   引数     :  int        plMsqOrder      -  I   : MyServer Order
    ''   　       :  string     pstrStartFolder - I : フォルダコード 
    ''   　       :  string     pstrFRFolder    - I : 削除するフォルダ 
    ''   　       :  Label      fpoMsgLbl   -  I   : Msg Label
    ''   戻り値   :  1= 成功、0= 中止、-1= エラー
    ''   機能説明 :  サーバーの指定されたフォルダーを、Webから物理削除する
    ''   備考     :  
    '' --------------------------------------------------------------------------------
    Function DeleteFolderPhysical(ByVal plMsqOrder As Integer, ByVal pstrStartFolder As String, ByVal pstrFRFolder As String, _
                              Optional ByRef fpoMsgLbl As Label = Nothing, Optional ByRef fpoMsgLbl1 As Label = Nothing) As Integer
        ' Also reused as the status of each later web, log and database call.
        Dim lintDelKakunin As Integer
        Dim lbcolDelCnt As Integer
        Dim lstrSQL As String
        ' Stays 0; it is passed as the size in both transfer-log entries.
        Dim lintdwlrecs As Long               'rec数
        Dim lintdwExecTime As Integer

        Dim lstrServerKey As String = m_clsEnCode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(plMsqOrder).BasePath)   'server key
        Dim lintdwStartTime As Integer
        Dim lintErrCnt As Integer = 0                       'Function完了時のエラーcnt計
        Dim lstrMsgWork As String = ""

        lstrSQL = ""
        lbcolDelCnt = 0
        ' Only the folder path is lowercased. pstrStartFolder is compared against p_code after a
        ' Trim.
        pstrFRFolder = pstrFRFolder.ToLower().Trim()

        m_cmnFunc.SetLabelText("", fpoMsgLbl)
        m_cmnFunc.SetLabelText("", fpoMsgLbl1)

        '処理中メッセージ
        m_cmnFunc.SetLabelText("フォルダ 物理削除 開始", fpoMsgLbl)

        '確認ダイアログ
        lintDelKakunin = MessageBox.Show("＜＜ 物理削除 ＞＞" & vbCrLf & vbCrLf & _
                        "サーバのファイルを、フォルダごと、物理的に削除します。" & vbCrLf & vbCrLf & _
                        "削除フォルダ=" & pstrFRFolder & vbCrLf & vbCrLf & vbCrLf & _
                        "注意）復活させることは出来ません。" & vbCrLf, _
                         "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Clears the "start" label before returning the default 0.
        If lintDelKakunin <> MsgBoxResult.Yes Then
            m_cmnFunc.SetLabelText("", fpoMsgLbl)
            Exit Function
        End If

        'Web接続の準備
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(plMsqOrder), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

        '削除フォルダ名の生成
        Dim lstrSRVPD_Name As String = m_clsEnCode.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(plMsqOrder).BackupSuffix.Trim & "/" & AppGlobals.WebClient.NormalizePath(pstrFRFolder), "/")

        lintdwStartTime = Environment.TickCount And Integer.MaxValue

        ' One DeleteDirectory call removes the whole web folder; a negative result means failure.
        lbcolDelCnt = AppGlobals.WebClient.DeleteDirectory(lstrSRVPD_Name, Nothing, False)

        lintdwExecTime = (Environment.TickCount And Integer.MaxValue) - lintdwStartTime
        lintdwlrecs = 0

        ' On failure the dialog shows the HTTP-style status and error text, a -1 entry is logged,
        ' and -1 is returned before any database row is touched.
        If lbcolDelCnt < 0 Then
            MessageBox.Show("＜＜ エラー＞＞" & vbCrLf & vbCrLf & vbCrLf & "フォルダの削除に失敗しました。" & vbCrLf & vbCrLf & _
                            "Status=" & CInt(AppGlobals.WebClient.StatusCode) & vbCrLf & _
                            "Error =" & AppGlobals.WebClient.LastErrorMessage & vbCrLf & vbCrLf, _
                            "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lbcolDelCnt = TransferLogQueries.InsertTransferLog(-1, pstrFRFolder, lintdwExecTime, lintdwlrecs, "フォルダ物理削除 失敗   " & AppGlobals.WebClient.LastErrorMessage, "")
            m_cmnFunc.SetLabelText("フォルダ 物理削除 失敗", fpoMsgLbl)
            Return -1
        End If

        lbcolDelCnt = TransferLogQueries.InsertTransferLog(2, pstrFRFolder, lintdwExecTime, lintdwlrecs, "", "")

        ' Deletes the matching rows whatever their enabled value, so rows already logically
        ' deleted are removed as well.
        lstrSQL = ""
        lstrSQL += "delete  from dav010 "
        lstrSQL = lstrSQL + "where  s_name ='" & lstrServerKey.Trim().Replace("'", "''") & "' "
        lstrSQL = lstrSQL + "  and  p_code ='" & pstrStartFolder.Trim().Replace("'", "''") & "' "
        lstrSQL = lstrSQL + "  and  fullfname like '" & pstrFRFolder.Replace("'", "''") & "%' "
        lbcolDelCnt = m_dcRsvc.ExecuteSql(AppGlobals.MainConnection, lstrSQL, Nothing)
        ' Returns -1 without a message; by this point the web folder has already been deleted.
        If lbcolDelCnt < 0 Then
            Return -1
        End If

        '' ＜＜対象Tableのフォルダ削除＞＞
        lbcolDelCnt = PathRegistry.DeleteFolderRecords(lstrServerKey.Trim(), pstrStartFolder.Trim(), pstrFRFolder)

        m_cmnFunc.SetLabelText("フォルダ 物理削除 成功", fpoMsgLbl)
        m_cmnFunc.SetLabelText("", fpoMsgLbl1)

        MessageBox.Show("フォルダ  物理削除  完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' 1 means the web folder and its rows were removed; 0 means the user cancelled.
        Return 1

    End Function

End Module
