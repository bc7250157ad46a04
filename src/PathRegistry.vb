''' <summary>
''' Keeps the dav013 folder table in step with the file paths in dav010. NormalizePath turns a path
''' into its lower-case parent folder, keeping a UNC prefix intact. RegisterFolderChain then inserts
''' folders from the deepest upward through RegisterFolderLevel, stopping at the first one already
''' present and treating its ancestors as present too. RegisterParentFolders walks upward the other
''' way, deleting a folder's dav013 rows and those below it while no dav010 row lies under that
''' folder. RebuildFileIndex empties dav013, refills it from every dav010 row, and recreates the
''' parent index after the load.
''' </summary>
Public Module PathRegistry

    Public Const FlagOn = "1"
    Public Const FlagOff = "0"

    ''' <summary>
    ''' Shared BackupSettings instance, used here only for string trimming and label updates.
    ''' </summary>
    Private string_ As New BackupSettings

    ' *************************************************
    '  Folder Name 整合
    ' *************************************************
    Public Function NormalizePath( _
                    ByVal Folder As String) As String

        Dim UNC As Boolean = False
        Dim s As String = ""
        Dim L_Folder As String = ""
        Dim wk_Folder() As String
        Dim I As Integer = 0

        ' Returns the parent folder, lower-cased: c:\Data\a.txt gives c:\data, and \\srv\share\x
        ' gives \\srv\share. A single segment such as c: gives an empty string, which ends the
        ' upward loop in RegisterParentFolders.
        Folder = Folder.ToLower().Trim()

        ' 最後の \ 削除。
        Folder = string_.RemoveSuffix(Folder, "\")

        '先頭２つの \ だった場合は UNC とする。
        If string_.TrimToLength(Folder, 2) = "\\" Then

            UNC = True
            Folder = string_.RemovePrefix(Folder, "\\")

        End If

        wk_Folder = Split(Folder, "\")

        ' The stripped \\ is put back on the first segment so the result keeps its UNC form.
        If UNC = True Then wk_Folder(0) = "\\" & wk_Folder(0)

        S = ""

        For I = 0 To wk_Folder.Length - 2
            If I > 0 Then S = S & "\"
            S = S & wk_Folder(I)
        Next

        S = string_.RemoveSuffix(S, "\")

        Return S

    End Function

    ' *************************************************
    ' Folder  & File Check Insert  DAV013
    ' *************************************************
    Public Function RegisterFolderPath( _
                    ByVal S_Name As String, _
                    ByVal P_Code As String, _
                    ByVal FullName As String) As Integer

        Dim Folder As String

        Dim RC As Integer = 0

        ' FullName is a file path, so only its parent folder and that folder's ancestors are
        ' registered.
        Folder = NormalizePath(FullName)

        Return RegisterFolderChain(S_Name, P_Code, Folder)

    End Function

    ' *************************************************
    ' 下位フォルダから順に dav013 に登録する
    ' *************************************************
    Public Function RegisterFolderChain( _
                    ByVal S_Name As String, _
                    ByVal P_Code As String, _
                    ByVal Fullname As String) As Integer

        Dim UNC As Boolean = False
        Dim S As String = ""
        Dim wk_Folder() As String
        Dim RC As Integer = 0

        P_Code = P_Code.Trim()
        Fullname = Fullname.ToLower().Trim()

        ' 最後の \ 削除。
        Fullname = string_.RemoveSuffix(Fullname, "\")

        '先頭２つの \ だった場合は UNC とする。
        If string_.TrimToLength(Fullname, 2) = "\\" Then

            UNC = True
            Fullname = string_.RemovePrefix(Fullname, "\\")

        End If

        wk_Folder = Split(Fullname, "\")

        If UNC = True Then wk_Folder(0) = "\\" & wk_Folder(0)

        ' Prefixes are tried from longest to shortest: c:\data\sub registers c:\data\sub, then
        ' c:\data, then c:. A 0 from RegisterFolderLevel means the folder already exists, so the
        ' loop stops and treats every shorter prefix as registered.
        For I As Integer = wk_Folder.Length - 1 To 0 Step -1

            S = ""

            For J As Integer = 0 To I
                If J > 0 Then S = S & "\"
                S = S & wk_Folder(J)
            Next

            RC = RegisterFolderLevel(S_Name, P_Code, S)

            If RC = 0 Then
                Return 1
            End If

            If RC < 0 Then
                Return RC
            End If

        Next

        Return 1

    End Function

    ' *************************************************
    ' Record Check Insert dav013
    ' *************************************************
    Public Function RegisterFolderLevel( _
                        ByVal S_Name As String, _
                        ByVal P_Code As String, _
                        ByVal Folder As String) As Integer

        Dim Rec As OdbcDataAccess.Record
        Dim Parent As String
        Dim RC As Integer = 0

        S_Name = S_Name.Trim()
        P_Code = P_Code.Trim()
        Folder = Folder.ToLower().Trim()
        Folder = string_.RemoveSuffix(Folder, "\")

        ' Parent stores this folder's own parent, the column that the dav013_parent index on
        ' s_name, p_code and parent covers.
        Parent = NormalizePath(Folder)

        RC = AppGlobals.DataAccess.ExistsKey(S_Name, P_Code, Folder)

        ' 0 reports an existing row, which RegisterFolderChain reads as its stop signal. A new row
        ' returns InsertRecord's result, so an InsertRecord result of 0 would stop the chain as
        ' well.
        If RC > 0 Then
            Return 0
        End If

        If RC < 0 Then
            Return RC
        End If

        Rec.SName = S_Name
        Rec.PCode = P_Code
        Rec.Folder = Folder
        Rec.Parent = Parent
        Rec.DelFlag = "0"

        RC = AppGlobals.DataAccess.InsertRecord(Rec)

        Return RC

    End Function

    ' *************************************************
    ' Record Delete of dav013
    ' *************************************************
    Public Function DeleteFolderRecords( _
                        ByVal S_Name As String, _
                        ByVal P_Code As String, _
                        ByVal Folder As String) As Integer

        Dim SQL As String = ""
        Dim RC As Integer = 0

        ' Folder is lowered and stripped of a trailing backslash, the same form
        ' RegisterFolderLevel stores.
        Folder = Folder.ToLower().Trim()
        Folder = string_.RemoveSuffix(Folder, "\")

        SQL = ""
        SQL = SQL & "delete from dav013 "
        SQL = SQL & " where s_name ='" & Replace(S_Name.Trim(), "'", "''") & "' "
        SQL = SQL & "   and p_code ='" & Replace(P_Code.Trim(), "'", "''") & "' "
        ' The folder itself and everything below it ("x\..."); c:\ab is not under c:\a.
        SQL = SQL & "   and (folder = '" & Replace(Folder, "'", "''") & "' or folder like '" & Replace(Folder, "'", "''") & "\%') "

        RC = AppGlobals.DataAccess.ExecuteSql(SQL)

        Return RC

    End Function

    ' *************************************************
    ' Record Check of dav013
    ' *************************************************
    Public Function RegisterParentFolders( _
                    ByVal S_Name As String, _
                    ByVal P_Code As String, _
                    ByVal Fullname As String) As Integer

        Dim SP_Folder As String
        Dim i As Integer = 0

        Fullname = Fullname.ToLower().Trim()

        SP_Folder = NormalizePath(Fullname)

        ' Starting from the parent of Fullname and moving up, each folder with no dav010 row under
        ' it has its dav013 rows removed. The loop stops at the first folder that still has files
        ' (result 0) or when NormalizePath runs out of segments.
        Do While SP_Folder <> ""

            ' Dmy.txt is appended only so that NormalizePath in RegisterFolderIfMissing
            ' gives SP_Folder itself.
            Dim SP_Check_File As String = SP_Folder & "\Dmy.txt"

            ' Record Insert folder
            i = RegisterFolderIfMissing(S_Name, P_Code, SP_Check_File)

            If i = 0 Then
                Return 1
            End If

            If i < 0 Then
                Return i
            End If

            SP_Folder = NormalizePath(SP_Folder)

        Loop

        Return 1

    End Function


    ' *************************************************
    ' Record Check dav010 & dav013
    ' *************************************************
    Public Function RegisterFolderIfMissing( _
                        ByVal S_Name As String, _
                        ByVal P_Code As String, _
                        ByVal FullName As String) As Integer

        Dim Connect As OdbcRecordStore = New OdbcRecordStore(AppGlobals.MainConnection)

        Dim SQL As String = ""
        Dim Folder As String

        Dim RC As Integer = 0

        FullName = FullName.ToLower().Trim()
        Folder = NormalizePath(FullName)

        SQL = ""

        SQL = SQL & "select count(*) from dav010 "
        SQL = SQL & " where s_name    ='" & Replace(S_Name.Trim(), "'", "''") & "' "
        SQL = SQL & "   and p_code    ='" & Replace(P_Code.Trim(), "'", "''") & "' "
        ' fullfname is matched by prefix against the lower-cased folder, within the same s_name
        ' and p_code.
        SQL = SQL & "   and fullfname like '" & Replace(Folder, "'", "''") & "%' "

        RC = Connect.ExistsBySql(SQL)

        If RC > 0 Then
            Connect.Dispose(False)
            Return 0
        End If

        If RC < 0 Then
            Connect.Dispose(False)
            Return RC
        End If

        ' No dav010 row remains under the folder, so its dav013 row and every row below it are
        ' deleted, and the delete's result is returned.
        RC = DeleteFolderRecords(S_Name, P_Code, Folder)

        Connect.Dispose(False)

        Return RC

    End Function

    ' *************************************************
    ' dav013 の再作成
    ' *************************************************
    Public Function RebuildFileIndex(Optional ByRef LB As Label = Nothing) As Integer

        Dim Connect As OdbcRecordStore = New OdbcRecordStore(AppGlobals.MainConnection)

        Dim L_RecCnt As Integer
        Dim SQL As String = ""
        Dim RC As Integer = 0

        string_.SetLabelText("dav013 削除中。。。", LB)

        SQL = ""
        SQL = SQL & "delete from dav013 "

        ' dav013 is emptied for every site and the parent index is dropped. RefreshIndexFile(True)
        ' recreates the index only after every row has loaded.
        RC = AppGlobals.DataAccess.ExecuteSql(SQL)

        ' *****************************
        '   Indexファイル 削除。
        ' *****************************
        RC = RefreshIndexFile(False)

        ' *****************************
        '  データリーダを取得
        ' *****************************
        SQL = ""
        SQL = SQL & "select * from dav010 order by s_name,fullfname "

        RC = Connect.OpenReader(SQL)

        If RC < 0 Then
            string_.SetLabelText("", LB)

            MsgBox("ClsODBC_dav010.データリーダ 作成エラー")
            Return -1
        End If

        ' An empty dav010 returns 0, leaving dav013 empty and the index not recreated.
        If RC = 0 Then
            RC = Connect.CloseReader()
            Connect.Dispose(False)

            string_.SetLabelText("", LB)
            Return 0

        End If

        '
        '             dav010
        '             ======
        '
        Dim L_Filename As String

        L_RecCnt = 0


        ' ====================
        Try
            While Connect.ReadNext() = 1

                L_RecCnt = L_RecCnt + 1
                '
                string_.SetLabelText(L_RecCnt & "：" & Connect.CurrentRecord.SiteName & " " & Connect.CurrentRecord.FullFileName, LB)

                ' Each row's file name becomes its folder, registered with the row's site name and
                ' with its kind code as p_code. After a folder's first file, the chain for each
                ' later file there stops at its first lookup.
                L_Filename = NormalizePath(Connect.CurrentRecord.FullFileName)

                RC = RegisterFolderChain(Connect.CurrentRecord.SiteName, Connect.CurrentRecord.Code, L_Filename)

                ' A failure closes the reader and returns -1 without recreating the index.
                If RC < 0 Then
                    RC = Connect.CloseReader()
                    Connect.Dispose(False)
                    Return -1
                End If

            End While
            '
            RC = Connect.CloseReader()
            Connect.Dispose(False)
            '
            '     Index 作成
            '
            string_.SetLabelText("インデックス作成中。。", LB)
            RC = RefreshIndexFile(True)
            '
            string_.SetLabelText("", LB)

            ' The result is the number of dav010 rows processed.
            Return L_RecCnt

        Catch e As Exception

            ' On an exception the reader is closed and a message is shown. The function then
            ' returns the count reached so far without recreating the index.
            RC = Connect.CloseReader()

            MessageBox.Show("dav013 の再作成に失敗しました。" & vbCrLf & e.Message, _
                            "", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Connect.Dispose(False)

        string_.SetLabelText("", LB)

        Return L_RecCnt

    End Function

    ' *************************************************
    ' dav013 の検索用インデックス　（False = 削除、True = 作成）
    ' *************************************************
    Private Function RefreshIndexFile(ByVal Create As Boolean) As Integer
        Dim msg As String = ""
        If Create Then
            ' The index covers s_name, p_code and parent, the columns RegisterFolderLevel fills
            ' and looks up by.
            Return AppGlobals.DataAccess.ExecuteSql("create index dav013_parent on dav013 (s_name,p_code,parent)", msg)
        End If
        Return AppGlobals.DataAccess.ExecuteSql("drop index dav013_parent on dav013", msg)
    End Function

End Module
