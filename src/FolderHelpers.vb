''' <summary>
''' Holds two helper instances and the window's backup run (SendCriticalData).
''' </summary>
Module FolderHelpers

    ''' <summary>
    ''' Its timestamp method supplies the per-server value stored in ReservedText2.
    ''' </summary>
    Dim m_cmnFunc As New BackupSettings
    ''' <summary>
    ''' Builds the per-server key from the base path and tidies the remote path for the management
    ''' database upload.
    ''' </summary>
    Dim m_clsEncode As New PathBuilder

    '===============================================================================
    '   処理概要  ：画面からのバックアップ（随時）
    '               接続先ごとに、ログインテスト、Access 設定、SQL Server のバックアップ、
    '               フォルダ設定、管理用ＤＢ の順に送る（/BK のバックグラウンド バックアップと同じ手順）
    '   upSize      out  送信サイズ
    '   totalSize   out  ローカル総サイズ
    '   upCount     out  送信件数
    '   errCount    out  失敗件数
    '   errText     out  エラー内容（最後のもの）
    '   リターン    1 = 終了、-99998 以下 = 中断・データ異常
    '===============================================================================
    Public Function SendCriticalData(ByRef upSize As Long, ByRef totalSize As Long, ByRef upCount As Integer, ByRef errCount As Integer, ByRef errText As String, _
                                     Optional ByRef fileLabel As System.Windows.Forms.Label = Nothing, Optional ByRef statusLabel As System.Windows.Forms.Label = Nothing) As Integer
        Dim result, errorPart, fileCount, folderCount, serverIndex As Integer
        Dim sizePart, localPart As Long
        Dim message As String = ""
        ' Progress display is on only when the setting, after trimming, is exactly "1".
        Dim showProgress As Boolean = (StartupModule.Ini.Settings.ProcessDisplay.Trim = "1")

        ' Clears the stop flag so a stop left over from an earlier run does not end this one at
        ' the check after the three schemes.
        FileTransferModule.SetUpDnStopFlag(False)
        StartupModule.Log.WriteEvent("画面 バックアップ開始。。", "", 0)

        For serverIndex = 0 To AppGlobals.ServerCount - 1
            If StartupModule.Ini.Settings.Servers(serverIndex).BasePath.Trim = "" Then Continue For
            ' These shared settings fields are set once per server before any upload;
            ' ReservedText3 is then overwritten for each scheme and again before the management
            ' database upload.
            StartupModule.Ini.Settings.ReservedText1 = m_clsEncode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(serverIndex).BasePath.Trim)
            StartupModule.Ini.Settings.ReservedText3 = "9999"
            StartupModule.Ini.Settings.ReservedNumber1 = 1
            StartupModule.Ini.Settings.ReservedText2 = m_cmnFunc.bmfGetTimeStamp()

            ' //　ログインテスト
            If WebSettingsHelper.TestConnection(StartupModule.Ini.Settings.Servers(serverIndex), message, AppGlobals.WebLogFilePath, False) < 0 Then
                ' A failed login ends the whole server loop, so later servers are not tried, yet
                ' the function still returns 1.
                errText = "◆★ ログインテスト 失敗 ★◆ URL=" + StartupModule.Ini.Settings.Servers(serverIndex).BasePath.Trim + vbCrLf + "     " + message
                StartupModule.Log.WriteError(errText)
                errCount += 1
                Exit For
            End If

            ' // Access 設定 "0101"、SQL Server "0102"、フォルダ設定 "0001"
            For Each scheme As String In {"0101", "0102", "0001"}
                StartupModule.Ini.Settings.ReservedText3 = scheme
                ' Resets the ByRef outputs so each helper's counts cover only its own scheme
                ' before they are added to the totals.
                sizePart = 0 : localPart = 0 : fileCount = 0 : errorPart = 0 : folderCount = 0
                Select Case scheme
                    Case "0101"
                        result = AccessBackup.UploadAccessBackups(serverIndex, sizePart, localPart, fileCount, errorPart, message, fileLabel, statusLabel, showProgress)
                    Case "0102"
                        result = SqlServerBackup.UploadSqlBackups(serverIndex, sizePart, localPart, fileCount, errorPart, message, fileLabel, statusLabel, showProgress)
                    Case Else
                        result = BackupModule.RunFolderBackup(serverIndex, sizePart, localPart, fileCount, errorPart, message, folderCount, fileLabel, statusLabel, showProgress, False)
                        ' The folder backup's non-negative status is replaced by its file count,
                        ' so upCount grows by files sent, as with the other two helpers.
                        If result >= 0 Then result = fileCount
                End Select
                ' Codes of -99998 or lower are returned at once; the totals gathered so far stay
                ' in the ByRef arguments.
                If result <= -99998 Then Return result
                upSize += sizePart
                totalSize += localPart
                errCount += errorPart
                ' Negative results above the abort range add nothing to upCount but still add
                ' their errorPart to errCount.
                If result > 0 Then upCount += result
                ' Only a step with errors and a non-empty message replaces errText, so it holds
                ' the last such message.
                If errorPart > 0 AndAlso CStr(message) <> "" Then errText = CStr(message)
            Next

            If FileTransferModule.IsUpDnStopEnabled() = True Then
                ' // 中断
                Return -99999
            End If

            ' // 管理用ＤＢ
            StartupModule.Ini.Settings.ReservedText3 = "0101"
            message = ""
            ' A new client replaces the shared one; its byte and error counters are read after the
            ' upload below.
            AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(serverIndex), "", "", "", False)
            WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
            AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
            AppGlobals.WebClient.ShowProgress = showProgress
            result = AccessBackup.UploadAccessFile(serverIndex, 0, m_clsEncode.CollapseSeparators("/" + StartupModule.Ini.Settings.Servers(serverIndex).BackupSuffix.Trim + "/^~!ac", "/"), _
                                                   AppGlobals.WorkFolder + "Fonline.mdb", AppGlobals.MainDbPassword, message, statusLabel)
            upSize += AppGlobals.WebClient.BytesUploaded
            ' The local file size is added whether or not the upload succeeded.
            totalSize += New FileCollector().GetFileSize(AppGlobals.WorkFolder + "Fonline.mdb")
            errCount += AppGlobals.WebClient.ErrorCount
            If result > 0 Then upCount += result
            If result < 0 Then errText = CStr(message)
        Next

        ' Returns 1 even after failures, so callers learn of errors only through errCount and
        ' errText.
        Return 1
    End Function

End Module
