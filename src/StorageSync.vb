''' <summary>
''' Downloads a single file from online storage and builds CSV listings of stored folders and files
''' for a grid. DownloadFile runs in a fixed order: it checks that the remote entry exists and
''' compares its time with the local copy, then downloads into the work folder, decodes that copy
''' with CopyFileToTarget, and copies the result to the destination. Each exit path writes a
''' transfer-log row, and a success row has status 2. BuildFolderListing reads dav013 and
''' BuildFileListing reads dav010. Both turn the base folder into the same lowercase key and emit
''' the same ten columns, whose last column is the FG code.
''' </summary>
Module StorageSync

    ''' <summary>
    ''' Compared with a file record's IsEnabled value; BuildFolderListing writes the literal "1"
    ''' itself rather than using this constant.
    ''' </summary>
    Public Const EnabledFlag As String = "1"
    ''' <summary>
    ''' FolderCode and FileCode serve both as SplitRelativePath's result and as the FG value in the
    ''' last listing column.
    ''' </summary>
    Public Const FolderCode As String = "5"
    Public Const FileCode As String = "6"
    ''' <summary>
    ''' Returned by SplitRelativePath when the full path is not strictly longer than the base or
    ''' does not start with it.
    ''' </summary>
    Public Const NoMatchCode As String = "9"

    ''' <summary>
    ''' Module-level instances shared by every call; they supply the text and path helpers used
    ''' below.
    ''' </summary>
    Dim backupSettings As New BackupSettings
    Dim csvLoader As New GridPopulator

    Dim pathBuilder As New PathBuilder
    Dim fileCollector As New FileCollector
    ''' <summary>
    ''' オンラインストレージからファイルをダウンロードし、送付先フォルダーへコピーする
    ''' </summary>
    Public Function DownloadFile(ByVal entryId As Integer, ByVal webFolder As String, ByVal localFolder As String, ByVal fileName As String, ByVal workFolder As String, Optional ByVal partIndex As Integer = 0, Optional ByRef errorMessage As Object = Nothing, Optional ByRef statusLabel As System.Windows.Forms.Label = Nothing) As Integer

        ' Returns 1 on success, 0 when nothing is done (empty folder or name, remote file absent,
        ' local copy newer) and -1 on any error; each outcome except the empty-input one also
        ' writes a transfer-log row, with -1 marking failures.
        Dim tempText As String
        Dim iHour, iTime As Integer
        Dim fileSize As Long

        Dim result As Integer
        Dim FullSrc As String
        Dim FullDst As String
        Dim FullSrc_Opt As String
        Dim entry As WebDavClient.RemoteEntry

        Dim dirPath As String = ""
        entry = Nothing

        tempText = ""
        result = 0
        localFolder = localFolder.Trim
        fileName = fileName.Trim
        ' An empty name or folder returns 0 without logging anything or creating any folders.
        If localFolder = "" Or fileName = "" Then Return 0

        Dim extension As String = ""
        extension = FileTransferModule.GetExtensionByMode(StartupModule.Ini.Settings.ArchiveMode)

        Dim stWebXmlPath As String
        stWebXmlPath = AppGlobals.WebClient.CollapseSlashes(webFolder & "/" & fileName & extension, "/")

        ' FullSrc_Opt is the downloaded copy carrying the archive-mode extension, FullSrc is what
        ' CopyFileToTarget writes from it, and FullDst is the final copy.
        FullSrc_Opt = fileCollector.NormalizePath(workFolder & "\" & fileName & extension)
        FullSrc = fileCollector.NormalizePath(workFolder & "\" & fileName)
        FullDst = fileCollector.NormalizePath(localFolder & "\" & fileName)

        Dim stFilename As String

        '-- 作業用フォルダーの作成 ------------------------
        System.IO.Directory.CreateDirectory(localFolder)

        ' fileName may hold subfolders, so each path's own directory is created, which can be
        ' deeper than workFolder or localFolder.
        dirPath = System.IO.Path.GetDirectoryName(FullSrc_Opt)
        System.IO.Directory.CreateDirectory(dirPath & "\")
        dirPath = System.IO.Path.GetDirectoryName(FullSrc)
        System.IO.Directory.CreateDirectory(dirPath & "\")
        dirPath = System.IO.Path.GetDirectoryName(FullDst)
        System.IO.Directory.CreateDirectory(dirPath & "\")

        stFilename = System.IO.Path.GetFileNameWithoutExtension(FullSrc_Opt)

        ' Masking the sign bit keeps the tick value non-negative; this start time covers the whole
        ' call for the success log.
        iHour = System.Environment.TickCount And Integer.MaxValue
        '-- WebFile存在チェック
        '      1=存在した/0=存在しない/-1=接続エラー
        If StartupModule.Ini.Settings.FileShareEnabled And partIndex = 0 Then
            ' entry is filled through ByRef and is read later for ModifiedAt.
            result = AppGlobals.WebClient.GetEntry(stWebXmlPath, entry, Nothing, False, Nothing)
            If result < 0 Then
                errorMessage = AppGlobals.WebClient.LastErrorMessage
                StartupModule.Log.Write(2, "Web DownLoad Error " & stWebXmlPath, "")
                StartupModule.Log.WriteDetail("WebFile存在確認エラー" & vbCrLf & vbCrLf & "Err=" & errorMessage)
                StartupModule.Log.WriteEnd()

                backupSettings.SetLabelText(statusLabel, "")
                '-- ログ追加
                result = TransferLogQueries.InsertTransferLog(-1, fileCollector.NormalizePath(localFolder & "\" & fileName), 0, 0, "WebFile存在確認エラー   " & errorMessage, "")

                System.Windows.Forms.MessageBox.Show("Webファイル存在確認エラー" & vbCrLf & vbCrLf & _
                        "File=" & stWebXmlPath & vbCrLf & _
                        "" & vbCrLf & _
                        "" & vbCrLf & _
                        errorMessage & vbCrLf, _
                            "", System.Windows.Forms.MessageBoxButtons.OK, _
                            System.Windows.Forms.MessageBoxIcon.Error)
                Return -1
            End If

            ' A missing remote file is a warning, not an error, so the result is 0 rather than -1.
            If result = 0 Then
                '-- ログ追加
                result = TransferLogQueries.InsertTransferLog(-1, fileCollector.NormalizePath(localFolder & "\" & fileName), 0, 0, "WebFileが存在しない   ", "")

                System.Windows.Forms.MessageBox.Show("オンラインストレージに" & vbCrLf & _
                        "ファイルが存在しませんでした。" & vbCrLf & _
                        vbCrLf & _
                        "File=" & fileName, _
                            "", System.Windows.Forms.MessageBoxButtons.OK, _
                            System.Windows.Forms.MessageBoxIcon.Warning)

                Return 0
            End If

            '-- 更新日時チェック
            If System.IO.File.Exists(FullDst) Then

                Dim localWriteTime As System.DateTime = _
                    System.IO.File.GetLastWriteTime(FullDst)
                ' Only a strictly later local time stops the download; for example, local 10:00:05
                ' against remote 10:00:00 returns 0, while equal times proceed.
                If localWriteTime.CompareTo(entry.ModifiedAt) > 0 Then
                    System.Windows.Forms.MessageBox.Show("更新日時比較" & vbCrLf & _
                    "ローカルファイルの方が、" & vbCrLf & _
                    "オンラインストレージ上のファイルよりも新しい。" & vbCrLf & _
                    vbCrLf & _
                    "ローカル＿更新日時=" & localWriteTime.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf & _
                    "オンライン更新日時=" & entry.ModifiedAt.ToString("yyyy/MM/dd HH:mm:ss"), _
                     "", System.Windows.Forms.MessageBoxButtons.OK, _
                        System.Windows.Forms.MessageBoxIcon.Warning)
                    Return 0
                End If
            End If

            '-- 接続完了したら、 
            result = FolderSyncService.SyncFileEntry(entryId, AppGlobals.MainConnection, entry, "", 0)
        End If
        Dim iTime2 As Integer
        iTime2 = 0

        Dim stXmlPath As String
        stXmlPath = ""

        backupSettings.SetLabelText(statusLabel, "Web DownLoad  中。。")

        StartupModule.Log.WriteSeparator("=")
        StartupModule.Log.WriteDetail("WorkFolder=" & workFolder)
        StartupModule.Log.WriteDetail("LogicalFile=" & stWebXmlPath)
        Dim iHour2 As Integer

        '-- Webダウンロード --------------------------------------------
        iHour2 = System.Environment.TickCount And Integer.MaxValue

        ' Any result of 0 or less counts as a failed download.
        result = AppGlobals.WebClient.DownloadInParts(stWebXmlPath, FullSrc_Opt, partIndex, errorMessage)

        ' iTime measures only the download and is logged with the size of the file in the work
        ' folder.
        iTime = (System.Environment.TickCount And Integer.MaxValue) - iHour2
        fileSize = fileCollector.GetFileSize(FullSrc_Opt)

        '===============================================================
        If result <= 0 Then
            StartupModule.Log.Write(2, "Web DownLoad Error", "")
            StartupModule.Log.WriteDetail("ファイルダウンロード 失敗" & vbCrLf & _
                vbCrLf & _
                "Err=" & errorMessage)
            StartupModule.Log.WriteEnd()
            backupSettings.SetLabelText(statusLabel, "")

            result = TransferLogQueries.InsertTransferLog(-1, fileCollector.NormalizePath(localFolder & "\" & fileName), iTime, fileSize, _
                "受信失敗   " & errorMessage, "")

            Return -1
        End If
        '===================================================================

        backupSettings.SetLabelText(statusLabel, "ファイル解凍 中。。")

        '-- 復号化・解凍 -------------------------------------
        result = FileTransferModule.CopyFileToTarget(FullSrc_Opt, FullSrc, errorMessage, statusLabel)

        ' The Try ensures -1 is still returned if logging or the first message box throws; the
        ' second message box then shows instead.
        If result < 0 Then
            Try

                StartupModule.Log.WriteSeparator("=")
                StartupModule.Log.Write(2, "File 復号化、解凍 Error", "")
                StartupModule.Log.WriteDetail(errorMessage)
                StartupModule.Log.WriteEnd()
                backupSettings.SetLabelText(statusLabel, "")

                result = TransferLogQueries.InsertTransferLog(-1, fileCollector.NormalizePath(localFolder & "\" & fileName), _
                iTime, fileSize, "解凍失敗   " & errorMessage, "")

                System.Windows.Forms.MessageBox.Show("ファイル解凍に失敗1" & vbCrLf & vbCrLf & _
                           "File=" & fileName & vbCrLf & "" & vbCrLf & _
                        errorMessage, _
                            "", System.Windows.Forms.MessageBoxButtons.OK, _
                            System.Windows.Forms.MessageBoxIcon.Error)

                Return -1
            Catch ex2 As Exception
                System.Windows.Forms.MessageBox.Show("ファイル解凍に失敗2" & vbCrLf & vbCrLf & _
                           "File=" & fileName & vbCrLf & "" & vbCrLf & _
                        errorMessage, _
                            "", System.Windows.Forms.MessageBoxButtons.OK, _
                            System.Windows.Forms.MessageBoxIcon.Error)

                Return -1
            End Try
        End If

        ' Folder creation, backup rotation and the copy share one handler, so a failure in any of
        ' them logs the source and destination and returns -1.
        Try
            '-- 子フォルダーまで作成
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FullDst))
            ' This runs only when DownloadOverwrite is False, before the copy replaces FullDst.
            If StartupModule.Ini.Settings.DownloadOverwrite = False Then
                fileCollector.RotateBackups(FullDst, StartupModule.Ini.Settings.DownloadShiftCount)
            End If
            ' The overwrite flag lets the copy replace an existing destination file after any
            ' rotation.
            System.IO.File.Copy(FullSrc, FullDst, True)

        Catch ex As Exception
            StartupModule.Log.WriteSeparator("=")
            StartupModule.Log.Write(2, "コピー失敗 Error", ex.Message)
            StartupModule.Log.WriteDetail("Src=" & FullSrc)
            StartupModule.Log.WriteDetail("Dst=" & FullDst)
            StartupModule.Log.WriteEnd()

            backupSettings.SetLabelText(statusLabel, "")

            result = TransferLogQueries.InsertTransferLog(-1, fileCollector.NormalizePath(localFolder & "\" & fileName), iTime, fileSize, _
                "コピー失敗   " & ex.Message, "")

            Return -1

        End Try

        iTime2 = System.Environment.TickCount And Integer.MaxValue

        ' This time, iTime2 minus iHour, spans the whole call including the checks, unlike iTime.
        StartupModule.Log.WriteLog(0, "DownLoad 成功  File=" & stFilename & "  時間=" & iTime2 - iHour, "")

        backupSettings.SetLabelText(statusLabel, "")

        result = TransferLogQueries.InsertTransferLog(2, fileCollector.NormalizePath(localFolder & "\" & fileName), iTime, fileSize, "", "")

        Return 1

    End Function

    ''' <summary>
    ''' フォルダーすべてのファイル/サブフォルダーのリストを作成
    ''' </summary>
    Public Function BuildFolderListing(ByVal storagePath As String, ByVal projectCode As String, ByVal baseFolder As String) As String

        ' Returns CSV text of the direct subfolders of baseFolder, or "" when the query fails.
        Dim shist As String
        Dim sql As String
        Dim folderName As String
        Dim sFolder As String
        Dim records() As OdbcDataAccess.Record
        Dim count As Integer

        Dim storageKey As String
        Dim found As Boolean


        storageKey = pathBuilder.bzuMakeServerKey(storagePath)
        sFolder = ""
        sql = ""
        shist = ""
        records = {}

        found = False
        count = 0
        folderName = ""

        Dim stFolder2 As String

        projectCode = projectCode.Trim
        baseFolder = baseFolder.Trim

        baseFolder = backupSettings.RemoveSuffix(baseFolder, "\")

        ' Normalizing: "\\Server\Share\" becomes "server\share" and then "\\server\share";
        ' "C:\Data" stays "c:\data" because it has a colon; a lone "\" becomes "", meaning the top
        ' level.
        stFolder2 = baseFolder.ToLower.Trim
        If backupSettings.TrimToLength(stFolder2, 2) = "\\" Then
            stFolder2 = backupSettings.RemoveLeft(stFolder2, 2)
        End If
        If stFolder2 = "\" Then
            stFolder2 = ""
        End If

        If stFolder2 <> "" And stFolder2.IndexOf(":") < 0 Then
            stFolder2 = "\\" & stFolder2
        End If

        '-- Folder表示 ------------------------ 
        sql = ""
        sql += "select * from dav013 "
        ' Doubling single quotes keeps a quote in a key or code from ending the SQL literal.
        sql += " where s_name ='" & Replace(storageKey, "'", "''") & "' "
        sql += "   and p_code ='" & Replace(projectCode, "'", "''") & "' "
        sql += "   and parent = '" & Replace(stFolder2, "'", "''") & "' "
        sql += "   order by folder "


        count = AppGlobals.DataAccess.GetRecordArray(sql, records, Nothing)

        ' A negative count means a query error; zero rows still give the header and the up row.
        If count < 0 Then
            Return ""
        End If
        ' The rows are sorted again in memory with String.CompareTo, so their order can differ
        ' from the database's ORDER BY.
        Array.Sort(records, Function(x As OdbcDataAccess.Record, y As OdbcDataAccess.Record) x.Folder.CompareTo(y.Folder))

        sFolder = ""
        sFolder += "名前,D,ｻｲｽﾞ(kb)__C,更新日,送信日,BaseFolder,FullName,WebFullPath,enabled,FG" & vbCrLf
        ' The up row always comes first, carrying the caller's baseFolder with FG 1.
        sFolder += "! ↑,,,,," & baseFolder & ",,,1,1" & vbCrLf
        Dim i As Integer
        For i = 0 To records.Length - 1
            shist = ""
            ' The name comes from GetParentPath with a leading backslash removed; the BaseFolder
            ' and FullName columns both hold the record's Folder, and WebFullPath stays empty.
            folderName = fileCollector.GetParentPath(records(i).Folder)
            folderName = backupSettings.RemovePrefix(folderName, "\")
            shist = shist & folderName & ","
            shist = shist & ","
            shist = shist & ","
            shist = shist & ","
            shist = shist & ","
            shist = shist & records(i).Folder & ","
            shist = shist & records(i).Folder & ","

            shist = shist & ","

            shist = shist & "1,"
            ' The literal "5" equals FolderCode.
            shist = shist & "5" & vbCrLf

            sFolder += shist
        Next

        Return sFolder
    End Function

    ''' <summary>
    ''' フォルダー直下のファイルのリストを作成（BuildFolderListing と同じ10項目、FG 6）
    ''' </summary>
    Public Function BuildFileListing(ByVal storagePath As String, ByVal projectCode As String, ByVal baseFolder As String, ByVal showDeleted As Boolean) As String

        ' Returns CSV rows, with no header, for files directly inside baseFolder, leaving out
        ' disabled ones unless showDeleted is set.
        Dim store As New OdbcRecordStore(AppGlobals.MainConnection)
        Dim record As OdbcRecordStore.FileRecord = Nothing
        Dim fileName As String = ""
        Dim sFile As String = ""
        Dim stFolder2 As String = backupSettings.RemoveSuffix(baseFolder.Trim, "\").ToLower

        ' The folder key is made as in BuildFolderListing, then ends in "\" so that only the
        ' files directly inside it split off as FileCode.
        If backupSettings.TrimToLength(stFolder2, 2) = "\\" Then
            stFolder2 = backupSettings.RemoveLeft(stFolder2, 2)
        End If
        If stFolder2 = "\" Then
            stFolder2 = ""
        End If
        If stFolder2 <> "" And stFolder2.IndexOf(":") < 0 Then
            stFolder2 = "\\" & stFolder2
        End If
        ' The trailing backslash makes the key a prefix: "\\server\share" becomes
        ' "\\server\share\", so "\\server\shared\x" fails the prefix check.
        If stFolder2 <> "" Then
            stFolder2 &= "\"
        End If

        Try
            ' The LIKE pattern is the key plus "%"; SplitRelativePath checks the prefix again, so
            ' rows that only match through wildcard characters are dropped.
            Using command As New System.Data.Odbc.OdbcCommand("select * from dav010 where s_name = ? and p_code = ? and fullfname like ? order by fullfname", AppGlobals.MainConnection)
                command.Parameters.AddWithValue("s_name", pathBuilder.bzuMakeServerKey(storagePath))
                command.Parameters.AddWithValue("p_code", projectCode.Trim)
                command.Parameters.AddWithValue("fullfname", stFolder2 & "%")
                Using reader As System.Data.Odbc.OdbcDataReader = command.ExecuteReader()
                    While reader.Read()
                        store.LoadRecord(reader, record)
                        ' enabled 0 marks a deleted file; it is listed only when asked for.
                        If SplitRelativePath(record.FullFileName, stFolder2, fileName) = FileCode AndAlso (showDeleted Or record.IsEnabled = EnabledFlag) Then
                            ' The size is rounded up to whole kilobytes: 1500 bytes gives 1.46 and
                            ' becomes 2, and 0 stays 0.
                            sFile &= fileName & ",," & Math.Ceiling(record.FileSize / 1024).ToString & "," & record.ReferenceUpdated & "," & record.ReferenceWebDate & "," & _
                                     baseFolder & "," & record.FullFileName & "," & record.WebFileName & "," & record.IsEnabled & "," & FileCode & vbCrLf
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' As in BuildFolderListing, a query error gives an empty list.
            sFile = ""
        End Try
        ' The store is disposed after the Try, so this also runs after a query error.
        store.Dispose(False)

        Return sFile
    End Function

    ''' <summary>
    ''' Returns FolderCode with the first path segment below basePath, FileCode with the remaining
    ''' name, or NoMatchCode; for example, "\\srv\share\docs\a.txt" under "\\srv\share\" gives
    ''' "docs" and FolderCode.
    ''' </summary>
    Private Function SplitRelativePath(ByVal fullPath As String, ByVal basePath As String, ByRef firstPart As String) As String
        Dim relativePath As String
        Dim position As Integer

        firstPart = ""

        fullPath = fullPath.Trim
        basePath = basePath.Trim

        ' Equal lengths leave nothing below the base, so that case is no match either.
        If fullPath.Length <= basePath.Length Then
            Return NoMatchCode
        End If

        ' The prefix test ignores case and requires the match to start at position 0.
        position = fullPath.ToUpper.IndexOf(basePath.ToUpper)
        If position <> 0 Then
            Return NoMatchCode
        End If

        relativePath = backupSettings.RemovePrefix(fullPath, basePath)

        ' With an empty base, "\\srv\x.txt" loses its leading "\\" and yields "srv" as a folder.
        If basePath.Trim = "" AndAlso relativePath.IndexOf("\\") = 0 Then
            relativePath = backupSettings.RemoveLeft(relativePath, 2)
        End If

        position = relativePath.IndexOf("\"c)
        ' A backslash at position 0, or none at all, counts as a file, and the whole remaining
        ' text becomes the name.
        If position > 0 Then
            firstPart = backupSettings.TrimToLength(relativePath, position)
            Return FolderCode
        Else
            firstPart = relativePath
            Return FileCode
        End If
    End Function

    ''' <summary>
    ''' Trims the path and passes it to EnsureEnding with "\"; DownloadFile uses
    ''' fileCollector.NormalizePath instead of this function.
    ''' </summary>
    Public Function NormalizePath(ByVal path As String) As String
        path = path.Trim

        path = backupSettings.EnsureEnding(path, "\")
        Return path

    End Function

End Module
