' Rebuilds the local dav010 table from the files listed on a WebDAV server, and in a second mode
' deletes aged part files on the server along with their dav010 rows. SyncFolderEntry and
' SyncFolderByDate set up shared state first: the server key in ReservedText1, a configured client
' in AppGlobals.WebClient, and one log day. The tree walkers read that state, so one of these
' entry methods has to run before them. SyncFolderTree walks folders depth-first, merges each
' listing by file name, and hands each merged file to SyncFileEntry. SyncFileEntry updates or
' inserts the dav010 row keyed by server key, kind code and local path, and registers new folders
' in dav013 through PathRegistry. SyncFolderTreeByDate walks the same way but deletes qualifying
' entries on the server instead, and a failed listing, write, delete or subfolder walk ends either
' walk with a negative result.
Imports System.Data.Odbc

Public Module FolderSyncService

    ''' <summary>
    ''' Helper instances shared by every call in the module: backupSettings supplies timestamps,
    ''' suffix and prefix trimming and label updates; pathBuilder makes the server key;
    ''' fileCollector normalizes the final local path.
    ''' </summary>
    Private backupSettings As New BackupSettings
    Private fileCollector As New FileCollector
    Private pathBuilder As New PathBuilder

    ' *******************************************************************************
    '    機能： WebServer と比較し、Web側にDataがない場合インサート。
    '    返値： 1    = 正常終了
    '          負の値 = エラー
    ' *******************************************************************************
    Public Function SyncFolderEntry( _
                        ByVal Index As Integer, _
                        ByRef Connect As OdbcConnection, _
                        ByVal Folder As String, _
                        Optional ByRef LB1 As Label = Nothing, _
                        Optional ByRef LB2 As Label = Nothing, _
                        Optional ByVal Del As Boolean = False) As Integer

        Dim Local As OdbcRecordStore = Nothing
        Dim L_Update As Integer = 0

        ' Index selects the server entry in StartupModule.Ini.Settings.Servers. The store wraps
        ' Connect for the whole walk, so every SyncFileEntry call below writes through it, and it
        ' is disposed only after the walk ends.
        Local = New OdbcRecordStore(Connect)

        ' With Del set, the table is created and every dav010 row under this server's key is
        ' removed, so the walk rebuilds them. The delete count put in L_Update is then
        ' overwritten, so only the walk's result is returned.
        If Del = True Then
            Local.CreateTable()
            Dim sSql As String
            ' The server key of BasePath is the s_name key. It must match S_name_C in
            ' SyncFileEntry or the walk inserts rows this delete never touches.
            sSql = "Delete from dav010 where s_name = '" & Replace(pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Index).BasePath), "'", "''") & "' "
            L_Update = Local.ExecuteSql(sSql)
        End If

        ' グローバル変数に現在の s_name を設定する。
        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Index).BasePath)
        ' SyncFolderByDate sets the same three reserved globals to the same values before its
        ' walk.
        StartupModule.Ini.Settings.ReservedText3 = "9999"
        StartupModule.Ini.Settings.ReservedNumber1 = 9

        ' A new client replaces AppGlobals.WebClient for this server. The walkers and
        ' SyncFileEntry use that global rather than a parameter, so it must be created and
        ' configured before SyncFolderTree runs.
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Index), "", "", "", False)

        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.UploadLogFile

        ' LB1 shows the server key once here. The walk receives Nothing for its LB1, so only LB2
        ' shows progress inside the walk.
        backupSettings.SetLabelText(StartupModule.Ini.Settings.ReservedText1, LB1)

        ' The log day is taken once here and passed down. Every folder and row of this run
        ' then carries the same day, even if bmfGetTimeStamp would return another value later.
        L_Update = SyncFolderTree(Index, Local, Folder, Nothing, LB2, 0, backupSettings.bmfGetTimeStamp())

        Local.Dispose(False)

        Return L_Update

    End Function

    ' *********************************************************************
    '   機能  : Web Server dav010 と Client (DB) dav010 体合わせ
    '   返り値: 1   = 正常終了
    '           負の値 = エラー
    ' *********************************************************************
    Public Function SyncFolderTree(ByVal Index As Integer, _
                                   ByRef Connect As OdbcRecordStore, _
                                   ByVal Folder As String, _
                                   Optional ByRef LB1 As Label = Nothing, _
                                   Optional ByRef LB2 As Label = Nothing, _
                                   Optional ByVal Cnt As Integer = 0, _
                                   Optional ByVal sLogDay As String = "") As Integer

        ' Rec holds the raw listing of Folder. Clnt is built from Rec with one element per file
        ' name, and only Clnt is written to dav010.
        Dim Rec() As WebDavClient.RemoteEntry = {}      'Web Server File情報
        Dim Clnt() As WebDavClient.RemoteEntry = {}     'Client の File 情報

        Dim Local As OdbcRecordStore.FileRecord = Nothing

        Dim L_Update As Integer
        Dim RC As Integer = 0

        ' Cnt is the folder depth: the entry call passes 0, so the start folder is 1 and each
        ' subfolder level adds one. It is passed ByVal, so sibling folders get the same depth, and
        ' SyncFileEntry stores it in Extra01 of new rows.
        Cnt += 1

        ' A blank sLogDay falls back to a fresh bmfGetTimeStamp, so a direct call still sets
        ' ReservedText2.
        If sLogDay.Trim() <> "" Then
            StartupModule.Ini.Settings.ReservedText2 = sLogDay.Trim()
        Else
            StartupModule.Ini.Settings.ReservedText2 = backupSettings.bmfGetTimeStamp()
        End If

        ' *****************************************
        ' Web Server の Dir(folder) 情報を取得する。
        ' *****************************************
        RC = AppGlobals.WebClient.FetchEntries(Folder, Rec, LB2, False)

        ' A failed listing shows the error and returns the client's negative code without touching
        ' dav010. Each caller up the tree returns that code unchanged, which ends the whole walk.
        If RC < 0 Then
            MessageBox.Show("Web のファイルリストの取得に失敗しました。" + vbCrLf + vbCrLf + _
                            "Folder=" & Folder & vbCrLf + vbCrLf + AppGlobals.WebClient.LastErrorMessage, _
                            "", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return RC
        End If

        '              *********************
        '              ** Client DB Insert **
        '              *********************
        backupSettings.SetLabelText("ファイルリストDB書込み中", LB2)

        L_Update = 0

        Dim L_Cnt As Integer = 0
        Dim ex As Integer = 0
        Dim Found As Boolean

        ' Only Kind 1 entries are merged; Kind 2 entries are the subfolders walked at the end.
        ' Entries sharing a BaseName collapse into one Clnt element, so each file name is written
        ' once.
        For L_Cnt = 0 To Rec.Length - 1
            If Rec(L_Cnt).Kind = 1 Then
                Found = False
                For ex = 0 To Clnt.Length - 1
                    If Clnt(ex).BaseName = Rec(L_Cnt).BaseName Then
                        '既に存在する場合は Update 判断
                        If Rec(L_Cnt).PartCount = 0 Then
                            Clnt(ex).PartCount = 0
                            If Clnt(ex).PartIndex > Rec(L_Cnt).PartIndex Or Clnt(ex).PartCount > 0 Then
                                Clnt(ex).PartIndex = Rec(L_Cnt).PartIndex
                            End If
                        ElseIf Clnt(ex).PartCount > Rec(L_Cnt).PartCount Then
                            Clnt(ex).PartIndex = Rec(L_Cnt).PartIndex
                            Clnt(ex).PartCount = Rec(L_Cnt).PartCount
                        End If
                        Found = True
                        Exit For
                    End If
                Next

                If Not Found Then
                    ' L_Update counts distinct file names and also serves as the array length, so
                    ' ReDim Preserve grows Clnt by one for each new name.
                    L_Update += 1
                    ReDim Preserve Clnt(L_Update - 1)
                    'データ無かった場合は insert
                    Clnt(L_Update - 1) = Rec(L_Cnt)
                End If
            End If
        Next


        ' *********************
        ' ** Insert or Update **
        ' *********************
        For L_Cnt = 0 To Clnt.Length - 1
            ' Connect is an OdbcRecordStore here, so the store overload runs on the shared store,
            ' using the ReservedText2 day set above. Any failure ends this folder with -1, leaving
            ' its later files and subfolders unwritten.
            RC = SyncFileEntry(Index, Connect, Clnt(L_Cnt), StartupModule.Ini.Settings.ReservedText2, Cnt)

            If RC < 0 Then
                Return -1
            End If
        Next

        ' *********************************************
        '  副 Folder を調査する
        ' *********************************************
        Dim RecC As Integer = 0

        For RecC = 0 To Rec.Length - 1
            If Rec(RecC).Kind = 2 Then
                ' Blank or "/" names are skipped so the listed folder itself is not walked again.
                ' The child path is RootRelativePath plus BaseName. The caller's untrimmed sLogDay
                ' is passed on, so a blank day is resolved afresh at each level.
                If Rec(RecC).Name.Trim() <> "" And Rec(RecC).Name.Trim() <> "/" Then
                    RC = SyncFolderTree(Index, Connect, Rec(RecC).RootRelativePath & Rec(RecC).BaseName, LB1, LB2, Cnt, sLogDay)

                    If RC < 0 Then
                        Return RC
                    End If
                End If
            End If
        Next

        ' Reached only after every merged file of this folder and every subfolder walk succeeded.
        Return 1

    End Function

    Public Function SyncFileEntry(ByVal Index As Integer, _
                                  ByRef Connect As OdbcConnection, _
                                  ByRef Local As WebDavClient.RemoteEntry, _
                                  Optional ByVal sLogDay As String = "", _
                                  Optional ByVal Cnt As Integer = 0) As Integer

        ' Wraps a bare connection in a store for one entry and closes it afterwards. The entry
        ' is written with the caller's depth and log day.
        Dim Store As New OdbcRecordStore(Connect)
        Dim RC As Integer = SyncFileEntry(Index, Store, Local, sLogDay, Cnt)
        Store.Dispose(False)
        Return RC

    End Function

    '==============================================================================
    '   機能: Client の Data を Web 側と体合わせする。
    '         ない場合はデータをインサートする。
    '  戻値 -1 = エラー
    '        1 = 正常終了
    '
    Public Function SyncFileEntry(ByVal Index As Integer, _
                                  ByRef Connect As OdbcRecordStore, _
                                  ByRef Local As WebDavClient.RemoteEntry, _
                                  Optional ByVal sLogDay As String = "", _
                                  Optional ByVal Cnt As Integer = 0) As Integer

        Dim RecLocal As OdbcRecordStore.FileRecord = Nothing

        Dim A As Integer
        Dim RC As Integer
        Dim Exist_Cnt As Integer

        Dim Fullfname_C As String
        Dim Kind_Cnt As String

        ' S_name_C is the same server key that SyncFolderEntry deletes by and puts in
        ' ReservedText1, so rows written here fall under its Del delete.
        Dim S_name_C As String = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Index).BasePath)

        Fullfname_C = ""
        Kind_Cnt = ""
        RC = 0

        ' A blank log day is replaced by bmfGetTimeStamp.
        If sLogDay.Trim() = "" Then
            sLogDay = backupSettings.bmfGetTimeStamp()
        End If

        ' *******************
        ' ** File Infomation
        ' *******************
        Fullfname_C = AppGlobals.WebClient.ToLocalPath(Local.BaseName, "")

        ' With a nonzero ArchiveMode, the archive suffixes are stripped so the row names the plain
        ' file: a.txt.Fx.zip loses .zip and then .Fx, giving a.txt. The order matters, because .Fx
        ' is only at the end once .zip is gone.
        If StartupModule.Ini.Settings.ArchiveMode <> 0 Then
            Fullfname_C = backupSettings.RemoveSuffix(Fullfname_C, ".zip")
            Fullfname_C = backupSettings.RemoveSuffix(Fullfname_C, ".Fx")
        End If

        ' The web folder is mapped to a local folder using the server's BackupSuffix, and the
        ' joined path is normalized. SyncFolderTreeByDate repeats these exact steps for its dav010
        ' delete, so the two must stay in step or that delete misses these rows.
        Dim Folder_C As String = AppGlobals.WebClient.ToLocalPath(Local.RootRelativePath, "/" & StartupModule.Ini.Settings.Servers(Index).BackupSuffix)

        Fullfname_C = fileCollector.NormalizePath(Folder_C & "\" & Fullfname_C)

        ' Kind code is 0001 by default, 0101 when the local folder contains ~!ac, and 0102 when it
        ' contains ~!db. The ~!db test runs last, so a folder containing both markers gets 0102.
        Kind_Cnt = "0001"

        A = 0
        A = Folder_C.IndexOf("~!ac")
        If A >= 0 Then
            Kind_Cnt = "0101"
        End If

        A = Folder_C.IndexOf("~!db")
        If A >= 0 Then
            Kind_Cnt = "0102"
        End If

        ' The row key is server key, kind code and local full name. A positive count takes the
        ' update branch, which edits RecLocal and writes it back with UpdateRecord; otherwise a
        ' new row is built from the listing.
        Exist_Cnt = Connect.GetRecordByKey(S_name_C, Kind_Cnt, Fullfname_C, RecLocal)

        If Exist_Cnt > 0 Then
            ' An existing row only gets the web modified time (twelve digits as yyMMddHHmmss, plus
            ' the slashed form twice), the enabled flag, and a leading slash on WebFileName. Size,
            ' lot, history and Extra01 keep their stored values.
            RecLocal.FileUpdated = Local.ModifiedAt.ToString("yyMMddHHmmss")
            RecLocal.ReferenceUpdated = Local.ModifiedAt.ToString("yy/MM/dd HH:mm:ss")
            RecLocal.ReferenceWebDate = Local.ModifiedAt.ToString("yy/MM/dd HH:mm:ss")

            ' IsEnabled is 1 only for a name whose merged PartCount is 0, which happens whenever
            ' any listed copy of that name had PartCount 0.
            If Local.PartCount = 0 Then
                RecLocal.IsEnabled = "1"
            Else
                RecLocal.IsEnabled = "0"
            End If

            If RecLocal.WebFileName.Substring(0, 1) <> "/" Then
                RecLocal.WebFileName = "/" & RecLocal.WebFileName
            End If

            RC = Connect.UpdateRecord(RecLocal)

            ' An update failure shows the depth Cnt and the web path, then returns -1, which
            ' SyncFolderTree passes up as -1 for the whole walk.
            If RC < 0 Then
                MessageBox.Show("DAV010  アップデート失敗 Call=" & Cnt & vbCrLf & vbCrLf & _
                                Local.FullPath & vbCrLf, _
                                "", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        Else
            '------------
            ' New Insert
            '------------
            RecLocal.SiteName = S_name_C
            ' WorkNo, WorkFlag and WebSize start at 0 and the free text fields start empty. Lot
            ' holds the run's log day and History the same day prefixed with B, so all rows
            ' inserted by one entry call share these values.
            RecLocal.Code = Kind_Cnt
            RecLocal.WorkNo = 0

            RecLocal.FullFileName = Fullfname_C
            RecLocal.WebFileName = Local.RootRelativePath & Local.BaseName

            RecLocal.FileUpdated = Local.ModifiedAt.ToString("yyMMddHHmmss")
            RecLocal.FileSize = CDec(Local.Size)
            RecLocal.WebSize = 0
            ' BaseFolder is the directory part of the normalized local name, e.g. c:\data\sub for
            ' c:\data\sub\a.txt.
            RecLocal.BaseFolder = System.IO.Path.GetDirectoryName(RecLocal.FullFileName)
            RecLocal.WorkFlag = 0
            RecLocal.Lot = sLogDay
            RecLocal.ClientName = ""
            RecLocal.History = "B" & sLogDay
            RecLocal.ErrorMessage = "Webよりデータ戻し"
            RecLocal.ReferenceUpdated = Local.ModifiedAt.ToString("yy/MM/dd HH:mm:ss")
            RecLocal.ReferenceWebDate = Local.ModifiedAt.ToString("yy/MM/dd HH:mm:ss")
            ' Extra01 records the folder depth at which the row was first inserted.
            RecLocal.Extra01 = Cnt.ToString()
            RecLocal.Extra02 = ""
            RecLocal.Extra03 = ""
            RecLocal.Extra04 = ""
            RecLocal.Extra05 = ""
            RecLocal.Extra06 = ""
            RecLocal.Extra07 = ""
            RecLocal.LockFlag = ""

            If Local.PartCount = 0 Then
                RecLocal.IsEnabled = "1"
            Else
                RecLocal.IsEnabled = "0"
            End If

            ' CInt rounds the seconds value from bntGetSecondsNo and raises OverflowException if
            ' it lies outside the Integer range.
            RecLocal.LastUpdate = CInt(backupSettings.bntGetSecondsNo(DateTime.Now))

            ' Both branches store WebFileName with a leading slash, so inserted and updated rows
            ' hold the same form.
            If RecLocal.WebFileName.Substring(0, 1) <> "/" Then
                RecLocal.WebFileName = "/" & RecLocal.WebFileName
            End If
            '---------------------------------------------------
            '   Insert DAV010
            '---------------------------------------------------
            RC = Connect.Insert(RecLocal)

            If RC < 0 Then
                MessageBox.Show("DAV010  インサート失敗 Call=" & Cnt & vbCrLf & vbCrLf & _
                                Local.FullPath & vbCrLf, _
                                "", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If

            ' After a new row, its folder and any missing ancestors are added to dav013. RC from
            ' this call is not checked, so the method returns 1 whatever it gives.
            RC = PathRegistry.RegisterFolderPath(RecLocal.SiteName, RecLocal.Code, RecLocal.FullFileName)

        End If

        Return 1

    End Function

    '**********************************************************************************************
    '　機能：指定日より古い Web 上のファイルを削除し、Client の DB と体合わせする
    '　返り：1 :正常終了
    '      負の値 : エラー
    '**********************************************************************************************
    Public Function SyncFolderByDate(ByVal Index As Integer, ByRef Connect As OdbcConnection, ByVal Folder As String, ByVal LogDay As Integer, ByVal BackUp_Day As DateTime, Optional ByRef LB1 As Label = Nothing, Optional ByRef LB2 As Label = Nothing) As Integer

        Dim Local As OdbcRecordStore = Nothing

        ' Same setup as SyncFolderEntry without the optional delete: a shared store, the server
        ' key and reserved globals, a fresh AppGlobals.WebClient, then one walk with a single log
        ' day.
        Local = New OdbcRecordStore(Connect)

        Dim L_Update As Integer = 0

        ' グローバル変数に現在の s_name を設定する。
        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Index).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = "9999"
        StartupModule.Ini.Settings.ReservedNumber1 = 9

        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(Index), "", "", "", False)

        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.UploadLogFile

        backupSettings.SetLabelText(StartupModule.Ini.Settings.ReservedText1, LB1)

        ' LogDay (the part-count limit) and BackUp_Day (the age limit) reach every folder level
        ' unchanged, and LB1 is again passed as Nothing.
        L_Update = SyncFolderTreeByDate(Index, Local, Folder, LogDay, BackUp_Day, Nothing, LB2, 0, backupSettings.bmfGetTimeStamp())

        Local.Dispose(False)

        Return L_Update

    End Function

    Public Function SyncFolderTreeByDate(ByVal Index As Integer, _
                                         ByRef Connect As OdbcRecordStore, _
                                         ByVal Folder As String, _
                                         ByVal LogDay As Integer, _
                                         ByVal BackUp_Day As DateTime, _
                                         Optional ByRef LB1 As Label = Nothing, _
                                         Optional ByRef LB2 As Label = Nothing, _
                                         Optional ByVal Cnt As Integer = 0, _
                                         Optional ByVal sLogDay As String = "") As Integer
        Dim Rec() As WebDavClient.RemoteEntry = {}      'Web Server File情報
        Dim Clnt() As WebDavClient.RemoteEntry = {}     'Client の File 情報

        Dim Local As OdbcRecordStore.FileRecord = Nothing

        Dim Part_Cnt As Integer = 0
        Dim sSql As String = ""

        Dim L_Update As Integer
        Dim RC As Integer = 0

        ' Depth and ReservedText2 are handled as in SyncFolderTree, though this walk inserts no
        ' rows with that day.
        Cnt += 1

        If sLogDay.Trim() <> "" Then
            StartupModule.Ini.Settings.ReservedText2 = sLogDay.Trim()
        Else
            StartupModule.Ini.Settings.ReservedText2 = backupSettings.bmfGetTimeStamp()
        End If

        'Web Server の Dir(folder) 情報を取得する。
        '
        RC = AppGlobals.WebClient.FetchEntries(Folder, Rec, LB2, False)

        If RC < 0 Then
            MessageBox.Show("Web のファイルリストの取得に失敗しました。" + vbCrLf + vbCrLf + _
                            "Folder=" & Folder & vbCrLf + vbCrLf + AppGlobals.WebClient.LastErrorMessage, _
                            "", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return RC
        End If

        L_Update = 0

        Dim L_Cnt As Integer = 0
        Dim ex As Integer = 0
        Dim Found As Boolean
        Dim sDelFile As String
        Dim Fullfname_C As String
        Dim S_name_C As String
        Dim Folder_C As String

        ' The merge matches SyncFolderTree: for each name, Clnt holds PartCount 0 if any listed
        ' copy had 0, and otherwise the smallest PartCount.
        For L_Cnt = 0 To Rec.Length - 1
            If Rec(L_Cnt).Kind = 1 Then
                Found = False
                For ex = 0 To Clnt.Length - 1
                    If Clnt(ex).BaseName = Rec(L_Cnt).BaseName Then
                        '既に存在する場合は Update 判断
                        If Rec(L_Cnt).PartCount = 0 Then
                            Clnt(ex).PartCount = 0
                            If Clnt(ex).PartIndex > Rec(L_Cnt).PartIndex Or Clnt(ex).PartCount > 0 Then
                                Clnt(ex).PartIndex = Rec(L_Cnt).PartIndex
                            End If
                        ElseIf Clnt(ex).PartCount > Rec(L_Cnt).PartCount Then
                            Clnt(ex).PartIndex = Rec(L_Cnt).PartIndex
                            Clnt(ex).PartCount = Rec(L_Cnt).PartCount
                        End If
                        Found = True
                        Exit For
                    End If
                Next

                If Not Found Then
                    L_Update += 1
                    ReDim Preserve Clnt(L_Update - 1)
                    Clnt(L_Update - 1) = Rec(L_Cnt)
                End If
            End If
        Next


        ' *******************************************************
        ' BackUp_Day より古いファイルを Web から削除する
        ' *******************************************************
        For L_Cnt = 0 To Rec.Length - 1

            ' Every listed entry is tested, not only Kind 1, and one with PartCount 0 is never
            ' deleted. An entry with parts goes when PartCount exceeds LogDay or it is older than
            ' BackUp_Day. With LogDay 3, PartCount 4 goes at any age and PartCount 2 only if
            ' older; with LogDay 0, every entry with parts goes.
            If Rec(L_Cnt).PartCount > 0 AndAlso (Rec(L_Cnt).PartCount > LogDay Or Rec(L_Cnt).ModifiedAt < BackUp_Day) Then

                ' The server BasePath is stripped from the full path to give the path DeleteFile
                ' takes. A failed delete returns -1 without a message, stopping the walk.
                sDelFile = backupSettings.RemovePrefix(Rec(L_Cnt).FullPath, StartupModule.Ini.Settings.Servers(Index).BasePath)

                RC = AppGlobals.WebClient.DeleteFile(sDelFile, Nothing, False, Nothing)

                If RC < 0 Then
                    Return -1
                End If

                ' The dav010 row is also removed only when LogDay is 0, the entry is part 1 of 1
                ' (PartIndex at most 1), and the merged entry for its name has a PartCount above
                ' 0, meaning no PartCount 0 copy of that name was listed.
                If LogDay = 0 AndAlso (Rec(L_Cnt).PartCount = 1 And Rec(L_Cnt).PartIndex <= 1) Then

                    For ex = 0 To Clnt.Length - 1
                        If Clnt(ex).BaseName = Rec(L_Cnt).BaseName Then
                            Part_Cnt = Clnt(ex).PartCount
                            Exit For
                        End If
                    Next

                    ' 条件に該当するデータがあれば、データを削除する
                    If Part_Cnt > 0 Then
                        S_name_C = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(Index).BasePath)

                        ' The local full name is rebuilt with the same steps as SyncFileEntry so
                        ' the delete hits the row it inserted. The delete keys on s_name and
                        ' fullfname only, so it removes rows of every kind code with that name.
                        Fullfname_C = AppGlobals.WebClient.ToLocalPath(Rec(L_Cnt).BaseName, "")

                        If StartupModule.Ini.Settings.ArchiveMode <> 0 Then
                            Fullfname_C = backupSettings.RemoveSuffix(Fullfname_C, ".zip")
                            Fullfname_C = backupSettings.RemoveSuffix(Fullfname_C, ".Fx")
                        End If

                        Folder_C = AppGlobals.WebClient.ToLocalPath(Rec(L_Cnt).RootRelativePath, "/" & StartupModule.Ini.Settings.Servers(Index).BackupSuffix)

                        Fullfname_C = fileCollector.NormalizePath(Folder_C & "\" & Fullfname_C)

                        sSql = ""
                        sSql = sSql & "delete from DAV010 "
                        sSql = sSql & " where s_name    ='" & Replace(S_name_C, "'", "''") & "' "
                        sSql = sSql & "   and fullfname ='" & Replace(Fullfname_C, "'", "''") & "' "

                        RC = Connect.ExecuteSql(sSql)

                        If RC < 0 Then
                            Return -1
                        End If
                    End If
                End If
            End If
        Next

        ' *********************************************
        '  副 Folder を調査する
        ' *********************************************
        Dim RecC As Integer = 0

        ' Subfolders are walked after this folder's deletions, with the same limits and the same
        ' depth rules as SyncFolderTree.
        For RecC = 0 To Rec.Length - 1
            If Rec(RecC).Kind = 2 Then
                If Rec(RecC).Name.Trim() <> "" And Rec(RecC).Name.Trim() <> "/" Then
                    RC = SyncFolderTreeByDate(Index, _
                                              Connect, _
                                              Rec(RecC).RootRelativePath & Rec(RecC).BaseName, _
                                              LogDay, _
                                              BackUp_Day, _
                                              LB1, _
                                              LB2, _
                                              Cnt, _
                                              sLogDay)

                    If RC < 0 Then
                        Return RC
                    End If
                End If
            End If
        Next

        Return 1
    End Function

End Module
