' Backs up up to three configured local folders to a WebDAV server and keeps a per-file database
' table in step with what was sent. RunFolderBackup drives a run: it checks path lengths, creates
' the shared AppGlobals.WebClient, runs each slot's optional batch file, and hands each slot to
' BackupFolderRows. BackupFolderRows clears the table's work flags for that folder, walks it
' recursively through BackupFolderFiles and BackupFolderFilesSub, and, when sync is on, marks rows
' the walk did not touch as deleted. Each matching file goes through UploadFile and
' UploadFileCore, which skip unchanged files by date, build an archived copy in the temp folder,
' upload it and then update or insert its row. Errors are counted through ByRef counters; their
' text goes to the caller's mainErrMsg when that object is set, and otherwise mostly to message
' boxes. UploadFileCore reads AppGlobals.WebClient, so that global must be set before it is
' called.
Imports System.IO

Module BackupModule
    ''' <summary>
    ''' These helper instances are shared across the module's methods for label text, time stamps,
    ''' file pattern matching and path forms, so every call in one run uses the same objects.
    ''' </summary>
    Dim clsMain As New BackupSettings
    Dim clsFile As New FileCollector
    Dim clsDb As New DbCommandRunner
    Dim clsPath As New PathBuilder

    'アップロード処理（フォルダ以下再帰処理)
    Public Function RunFolderBackup(ByVal ifolder As Integer, _
                                    ByRef nUpSize As Long, _
                                    ByRef nLocalSize As Long, _
                                    ByRef nFileCount As Integer, _
                                    ByRef nErrCount As Integer, _
                                    ByRef mainErrMsg As Object, _
                                    ByRef nWebIndex As Integer, _
              Optional ByRef lblAct As System.Windows.Forms.Label = Nothing, _
              Optional ByRef lblSub As System.Windows.Forms.Label = Nothing, _
              Optional ByRef blnUp As Boolean = True, _
              Optional ByVal bln_BaseMk As Boolean = False) As Integer

        ' Returns 0 without touching any counter when the server slot has no base path. Otherwise
        ' the result is 1 for a finished run, or a negative code from the length check or from a
        ' stopped or failed folder walk. The four size and count outputs only hold full totals
        ' when the run reaches its end; an early return leaves them partly filled.
        If StartupModule.Ini.Settings.Servers(ifolder).BasePath.Trim = "" Then Return 0

        Dim clsOdbc As New OdbcRecordStore(AppGlobals.MainConnection)
        Dim nRtn As Integer
        Dim errMsg As String
        Dim nExitCode As Integer
        ' Collects errors found by this module (batch files, SQL, missing or failed files) so they
        ' can be added to the web client's own error count at the end.
        Dim work_nErrCount_f As Integer = 0

        errMsg = ""
        nRtn = 0
        nExitCode = 0

        Dim sFolderTokutei As String = StartupModule.Ini.Settings.Servers(ifolder).BackupSuffix
        ' One lot stamp is taken per run and passed to every file, so all rows written in this run
        ' share the same Lot value and history token.
        Dim sLot As String = clsMain.bmfGetTimeStamp()

        'ファイル名長さチェック
        Dim nIndex As Integer
        ' The length check runs only for server slot 0, over the three folder slots, before any
        ' counter is reset or folder settings are loaded. The first failing slot ends the run with
        ' its negative result, so no batch file or upload runs at all. For example, a slot holding
        ' a 260-character path makes CheckFileNameLength return -1, and RunFolderBackup returns
        ' -1.
        If ifolder = 0 Then
            For nIndex = 0 To 2
                If FolderSettings.FolderSlots(nIndex).FolderPath.Trim <> "" Then
                    nRtn = CheckFileNameLength(FolderSettings.FolderSlots(nIndex).FolderPath.Trim, FolderSettings.FolderSlots(nIndex).ExcludeMask.Trim, _
                                               FolderSettings.FolderSlots(nIndex).IncludeMask.Trim, work_nErrCount_f, mainErrMsg, lblSub, blnUp)
                    If nRtn < 0 Then
                        Return nRtn
                    End If
                End If
            Next
        End If

        ' nLocalSize and nFileCount are only added to by BackupFolderRows, never assigned, so they
        ' must start at zero for each run.
        nUpSize = 0
        nLocalSize = 0
        nFileCount = 0
        nErrCount = 0

        ' Loads the folder settings from the ini path, so the batch loop and the uploads below
        ' read the slot values as loaded here.
        nRtn = FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)

        'フォルダバックアップ開始
        clsMain.SetLabelText(lblSub, "フォルダーバックアップ開始。。")

        ' The client is kept in AppGlobals.WebClient because UploadFileCore and the deleted-file
        ' pass reach it there rather than by parameter. Its byte and error counters are read back
        ' at the end of the run, and the global is then cleared.
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(ifolder), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        AppGlobals.WebClient.ShowProgress = blnUp

        'バックアップバッチ（前段）の実行
        Dim nBatIndex As Integer
        ' Each of the three slots is handled on its own. A slot with an empty folder path is
        ' skipped. A slot whose batch file is missing or cannot be started is counted as an error
        ' and skipped. Otherwise the folder is backed up, unless the batch exit code is negative.
        For nBatIndex = 0 To 2
            If FolderSettings.FolderSlots(nBatIndex).FolderPath.Trim <> "" Then

                ' Reset for each slot, so a slot without a batch file always goes on to the backup
                ' with exit code 0.
                nExitCode = 0
                ' The trimmed path is written back into the shared slot.
                FolderSettings.FolderSlots(nBatIndex).BatchFile = FolderSettings.FolderSlots(nBatIndex).BatchFile.Trim

                If FolderSettings.FolderSlots(nBatIndex).BatchFile.Trim <> "" Then

                    clsMain.SetLabelText(lblSub, CStr(nBatIndex + 1) & "バッチファイル実行 中。。File=" & FolderSettings.FolderSlots(nBatIndex).BatchFile)

                    ' A missing batch file shows a dialog even when mainErrMsg is set, then moves
                    ' on to the next slot without backing this folder up.
                    If Not System.IO.File.Exists(FolderSettings.FolderSlots(nBatIndex).BatchFile) Then
                        work_nErrCount_f += 1
                        errMsg = "バッチファイルが存在しませんでした。" & vbNewLine & "ファイル名=" & FolderSettings.FolderSlots(nBatIndex).BatchFile
                        ' mainErrMsg is an Object passed ByRef. When the caller passed a
                        ' non-Nothing value, each new error text replaces it, so after a run it
                        ' holds only the last message.
                        If Not IsNothing(mainErrMsg) Then
                            mainErrMsg = errMsg
                        End If
                        MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        StartupModule.Log.WriteLog(2, " BkUp_UpLoad_mainFolder エラー " & vbNewLine & errMsg, "")
                        Continue For
                    End If
                    Try
                        Dim objPsi As System.Diagnostics.ProcessStartInfo
                        Dim objProc As System.Diagnostics.Process

                        objPsi = New System.Diagnostics.ProcessStartInfo
                        objPsi.FileName = FolderSettings.FolderSlots(nBatIndex).BatchFile
                        objPsi.Arguments = "" 'コマンド引数
                        objPsi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

                        ' The batch runs hidden with no arguments, and this thread blocks until it
                        ' exits, so the folder is read only after the batch has finished.
                        objProc = System.Diagnostics.Process.Start(objPsi)

                        objProc.WaitForExit()

                        nExitCode = objProc.ExitCode

                    Catch ex As Exception
                        '^-- 例外が発生した時の処理
                        work_nErrCount_f += 1
                        ' A failure to start or wait on the batch counts as an error and skips the
                        ' slot, the same as a missing file.
                        errMsg = "バッチファイルの実行に失敗" & vbNewLine & "ファイル名=" & FolderSettings.FolderSlots(nBatIndex).BatchFile & vbNewLine & ex.Message
                        If Not IsNothing(mainErrMsg) Then
                            mainErrMsg = errMsg
                        End If
                        MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        nExitCode = -99999

                        StartupModule.Log.WriteLog(2, "BkUp_UpLoad_mainFolder エラー" & vbNewLine & errMsg, "")
                        Continue For
                    End Try
                End If

                ' Only a negative exit code blocks the backup; 0 and any positive code count as
                ' success. Here the dialog is shown only when mainErrMsg is Nothing, unlike the
                ' two checks above, and the log level is 1.
                If nExitCode < 0 Then
                    '^-- エラー終了

                    work_nErrCount_f += 1
                    errMsg = "バックアップバッチの実行に失敗 エラーを返した BatErrCode=" & nExitCode & vbNewLine & "ファイル名=" & FolderSettings.FolderSlots(nBatIndex).BatchFile & vbNewLine
                    If Not IsNothing(mainErrMsg) Then
                        mainErrMsg = errMsg
                    Else
                        MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                    StartupModule.Log.WriteLog(1, "BkUp_UpLoad_mainFolder 注意" & vbNewLine & errMsg, "")

                Else
                    '^-- 正常終了　バックアップ処理へ

                    'アップロード処理　フォルダ指定
                    nRtn = BackupFolderRows(ifolder, StartupModule.Ini.Settings.Servers(ifolder).BasePath, nLocalSize, nFileCount, nBatIndex + 1, _
                                            sLot, FolderSettings.FolderSlots(nBatIndex).FolderPath.Trim, FolderSettings.FolderSlots(nBatIndex).ExcludeMask.Trim, _
                                            FolderSettings.FolderSlots(nBatIndex).IncludeMask.Trim, sFolderTokutei, work_nErrCount_f, mainErrMsg, nWebIndex, lblAct, lblSub, blnUp)
                    ' Slot numbers passed down are 1 to 3 (nBatIndex + 1) and become the WorkNo on
                    ' each row. Only -99998 (folder missing) and -99999 (stop requested) end the
                    ' whole run. A -1 from the flag-clearing SQL just moves on to the next slot.
                    If nRtn <= -99998 Then
                        Return nRtn
                    End If

                End If
            End If
        Next nBatIndex

        ' When bln_BaseMk is set, the database file in the work folder is also uploaded, to a
        ' remote path built from this slot's BackupSuffix. A failure only shows a dialog; it
        ' changes neither the return value nor the error count.
        If bln_BaseMk Then

            'Fonline.mdb をバックアップ
            Dim sCurDir As String = clsPath.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(ifolder).BackupSuffix.Trim & "/^~!ac", "/")

            Dim fnBaseMk As String = AppGlobals.WorkFolder & "Fonline.mdb"

            nRtn = AccessBackup.UploadAccessFile(ifolder, 0, sCurDir, fnBaseMk, AppGlobals.MainDbPassword, errMsg, lblSub)
            If nRtn < 0 Then
                MessageBox.Show("bakupOnline.mdb のバックアップに失敗しました。" & vbNewLine & errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End If

        clsMain.SetLabelText(lblSub, "")

        ' nUpSize is what the client counted as sent. nLocalSize sums the lengths of local files
        ' whose UploadFile result was 0 or 1, unchanged files included, so the two totals measure
        ' different things.
        nUpSize = AppGlobals.WebClient.BytesUploaded         '転送バイトサイズ
        ' Total errors are the web client's count plus the ones this module counted. For example,
        ' a client count of 2 and a module count of 4 give nErrCount = 6.
        nErrCount = AppGlobals.WebClient.ErrorCount + work_nErrCount_f

        StartupModule.Log.WriteLog(0, "フォルダバックアップ処理終了", _
                                    "エラー数=" & nErrCount & vbNewLine & _
                                    "ファイル数=" & nFileCount & vbNewLine & _
                                    "ローカルサイズ=" & nLocalSize & vbNewLine & _
                                    "転送サイズ=" & nUpSize & vbNewLine)

        ' Clearing the global ends this run's client, so any later upload call needs a new client
        ' set first.
        AppGlobals.WebClient = Nothing

        Return 1
    End Function

    'ファイル名長さチェック
    Public Function CheckFileNameLength(ByVal BaseFolder As String, ByVal notinPass As String, ByVal wildcard As String, _
                                        ByRef nErrCount As Integer, ByRef mainErrMsg As Object, _
                                        Optional ByRef lblAct As System.Windows.Forms.Label = Nothing, _
                                        Optional ByRef blnUp As Boolean = True) As Integer

        ' Checks one folder tree for full paths longer than 250 characters without renaming
        ' anything. Returns 1 when all paths pass, and -1 after counting, logging and showing the
        ' failure. mainErrMsg receives the text when set, but the dialog is shown either way.
        Dim errMsg As String = ""
        Dim blnRtn As Boolean

        Dim FindNotInWildCard As String = ""
        ' The four fixed exclusion patterns always come first, and the caller's list is appended
        ' after a comma, so user patterns can add exclusions but never remove these.
        ' BackupFolderRows builds the same list, so the check and the upload cover the same files.
        ' For example, notinPass "*.bak" gives "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz,*.bak".
        If notinPass = "" Then
            FindNotInWildCard = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz"
        Else
            FindNotInWildCard = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz," & notinPass
        End If

        Dim FindWildCard As String = ""
        ' A blank include mask means every file, and "*.*" is passed to the pattern splitter in
        ' that case.
        If wildcard.Trim = "" Then
            FindWildCard = "*.*"
        Else
            FindWildCard = wildcard.Trim
        End If

        ' blnImproper is False here, so long names are only reported, never shortened.
        blnRtn = CheckLongFileNames(BaseFolder, FindNotInWildCard, FindWildCard, False, lblAct)
        If Not blnRtn Then
            nErrCount += 1
            errMsg &= vbNewLine & "BkUp_UpLoad_mainFolder エラー" & vbNewLine & " 長過ぎるファイル名が存在します。"
            If Not IsNothing(mainErrMsg) Then
                mainErrMsg = errMsg
            End If
            StartupModule.Log.WriteLog(2, "ファイル名の長さチェック 失敗 on BkUp_UpLoad_mainFolder " & vbNewLine & errMsg, "")
            MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        Return 1

    End Function

    '+++++++++++
    'フォルダファイル　バックアップ(WEB更新)
    '+++++++++++
    Public Function BackupFolderRows(ByVal ifolder As Integer, _
                                     ByVal serverUrl As String, _
                                     ByRef nLocalSize As Long, _
                                     ByRef nFileCount As Integer, _
                                     ByVal myIndex As Integer, _
                                     ByVal sLot As String, _
                                     ByVal upFolderPass As String, _
                                     ByVal notinPass As String, _
                                     ByVal wildcard As String, _
                                     ByVal sFolderTokutei As String, _
                                     ByRef nErrCount As Integer, _
                                     ByRef mainErrMsg As Object, _
                                     ByRef nWebIndex As Integer, _
                                     Optional ByRef lblAct As System.Windows.Forms.Label = Nothing, _
                                     Optional ByRef lblSub As System.Windows.Forms.Label = Nothing, _
                                     Optional ByRef blnUp As Boolean = True) As Integer

        ' Backs up one slot's folder in three steps: reset the work flag of its rows, walk and
        ' upload the tree, then, when sync is on, mark rows the walk did not touch as deleted.
        ' Returns 1, -1 when the reset SQL fails, or the walk's -99998 or -99999 unchanged. On
        ' those early returns the deleted-file pass does not run, so rows of files the walk never
        ' reached are not marked deleted.
        Dim clsOdbc As New OdbcRecordStore(AppGlobals.MainConnection)
        Dim sql As String = ""
        Dim nRtn As Integer = 0
        Dim errMsg As String
        Dim nSubErrCount As Integer
        ' The server key built from the base URL is the s_name that scopes every query here. It is
        ' also the SiteName written on insert in UploadFileCore, so both must come from the same
        ' serverUrl.
        Dim sServer As String = clsPath.bzuMakeServerKey(serverUrl)
        Dim nSubFileCount As Integer
        Dim nSubSize As Long
        Dim FindNotInWildCard As String
        Dim FindWildCard As String

        clsMain.SetLabelText(CStr(myIndex) & "：" & StartupModule.Ini.Settings.ReservedText1 & "：フォルダ バックアップ DB検索開始", lblAct)
        clsMain.SetLabelText("", lblSub)

        '作業フラグクリア
        sql = ""
        ' Work flag values used in this module: 0 is set here before the walk, 1 means found
        ' unchanged, 3 re-uploaded, 4 newly inserted, and 2 marked deleted by the pass below. Rows
        ' are scoped by server key, p_code '0001' and a LIKE prefix of the folder's index path.
        ' Single quotes are doubled so a name containing one stays inside the SQL literal.
        sql = sql & "Update dav010 set wkfg = " & (0).ToString & " "
        sql = sql & "where s_name ='" & sServer.Trim.Replace("'", "''") & "' "
        sql &= "  and p_code ='0001' "
        sql = sql & "  and fullfname like '" & clsFile.ToIndexPath(upFolderPass).Replace("'", "''") & "%' "
        errMsg = ""
        nRtn = clsOdbc.ExecuteSql(sql, errMsg)
        If nRtn < 0 Then
            nErrCount += 1
            errMsg = errMsg & vbNewLine & "BkUp_UpLoad_mainFolder エラー" & vbNewLine & " SQL=" & sql
            If Not IsNothing(mainErrMsg) Then
                mainErrMsg = errMsg
            End If
            StartupModule.Log.WriteLog(2, "DB の作業フラグクリア 失敗 on BkUp_UpLoad_mainFolder " & vbNewLine & errMsg, "")
            MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        clsMain.SetLabelText(CStr(myIndex) & "：" & StartupModule.Ini.Settings.ReservedText1 & "：フォルダ バックアップ開始", lblAct)

        FindNotInWildCard = ""
        If notinPass = "" Then
            FindNotInWildCard = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz"
        Else
            FindNotInWildCard = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz," & notinPass
        End If

        FindWildCard = ""
        If wildcard.Trim = "" Then
            FindWildCard = "*.*"
        Else
            FindWildCard = wildcard.Trim
        End If

        nSubSize = 0
        nSubFileCount = 0
        nSubErrCount = 0
        ' The folder path is passed twice: once as the root used for relative names, and once as
        ' the folder to walk. Sub counters start at zero, so only this folder's totals are added
        ' to the caller's running sums. pcode "0001" must match the literal used in the SQL above
        ' and below.
        nRtn = BackupFolderFiles(ifolder, serverUrl, upFolderPass, upFolderPass, FindNotInWildCard, FindWildCard, sFolderTokutei, _
                                 nSubSize, nSubFileCount, "0001", myIndex, sLot, nSubErrCount, mainErrMsg, nWebIndex, lblAct, lblSub, blnUp)
        If nRtn <= -99998 Then
            Return nRtn
        End If

        nLocalSize += nSubSize
        nFileCount += nSubFileCount
        nErrCount += nSubErrCount

        '削除されたファイルの処理
        If StartupModule.Ini.Settings.SyncEnabled Then
            clsMain.SetLabelText(CStr(myIndex) & "削除されたファイル処理開始", lblAct)

            sql = ""
            sql &= "select * from dav010 "
            sql = sql & "where s_name ='" & sServer.Trim.Replace("'", "''") & "' "
            sql &= "  and p_code ='0001' "
            sql = sql & "  and fullfname like '" & clsFile.ToIndexPath(upFolderPass).Replace("'", "''") & "%' "
            sql = sql & "  and  wkfg = " & (0).ToString & " "
            sql &= "  and  enabled = '1' "
            sql &= " order by fullfname "
            ' The branches treat a negative result as an error, 0 as no rows (the reader is just
            ' closed), and a positive result as rows to walk.
            nRtn = clsOdbc.OpenReader(sql)
            If nRtn < 0 Then
                nErrCount += 1
                errMsg = "BkUp_UpLoad_mainFolder ClsODBC_dav010.データリーダ 作成エラー SQL=" & sql
                If Not IsNothing(mainErrMsg) Then
                    mainErrMsg = errMsg
                Else
                    MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                StartupModule.Log.WriteLog(2, "BkUp_UpLoad_mainFolder エラー" & vbNewLine & errMsg, "")
            ElseIf nRtn = 0 Then
                nRtn = clsOdbc.CloseReader()
            Else
                Try
                    ' Application.DoEvents keeps the form responsive during a long pass. Each
                    ' row's web file name is passed to UploadSplitFile with the slot's retry
                    ' count, and the row is then rewritten whatever that call returned.
                    Do While clsOdbc.ReadNext() = 1
                        Application.DoEvents()
                        clsMain.SetLabelText("削除ファイr処理 " & clsOdbc.CurrentRecord.FullFileName, lblAct)

                        nRtn = AppGlobals.WebClient.UploadSplitFile(clsOdbc.CurrentRecord.WebFileName, StartupModule.Ini.Settings.Servers(ifolder).RetryCount, mainErrMsg)

                        clsOdbc.CurrentRecord.WorkNo = myIndex
                        clsOdbc.CurrentRecord.WorkFlag = 2
                        clsOdbc.CurrentRecord.FileUpdated = ""
                        clsOdbc.CurrentRecord.FileSize = 0
                        clsOdbc.CurrentRecord.WebSize = 0
                        clsOdbc.CurrentRecord.Lot = sLot
                        clsOdbc.CurrentRecord.ClientName = Environment.MachineName
                        ' Deletes append to the history while uploads prepend to it. For example,
                        ' "IL1," becomes "IL1,DL2," when this run's lot is L2.
                        clsOdbc.CurrentRecord.History &= "D" & sLot & ","
                        clsOdbc.CurrentRecord.ErrorMessage = ""
                        ' IsEnabled "0" keeps the row out of later deleted-file queries, which
                        ' select only enabled = '1'.
                        clsOdbc.CurrentRecord.IsEnabled = "0"
                        nRtn = clsOdbc.UpdateCurrent()
                        If nRtn < 0 Then
                            nErrCount += 1
                            errMsg = "BkUp_UpLoad_mainFolder ClsODBC_dav010.データリーダ アップデートに失敗した。" & vbNewLine & "ファイル名=" & clsOdbc.CurrentRecord.FullFileName
                            StartupModule.Log.WriteLog(2, "BkUp_UpLoad_File Error" & vbNewLine & errMsg, "")
                            If Not IsNothing(mainErrMsg) Then
                                mainErrMsg = errMsg
                            Else
                                MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        End If
                    Loop
                    nRtn = clsOdbc.CloseReader()
                Catch ex As Exception
                    nRtn = clsOdbc.CloseReader()
                End Try
            End If
        End If

        clsOdbc.Dispose(False)
        Return 1

    End Function

    Private Function BackupFolderFiles(ByVal ifolder As Integer, ByVal serverUrl As String, ByVal baseFolderPass As String, ByVal upFolderPass As String, _
                                       ByVal FindNotInWildCard As String, ByVal FindWildCard As String, ByVal sFolderTokutei As String, _
                                       ByRef nLocalSize As Long, ByRef nUpFileCount As Integer, ByVal pcode As String, ByVal myIndex As Integer, _
                                       ByVal sLot As String, ByRef nErrCount As Integer, ByRef mainErrMsg As Object, ByRef nWebIndex As Integer, _
                                       Optional ByRef lblAct As System.Windows.Forms.Label = Nothing, _
                                       Optional ByRef lblSub As System.Windows.Forms.Label = Nothing, _
                                       Optional ByRef blnUp As Boolean = True) As Integer

        ' Checks that the folder exists, splits the pattern lists once, and starts the recursive
        ' walk. A missing folder returns -99998, which BackupFolderRows and RunFolderBackup both
        ' pass straight up, so one missing slot folder ends the whole run after its dialog.
        If Not System.IO.Directory.Exists(upFolderPass) Then
            nErrCount = nErrCount + 1
            MessageBox.Show("＜＜ フォルダ バックアップエラー ＞＞" & vbNewLine & vbNewLine & "指定されたフォルダが存在していません。" & vbNewLine & _
                          "作業を中止します。" & vbNewLine & vbNewLine & upFolderPass, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -99998
        End If

        Dim ParentDirRoot As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(upFolderPass)
        ' Splitting here rather than in the recursive method lets every directory level reuse the
        ' same arrays.
        Dim mArrayNotIn() As String = clsFile.SplitPatterns(FindNotInWildCard, True)
        Dim mArrayIn() As String = clsFile.SplitPatterns(FindWildCard, True)

        Return BackupFolderFilesSub(ifolder, serverUrl, baseFolderPass, ParentDirRoot, mArrayNotIn, mArrayIn, sFolderTokutei, _
                                    nLocalSize, nUpFileCount, pcode, myIndex, sLot, nErrCount, mainErrMsg, nWebIndex, lblAct, lblSub, blnUp)

    End Function

    Private Function BackupFolderFilesSub(ByVal ifolder As Integer, ByVal serverUrl As String, ByVal baseFolderPass As String, _
                                          ByVal ParentDirRoot As System.IO.DirectoryInfo, ByVal mArrayNotIn() As String, ByVal mArrayIn() As String, _
                                          ByVal sFolderTokutei As String, ByRef nLocalSize As Long, ByRef nUpFileCount As Integer, _
                                          ByVal pcode As String, ByVal myIndex As Integer, ByVal sLot As String, _
                                          ByRef nErrCount As Integer, ByRef mainErrMsg As Object, ByRef nWebIndex As Integer, _
                                          Optional ByRef lblAct As System.Windows.Forms.Label = Nothing, _
                                          Optional ByRef lblSub As System.Windows.Forms.Label = Nothing, _
                                          Optional ByRef blnUp As Boolean = True) As Integer

        ' Uploads the files of one directory, then recurses into each subdirectory with fresh sub
        ' counters that are added back after each call. Returns 1, or -99999 as soon as the stop
        ' check fires, here or in any subfolder.
        Dim pDirInfo As System.IO.DirectoryInfo
        Dim pFileInfo As System.IO.FileInfo
        Dim nRtn As Integer
        Dim nFileCount As Integer
        Dim errMsg As String = ""
        nRtn = 0
        nFileCount = 0
        Dim wk_baseFolderPass As String
        Dim folder As String
        Dim nSubErrCount As Integer
        Dim nSubFileCount As Integer
        Dim nSubSize As Long

        'ファイルバックアップアップロード開始
        For Each pFileInfo In ParentDirRoot.GetFiles

            ' The stop flag is checked before every file, so a stop request takes effect between
            ' files, not during an upload.
            If FileTransferModule.IsUpDnStopEnabled() Then
                Return -99999
            End If

            ' Counts every file in this directory, matched or not, and only feeds the label text.
            nFileCount += 1

            If clsFile.MatchesPatterns(pFileInfo.Name, mArrayNotIn, mArrayIn, True) Then

                ' UploadFile receives the root with any trailing backslash removed and lowered.
                baseFolderPass = clsMain.RemoveSuffix(baseFolderPass, "\").ToLower
                wk_baseFolderPass = System.IO.Path.GetDirectoryName(pFileInfo.FullName).ToLower
                folder = clsMain.RemovePrefix(wk_baseFolderPass, baseFolderPass)

                clsMain.SetLabelText(StartupModule.Ini.Settings.ReservedText1 & "：" & nWebIndex.ToString & " : " & CStr(nFileCount) & "：" & pFileInfo.Name, lblAct)

                ' errMsg here is a local String that starts as "", not Nothing, so inside
                ' UploadFileCore the IsNothing(mainErrMsg) tests are false. Messages land in this
                ' local, the dialogs that depend on a Nothing mainErrMsg are not shown, and the
                ' caller's mainErrMsg is not updated by per-file failures. nErrCount is passed
                ' ByRef, so per-file errors are counted directly.
                nRtn = UploadFile(ifolder, serverUrl, pFileInfo.FullName, pcode, myIndex, baseFolderPass, sLot, nErrCount, errMsg, lblSub)
                ' UploadFile returns 1 when sent, 0 when skipped and -1 on error. Sizes are added
                ' for both 1 and 0, but the count only rises for 1. For example, three files
                ' returning 1, 0 and -1 with lengths 10, 20 and 30 add 30 to nLocalSize and 1 to
                ' nUpFileCount.
                If nRtn >= 0 Then
                    nLocalSize += pFileInfo.Length
                    nUpFileCount += nRtn
                End If

                clsMain.SetLabelText("", lblAct)
                clsMain.SetLabelText("", lblSub)

            End If
        Next

        For Each pDirInfo In ParentDirRoot.GetDirectories
            nSubSize = 0
            nSubFileCount = 0
            nSubErrCount = 0

            ' Sub totals are added before the stop test, so a stop still reports what was done
            ' before it.
            nRtn = BackupFolderFilesSub(ifolder, serverUrl, baseFolderPass, pDirInfo, mArrayNotIn, mArrayIn, sFolderTokutei, nSubSize, nSubFileCount, _
                                        pcode, myIndex, sLot, nSubErrCount, mainErrMsg, nWebIndex, lblAct, lblSub, blnUp)
            nLocalSize += nSubSize
            nUpFileCount += nSubFileCount
            nErrCount += nSubErrCount
            ' A stop seen in a subfolder ends this level too.
            If nRtn = -99999 Then
                Return nRtn
            End If

        Next pDirInfo

        clsMain.SetLabelText("", lblAct)
        clsMain.SetLabelText("", lblSub)
        Return 1       'バックアップ処理成功

    End Function

    'アップロード/バックアップ
    Public Function UploadFile(ByVal ifolder As Integer, ByVal serverUrl As String, ByVal filepass As String, ByVal pcode As String, _
                               ByVal workNo As Integer, ByVal baseFolderPass As String, ByVal sLot As String, ByRef nErrCount As Integer, _
                               Optional ByRef mainErrMsg As Object = Nothing, _
                               Optional ByRef lblSub As System.Windows.Forms.Label = Nothing) As Integer

        ' Wraps UploadFileCore with a progress name. The global upload counter is raised before
        ' the call, and CurrentUploadName holds "HostPrefix:count:file name" only while the call
        ' runs. For example, prefix "PC1", counter 4 and file a.txt give "PC1:5:a.txt".
        ' UploadFileCore's result is returned unchanged.
        Dim rtnValue As Integer = 0

        AppGlobals.UploadedCount += 1
        AppGlobals.CurrentUploadName = AppGlobals.HostPrefix & ":" & AppGlobals.UploadedCount.ToString & ":" & System.IO.Path.GetFileName(filepass)

        rtnValue = UploadFileCore(ifolder, serverUrl, filepass, pcode, workNo, baseFolderPass, sLot, nErrCount, mainErrMsg, lblSub)

        AppGlobals.CurrentUploadName = ""
        Return rtnValue

    End Function

    Private Function UploadFileCore(ByVal ifolder As Integer, ByVal serverUrl As String, ByVal filepass As String, ByVal pcode As String, _
                                    ByVal workNo As Integer, ByVal baseFolderPass As String, ByVal sLot As String, ByRef nErrCount As Integer, _
                                    Optional ByRef mainErrMsg As Object = Nothing, _
                                    Optional ByRef lblSub As System.Windows.Forms.Label = Nothing) As Integer

        ' Sends one local file and records it. Returns 1 when uploaded, 0 when skipped as
        ' unchanged or outside the registered folders, and -1 on any failure. Order: check the
        ' local file and the refused folders, optionally read the remote entry, check the
        ' registered folders, compare dates with the database row, ensure the remote folder, build
        ' the archive in the temp folder, upload it, delete the archive, then update or insert the
        ' row. Most exits write a transfer log entry: status -1 for failure, 1 for skipped, 2 for
        ' success.
        Dim clsOdbc As OdbcRecordStore
        Dim rec As OdbcRecordStore.FileRecord
        Dim nFound As Integer
        Dim localFile As System.IO.FileInfo
        Dim zipFile As System.IO.FileInfo
        Dim nRtn As Integer
        Dim upTime As Integer
        Dim sServer As String
        Dim upStart As Integer
        Dim upSize As Long
        Dim endTick As Integer
        Dim webEntry As WebDavClient.RemoteEntry
        Dim fileExt As String
        Dim fileNameOnly As String
        Dim localDateKey As String
        Dim localDateText As String
        Dim startTick As Integer
        Dim sMsg As String
        Dim zipPath As String

        ' The remote path is built from the lowered index form of the local path under the slot's web folder. The
        ' compression extension is added only after the folder step below.
        Dim webPath As String = clsPath.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(ifolder).BackupSuffix.Trim & "/" & _
                                                           AppGlobals.WebClient.NormalizePath(clsFile.ToIndexPath(filepass).Trim.ToLower), "/")
        sServer = clsPath.bzuMakeServerKey(serverUrl)
        sMsg = ""
        nRtn = 0
        zipPath = ""
        fileNameOnly = System.IO.Path.GetFileNameWithoutExtension(filepass)
        fileExt = System.IO.Path.GetExtension(filepass)
        ' TickCount is masked with Integer.MaxValue to drop the sign bit, keeping stamps
        ' non-negative after the counter passes Integer.MaxValue. Elapsed times are differences of
        ' two masked stamps. For example, a TickCount of -5 gives 2147483643.
        startTick = Environment.TickCount And Integer.MaxValue

        Dim zipExt As String
        webEntry = Nothing
        zipExt = ""
        ' zipExt is the archive extension for the configured ArchiveMode. It is added to the temp
        ' file name and, after the folder step, to the remote path.
        zipExt = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)

        StartupModule.Log.WriteLog(0, "ファイルアップロード処理 開始 " & filepass, "")
        StartupModule.Log.WriteTrace("File Up開始 " & filepass)

        clsMain.SetLabelText(lblSub, " ローカルファイル存在確認中。 ")
        localDateKey = ""
        localDateText = ""

        'アップロードファイルオブジェクト作成
        localFile = New System.IO.FileInfo(filepass)
        ' The yyMMddHHmmss key is fixed-width and zero padded, so comparing two keys as strings
        ' orders them by time, which the date check below relies on. The text form feeds messages
        ' and ReferenceUpdated; its "/" is the current culture's date separator.
        If localFile.Exists Then
            localDateKey = localFile.LastWriteTime.ToString("yyMMddHHmmss")
            localDateText = localFile.LastWriteTime.ToString("yy/MM/dd HH:mm:ss")
        Else
            '指定されたファイルがありません！
            nErrCount += 1
            Dim work_mainErrMsg As String = "指定されたファイルが、存在しません。" & vbNewLine & "ファイル名=" & filepass
            StartupModule.Log.WriteError(2, "ファイル存在確認 失敗 Error" & vbNewLine & work_mainErrMsg, "")
            FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
            ' The dialog appears only when the caller passed no mainErrMsg and this is server slot
            ' 0; otherwise the text is stored or only logged. The same rule holds for the two
            ' folder checks below.
            If Not IsNothing(mainErrMsg) Then
                mainErrMsg = work_mainErrMsg
            ElseIf ifolder = 0 Then
                MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            clsMain.SetLabelText(lblSub, "")
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, work_mainErrMsg, "")
            Return -1
        End If

        'ダウンロードフォルダのファイルは不可
        If filepass.IndexOf(AppGlobals.DownloadFolder.Trim) = 0 Then
            nErrCount += 1
            Dim work_mainErrMsg As String = "ダウンロードフォルダのファイルは、アップロードできません" & vbNewLine & "ファイル名=" & filepass
            StartupModule.Log.WriteError(2, "フォルダ不正 失敗 Error" & vbNewLine & work_mainErrMsg, "")
            FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
            If Not IsNothing(mainErrMsg) Then
                mainErrMsg = work_mainErrMsg
            ElseIf ifolder = 0 Then
                MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            clsMain.SetLabelText(lblSub, "")
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, work_mainErrMsg, "")
            Return -1
        End If

        'システムの作業フォルダのファイルは不可
        If filepass.IndexOf(AppGlobals.WorkFolder.Trim) = 0 Then
            nErrCount += 1
            Dim work_mainErrMsg As String = "システムの作業フォルダのファイルは、アップロードできません" & vbNewLine & "ファイル名=" & filepass
            StartupModule.Log.WriteError(2, "フォルダ不正 失敗 Error" & vbNewLine & work_mainErrMsg, "")
            FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
            If Not IsNothing(mainErrMsg) Then
                mainErrMsg = work_mainErrMsg
            ElseIf ifolder = 0 Then
                MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            clsMain.SetLabelText(lblSub, "")
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, work_mainErrMsg, "")
            Return -1
        End If

        StartupModule.Log.WriteLog(0, "wkWebFileName の存在確認 " & filepass, "")
        ' The remote entry is fetched only for slot 0 with file sharing on, and webEntry is then
        ' used by the date comparison below. A failure here shows a dialog whatever mainErrMsg
        ' holds, and overwrites mainErrMsg with the client's last error.
        If StartupModule.Ini.Settings.FileShareEnabled And ifolder = 0 Then
            nRtn = AppGlobals.WebClient.GetEntry(webPath, webEntry, Nothing, False, Nothing)
            If nRtn < 0 Then
                mainErrMsg = AppGlobals.WebClient.LastErrorMessage
                StartupModule.Log.Write(2, "Web DownLoad Error " & webPath, "")
                StartupModule.Log.WriteDetail("WebFile存在確認エラー" & vbNewLine & vbNewLine & "Err=" & mainErrMsg)
                StartupModule.Log.WriteEnd()
                clsMain.SetLabelText(lblSub, "")
                nRtn = TransferLogQueries.InsertTransferLog(-1, clsFile.NormalizePath(filepass), 0, 0, "WebFile存在確認エラー   " & mainErrMsg, "")
                MessageBox.Show("Webファイル存在確認エラー" & vbNewLine & vbNewLine & "File=" & webPath & vbNewLine & "" & vbNewLine & "" & vbNewLine & _
                                mainErrMsg & vbNewLine, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        End If

        '登録されたフォルダ以外のファイルは送信不可
        If StartupModule.Ini.Settings.FileShareEnabled Then
            Dim blnFound As Boolean = False
            Dim nIndex As Integer
            For nIndex = 0 To 2
                If FolderSettings.FolderSlots(nIndex).FolderPath.Trim <> "" AndAlso _
                   filepass.ToLower.IndexOf(FolderSettings.FolderSlots(nIndex).FolderPath.Trim.ToLower) >= 0 Then
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then
                clsMain.SetLabelText(lblSub, "")
                sMsg = "送信できません。ファイルを共有する場合、誤送信を避ける為、登録されたフォルダ以外のファイルは送信できません。 File=" & fileNameOnly & fileExt
                StartupModule.Log.WriteLog(0, sMsg, "")
                FileTransferModule.WriteLogEntry(0, serverUrl, fileNameOnly & fileExt & "           ファイルを共有する場合、誤送信を避ける為、登録されたフィルだ以外のファイルは送信できません。", 1)
                If IsNothing(mainErrMsg) AndAlso ifolder = 0 Then
                    MessageBox.Show("送信できません。" & vbNewLine & "ファイルを共有する場合、誤送信を避ける為、登録されたフォルダ以外のファイルは送信できません。" & vbNewLine & _
                                    "詳細設定_「フォルダ」タブで、アップロードするフォルダを指定して下さい。" & vbNewLine & vbNewLine & "File：" & filepass & vbNewLine, _
                                    "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                nRtn = TransferLogQueries.InsertTransferLog(1, filepass, 0, 0, "ファイルを共有する場合、誤送信を避ける為、登録されたフォルダ以外のファイルは送信できません。", "")
                Return 0
            End If
        End If

        'DBとの更新日時チェック
        StartupModule.Log.WriteLog(0, "DBとの更新日時チェック " & filepass, "")
        clsMain.SetLabelText(lblSub, " DBとの更新日時チェック中。 ")
        clsOdbc = New OdbcRecordStore(AppGlobals.MainConnection)
        rec = Nothing
        ' The path is lowered before lookup, matching the lowered FullFileName written on insert
        ' below. From here on filepass is the index key; the file itself is read through localFile.
        filepass = clsFile.ToIndexPath(filepass).Trim.ToLower
        ' The row key is the server key, pcode and the lowered index path. nFound > 0 means a row
        ' exists and rec holds it; otherwise rec is filled from scratch in the insert branch.
        nFound = clsOdbc.GetRecordByKey(sServer, pcode, filepass, rec)
        If nFound > 0 Then
            If StartupModule.Ini.Settings.FileShareEnabled Then
                Dim dtDb As DateTime
                Dim dtWeb As DateTime
                dtDb = Nothing
                Try
                    ' If the stored date text cannot be parsed, dtDb keeps its default DateTime
                    ' value and the comparison goes ahead with it.
                    dtDb = DateTime.Parse(clsMain.ToDateText(rec.FileUpdated))
                Catch ex As Exception
                End Try
                dtWeb = webEntry.ModifiedAt
                ' A negative result, compared within AppGlobals.DateTolerance, is treated as "not
                ' changed" and returns 0 before the local date check runs.
                nRtn = clsMain.CompareDates(dtDb, dtWeb, AppGlobals.DateTolerance, 0)
                If nRtn < 0 Then
                    clsMain.SetLabelText(lblSub, "")
                    sMsg = "変更、更新されていません。 File=" & fileNameOnly & fileExt
                    StartupModule.Log.WriteLog(0, sMsg, "")
                    FileTransferModule.WriteLogEntry(0, serverUrl, fileNameOnly & fileExt & "           変更、更新されていません。", 1)
                    If IsNothing(mainErrMsg) AndAlso ifolder = 0 Then
                        MessageBox.Show("更新されていません。" & vbNewLine & "バックアップの必要はありません。" & vbNewLine & vbNewLine & "File：" & _
                                        fileNameOnly & fileExt & vbNewLine & "UpDate：" & localDateText, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    clsOdbc.Dispose(False)
                    nRtn = TransferLogQueries.InsertTransferLog(1, filepass, 0, 0, "変更、更新されていません。", "")
                    Return 0
                End If
            End If

            ' A local key that sorts at or below the stored key means unchanged. For example, two
            ' keys that both end in ...0930 skip the file, while a local key ending in ...0931
            ' sorts higher and is uploaded.
            If localDateKey <= rec.FileUpdated Then
                ' WorkFlag 1 marks the row as seen, so the deleted-file pass in BackupFolderRows
                ' leaves it alone. If this update fails, the file counts as an error and returns
                ' -1.
                rec.WorkFlag = 1
                rec.ErrorMessage = ""
                nRtn = clsOdbc.UpdateRecord(rec)
                If nRtn < 0 Then
                    nErrCount += 1
                    Dim work_mainErrMsg As String = "dav010.wkfg = 1 の更新に失敗した。" & vbNewLine & "ファイル名=" & filepass
                    StartupModule.Log.WriteError(2, "BkUp_UpLoad_File Error" & vbNewLine & work_mainErrMsg, "")
                    FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
                    If Not IsNothing(mainErrMsg) Then
                        mainErrMsg = work_mainErrMsg
                    Else
                        MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    clsOdbc.Dispose(False)
                    nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, work_mainErrMsg, "")
                    Return -1
                End If

                clsMain.SetLabelText(lblSub, "")
                sMsg = "変更、更新されていません。 File=" & fileNameOnly & fileExt
                StartupModule.Log.WriteLog(0, sMsg, "")
                FileTransferModule.WriteLogEntry(0, serverUrl, fileNameOnly & fileExt, 1)
                ' This "unchanged" dialog also needs UpdateMessageDisplay on, unlike the
                ' sharing-date dialog above.
                If IsNothing(mainErrMsg) AndAlso StartupModule.Ini.Settings.UpdateMessageDisplay AndAlso ifolder = 0 Then
                    MessageBox.Show("更新されていません。" & vbNewLine & "バックアップの必要はありません。" & vbNewLine & vbNewLine & "File：" & _
                                    fileNameOnly & fileExt & vbNewLine & "UpDate：" & localDateText, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                clsOdbc.Dispose(False)
                nRtn = TransferLogQueries.InsertTransferLog(1, filepass, 0, 0, "", "")
                Return 0
            End If
        End If

        'Webに、フォルダ作成
        StartupModule.Log.WriteLog(0, "Webに、フォルダ作成 " & filepass, "")
        clsMain.SetLabelText(lblSub, " Webに、フォルダ作成 ")
        ' Runs against webPath before zipExt is added. A negative result stops the file with -1
        ' and a transfer-log entry carrying the client's last error.
        nRtn = AppGlobals.WebClient.CheckFileExists(webPath, Nothing, False, True)
        If nRtn < 0 Then
            nErrCount += 1
            StartupModule.Log.WriteError(3, "転送先フォルダ作成 失敗", "")
            StartupModule.Log.WriteDetail(CStr(mainErrMsg))
            FileTransferModule.WriteLogEntry(-1, serverUrl, "転送先フォルダ作成 失敗   " & webPath & "/" & fileNameOnly & fileExt, 1)
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, "転送先フォルダ作成 失敗   " & AppGlobals.WebClient.LastErrorMessage, "")
            Return -1
        End If

        '圧縮
        StartupModule.Log.WriteLog(0, "圧縮開始 " & filepass, "")
        clsMain.SetLabelText(lblSub, "  ファイル圧縮 中。。")
        ' The temp name is the file name, its original extension and the archive extension, placed
        ' in AppGlobals.TempFolder. Files with the same name from different folders therefore
        ' reuse one temp path in turn, and any leftover copy is deleted first.
        zipPath = clsFile.NormalizePath(AppGlobals.TempFolder & "\" & fileNameOnly & fileExt & zipExt)
        clsFile.DeleteFile(zipPath, 3)
        ' This call writes the archive at zipPath from the local file; its failure text arrives in
        ' mainErrMsg, which is then logged.
        nRtn = FileTransferModule.UploadFile(localFile.FullName, zipPath, mainErrMsg, lblSub)
        If nRtn < 0 Then
            nErrCount += 1
            StartupModule.Log.WriteError(2, "DB 暗号化、圧縮 Error", "")
            StartupModule.Log.WriteDetail(CStr(mainErrMsg))
            clsMain.SetLabelText(lblSub, "")
            FileTransferModule.WriteLogEntry(-1, serverUrl, "暗号化、圧縮 Error   " & fileNameOnly & fileExt, 1)
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, 0, 0, "圧縮暗号化失敗   " & mainErrMsg, "")
            Return -1
        End If

        zipFile = New System.IO.FileInfo(zipPath)
        ' Clearing read-only lets the archive be deleted after the upload and replaced on the next
        ' file of the same name.
        zipFile.IsReadOnly = False

        '転送
        StartupModule.Log.WriteLog(0, "転送開始 " & filepass, "")
        clsMain.SetLabelText(lblSub, "  Web UpLoad 中。。")
        ' Only now does the remote path gain the archive extension, so the remote copy is the
        ' archived form; an inserted row's WebFileName uses this extended path.
        webPath &= zipExt
        upStart = Environment.TickCount And Integer.MaxValue
        ' upTime covers only the transfer, while totalTime below runs from the start of this
        ' method. upSize is the archive's size, not the local file's.
        nRtn = AppGlobals.WebClient.UploadInParts(webPath, zipPath, StartupModule.Ini.Settings.Servers(ifolder).RetryCount, mainErrMsg)
        upTime = (Environment.TickCount And Integer.MaxValue) - upStart
        upSize = clsFile.GetFileSize(zipPath)
        If nRtn < 0 Then
            StartupModule.Log.WriteError(2, "Web UpLoad Error", "")
            StartupModule.Log.WriteDetail("ファイルアップロード 失敗" & vbNewLine & vbNewLine & "Err=" & mainErrMsg)
            FileTransferModule.WriteLogEntry(-1, serverUrl, "ファイルアップロード 失敗  " & webPath & " : " & fileNameOnly & fileExt & " : " & AppGlobals.WebClient.LastErrorMessage, 1)
            clsMain.SetLabelText(lblSub, "")
            nRtn = TransferLogQueries.InsertTransferLog(-1, filepass, upTime, upSize, "送信失敗   " & AppGlobals.WebClient.LastErrorMessage, "")
            Return -1
        End If

        Dim totalTime As Integer = (Environment.TickCount And Integer.MaxValue) - startTick
        nRtn = TransferLogQueries.InsertTransferLog(2, filepass, upTime, upSize, "", totalTime.ToString)

        '圧縮ファイル削除
        Try
            ' Cleanup after a successful upload. The read-only bit is cleared first because
            ' FileInfo.Delete refuses read-only files. Any error is ignored, since the upload has
            ' already succeeded and been logged.
            Dim delFile As New System.IO.FileInfo(zipPath)
            If delFile.Exists Then
                If (delFile.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    delFile.Attributes = FileAttributes.Normal
                End If
                delFile.Delete()
            End If
        Catch ex As Exception
        End Try

        'DB書込み
        StartupModule.Log.WriteLog(0, "DB書込み " & filepass, "")
        clsMain.SetLabelText(lblSub, " DBに更新結果 書込み中。 ")
        ' Existing rows become WorkFlag 3 with the new date key, size and lot, and "U" plus the
        ' lot goes in front of the history; FullFileName, WebFileName, SiteName and Code keep
        ' their stored values. For example, history "IL1," with lot L2 becomes "UL2,IL1,".
        If nFound > 0 Then
            rec.WorkNo = workNo
            rec.WorkFlag = 3
            rec.FileUpdated = localDateKey
            rec.FileSize = localFile.Length
            rec.WebSize = 0
            rec.Lot = sLot
            rec.BaseFolder = System.IO.Path.GetDirectoryName(rec.FullFileName)
            rec.ClientName = Environment.MachineName
            rec.History = "U" & sLot & "," & rec.History
            rec.ErrorMessage = ""
            rec.ReferenceUpdated = localDateText
            rec.ReferenceWebDate = DateTime.Now.ToString("yy/MM/dd HH:mm:ss")
            rec.IsEnabled = CStr(1)
            nRtn = clsOdbc.UpdateRecord(rec)
            If nRtn < 0 Then
                nErrCount += 1
                Dim work_mainErrMsg As String = "dav010.wkfg = 1 の更新に失敗した。" & vbNewLine & "WebServer=" & sServer & "  ファイル名=" & filepass
                StartupModule.Log.WriteError(2, "BkUp_UpLoad_File Error" & vbNewLine & work_mainErrMsg, "")
                FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
                If Not IsNothing(mainErrMsg) Then
                    mainErrMsg = work_mainErrMsg
                Else
                    MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                clsOdbc.Dispose(False)
                Return -1
            End If
        Else
            ' New rows get WorkFlag 4 and history "I" plus the lot. FullFileName is the lowered
            ' index path, so the next lookup with the same key finds this row. WebSize is written
            ' as 0 in both branches.
            rec.SiteName = clsPath.bzuMakeServerKey(serverUrl)
            rec.Code = pcode
            rec.WorkNo = workNo
            rec.FullFileName = filepass.Trim.ToLower
            rec.WebFileName = AppGlobals.WebClient.NormalizePath(webPath)
            rec.FileUpdated = localDateKey
            rec.FileSize = localFile.Length
            rec.WebSize = 0
            rec.BaseFolder = System.IO.Path.GetDirectoryName(rec.FullFileName)
            rec.WorkFlag = 4
            rec.Lot = sLot
            rec.ClientName = Environment.MachineName
            rec.History = "I" & sLot & ","
            rec.ErrorMessage = ""
            rec.ReferenceUpdated = localDateText
            rec.ReferenceWebDate = DateTime.Now.ToString("yy/MM/dd HH:mm:ss")
            rec.Extra01 = ""
            rec.Extra02 = ""
            rec.Extra03 = ""
            rec.Extra04 = ""
            rec.Extra05 = ""
            rec.Extra06 = ""
            rec.Extra07 = ""
            rec.LockFlag = ""
            rec.IsEnabled = "1"
            nRtn = clsOdbc.Insert(rec)
            If nRtn < 0 Then
                nErrCount += 1
                Dim work_mainErrMsg As String = "dav010.wkfg = 3.4（更新、新規） の挿入に失敗した。" & vbNewLine & "WebServer=" & sServer & "  ファイル名=" & filepass
                StartupModule.Log.WriteError(2, "BkUp_UpLoad_File Error" & vbNewLine & work_mainErrMsg, "")
                FileTransferModule.WriteLogEntry(-1, serverUrl, work_mainErrMsg, 1)
                If Not IsNothing(mainErrMsg) Then
                    mainErrMsg = work_mainErrMsg
                Else
                    MessageBox.Show(work_mainErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                clsOdbc.Dispose(False)
                Return -1
            End If
            ' New rows also register their path with PathRegistry under the same site and code.
            nRtn = PathRegistry.RegisterFolderPath(rec.SiteName, rec.Code, rec.FullFileName)
        End If

        clsMain.SetLabelText(lblSub, " UpLoad 成功 ")
        clsOdbc.Dispose(False)
        ' The logged time uses the same masked tick form as startTick.
        endTick = Environment.TickCount And Integer.MaxValue
        StartupModule.Log.WriteLog(0, "UpLoad 成功 File=" & fileNameOnly & fileExt & "  時間=" & CStr(endTick - startTick) & " " & filepass, "")
        clsMain.SetLabelText(lblSub, "")
        FileTransferModule.WriteLogEntry(1, serverUrl, fileNameOnly & fileExt, 1)
        Return 1

    End Function

    'ファイル名長さチェック
    Public Function CheckLongFileNames(ByVal BaseFolder As String, ByVal notinPass As String, ByVal wildcard As String, Optional ByRef blnImproper As Boolean = False, Optional ByRef lblAct As System.Windows.Forms.Label = Nothing) As Boolean

        ' Splits the comma lists once and starts the recursive check on the base folder. Returns
        ' True when every matching file's full path is at most 250 characters or was renamed.
        Dim ParentDirRoot As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(BaseFolder)
        Dim mArrayNotIn() As String = clsFile.SplitPatterns(notinPass, True)
        Dim mArrayIn() As String = clsFile.SplitPatterns(wildcard, True)

        Return CheckLongFileNames(ParentDirRoot, mArrayNotIn, mArrayIn, blnImproper, lblAct)

    End Function
    Public Function CheckLongFileNames(ByVal ParentDirRoot As System.IO.DirectoryInfo, ByVal mArrayNotIn() As String, ByVal mArrayIn() As String, Optional ByRef blnImproper As Boolean = False, Optional ByRef lblAct As System.Windows.Forms.Label = Nothing) As Boolean

        ' Walks files first, then subfolders. A matching file whose full path exceeds 250
        ' characters is either renamed (blnImproper True) or ends the check with a dialog. Any
        ' False from a subfolder ends the whole check with False.
        Dim pDirInfo As System.IO.DirectoryInfo
        Dim pFileInfo As System.IO.FileInfo
        Dim fileCount As Integer = 0
        Dim fileSize As Long = 0
        Dim modulos As Integer = 0
        Dim target_mj_filepass As String
        Dim rtn As Boolean
        Dim rtnSub As Boolean

        Try
            If lblAct IsNot Nothing Then
                lblAct.Text = "ファイル名 調査中。。" & ParentDirRoot.FullName
                lblAct.Refresh()
            End If

            For Each pFileInfo In ParentDirRoot.GetFiles
                fileCount += 1
                If clsFile.MatchesPatterns(pFileInfo.Name, mArrayNotIn, mArrayIn, True) Then

                    fileSize += pFileInfo.Length

                    ' The length counts every character of FullName, including drive and folders,
                    ' so deep folders can fail even with short file names. For example, 251
                    ' characters fail and 250 pass.
                    If pFileInfo.FullName.Length > 250 Then

                        ' ShortenFileName aims at 250 characters, and ReplaceSymbols then changes
                        ' the name further. A failed rename returns False at once, while a
                        ' successful one is logged at level 1 and the walk continues.
                        If blnImproper Then
                            '長過ぎるファイル名を短縮して変更
                            target_mj_filepass = clsFile.ShortenFileName(pFileInfo.FullName, 250)
                            target_mj_filepass = clsFile.ReplaceSymbols(target_mj_filepass)

                            modulos = clsFile.RenameFile(pFileInfo.FullName, target_mj_filepass)
                            If modulos < 0 Then
                                MessageBox.Show("＜＜ エラー ＞＞" & vbNewLine & vbNewLine & "ファイル名、変更失敗" & vbNewLine & vbNewLine & _
                                "元=" & pFileInfo.FullName & vbNewLine & _
                                "先=" & target_mj_filepass & vbNewLine, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                StartupModule.Log.WriteLog(2, "長過ぎるファイル名を変更失敗。" & vbNewLine & _
                                "元=" & pFileInfo.FullName & vbNewLine & _
                                "先=" & target_mj_filepass, "")
                                rtn = False
                                Exit Try  'エラー終了
                            End If
                            StartupModule.Log.WriteLog(1, "長過ぎるファイル名を変更" & vbNewLine & _
                            "元=" & pFileInfo.FullName & vbNewLine & _
                            "先=" & target_mj_filepass, "")
                        Else
                            MessageBox.Show("ファイル名が長過ぎます。" & vbNewLine & vbNewLine & _
                            "フォルダ名込みのフルパスを、" & 250 & " 文字以内に調整して下さい。" & vbNewLine & vbNewLine & _
                            pFileInfo.FullName, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            StartupModule.Log.WriteLog(2, "ファイル名の長さチェック 失敗 on BkUp_UpLoad_mainFolder " & vbNewLine & "ファイル名が長すぎます 。" & pFileInfo.FullName, "")
                            rtn = False
                            Exit Try  'エラー終了

                        End If
                    End If
                End If
                ' The label is updated for every file, matched or not.
                clsMain.SetLabelText("ファイル名調査中 :" & pFileInfo.FullName, lblAct)
            Next

            For Each pDirInfo In ParentDirRoot.GetDirectories
                rtnSub = CheckLongFileNames(pDirInfo, mArrayNotIn, mArrayIn, blnImproper, lblAct)
                If rtnSub = False Then
                    rtn = False
                    Exit Try  'エラー終了
                End If
            Next pDirInfo

            rtn = True

        Catch ex As Exception
            rtn = True
        End Try

        Return rtn

    End Function

End Module
