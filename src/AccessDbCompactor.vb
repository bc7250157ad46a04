' Compacts an Access database file in place while keeping numbered backup generations, and reports
' a database's format version. CompactAccessDb checks the extension and has
' CompactAccessDbWithPassword write a compacted copy to a _tmp file beside the original. It then
' calls RotateBackups to shift older copies and rename the original to the _001 name, and moves
' the temp file into the original's place. Results are 1 for success and -1 for failure.
Imports System.IO

Module AccessDbCompactor
    ''' <summary>
    ''' The extension check ignores case, so a.Accdb passes. A caller that wants no dialogs passes
    ''' any non-Nothing object as ErrMessage, and it is replaced with the message text. When the
    ''' compaction step itself fails, that step shows its own message box and ErrMessage is left as
    ''' passed.
    ''' </summary>
    Public Function CompactAccessDb(ByVal AccFileName As String, ByVal JetPassword As String, Optional ByVal LogSave As Integer = 3, Optional ByRef ErrMessage As Object = Nothing) As Integer
        Dim Result As Integer = 0
        Dim tmpFile, ErrMsg, FolderPath, fname, ext As String
        FolderPath = Path.GetDirectoryName(AccFileName)
        ' A bare file name yields an empty directory, and "." keeps the temp path relative to the
        ' current folder instead of producing a root path such as \a_tmp.mdb.
        If FolderPath = "" Then FolderPath = "."
        fname = Path.GetFileNameWithoutExtension(AccFileName)
        ext = Path.GetExtension(AccFileName)
        '________________ 指定拡張子チェック
        Select Case UCase(ext)
            Case ".MDB", ".ACCDB" '正常 → 次へ
            Case Else '異常
                ErrMsg = "＜＜ アクセスＤＢ最適化エラー ＞＞" & vbCrLf & vbCrLf & _
                         "MDB or AccDBファイルではありません。" & vbCrLf & vbCrLf & _
                         "FileName=" & AccFileName
                If Not IsNothing(ErrMessage) Then
                    ErrMessage = ErrMsg
                Else
                    MessageBox.Show(ErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return -1
        End Select
        '________________ メイン処理
        tmpFile = FolderPath & "\" & fname & "_tmp" & ext  '一時DB名セット
        Try
            ' A leftover temp file from an earlier run is removed first so the compacted copy can
            ' be written under that name.
            If File.Exists(tmpFile) Then File.Delete(tmpFile)
            Result = CompactAccessDbWithPassword(AccFileName, tmpFile, JetPassword)
            If Result < 1 Then Return -1
            ' Order matters: the original is renamed to the _001 generation before the temp file
            ' takes its name. If LogSave is outside 1 to 999, rotation does nothing and the next
            ' line deletes the original with no copy kept.
            RotateBackups(AccFileName, LogSave)  'ファイル入れ替え 旧ファイルに世代名を付ける
            If File.Exists(AccFileName) Then File.Delete(AccFileName)
            File.Move(tmpFile, AccFileName)  '圧縮したファイルに入れ替え
            Result = 1
        Catch ex As Exception
            ErrMsg = "アクセスＤＢ最適化に失敗しました。 on atAccDB最適化" & vbCrLf & ex.Message
            If Not IsNothing(ErrMessage) Then
                ErrMessage = ErrMsg
            Else
                MessageBox.Show(ErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Result = -1
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' The output format follows the destination extension: .MDB in any case gets dbVersion40, and
    ''' every other extension gets dbVersion120. A password that is empty after trimming means no
    ''' connect argument is passed; any other password is sent as MS Access;PWD=. On any exception,
    ''' including a Nothing password, a message box is shown and -1 is returned.
    ''' </summary>
    Public Function CompactAccessDbWithPassword(ByVal fromAccFileName As String, ByVal ToAccFileName As String, ByVal JetPassword As String) As Integer
        Dim clsdbrepair As New DaoEngine
        Dim ext As String
        Try
            ext = Path.GetExtension(ToAccFileName).ToUpper
            JetPassword = JetPassword.Trim
            If JetPassword = "" Then
                If ext = ".MDB" Then
                    clsdbrepair.CompactDatabase(fromAccFileName, ToAccFileName, ";LANGID=0x0411;CP=932;COUNTRY=0", DbFormatOption.dbVersion40)
                Else
                    clsdbrepair.CompactDatabase(fromAccFileName, ToAccFileName, ";LANGID=0x0411;CP=932;COUNTRY=0", DbFormatOption.dbVersion120)
                End If
            Else
                If ext = ".MDB" Then
                    clsdbrepair.CompactDatabase(fromAccFileName, ToAccFileName, ";LANGID=0x0411;CP=932;COUNTRY=0", DbFormatOption.dbVersion40, "MS Access;PWD=" & JetPassword & ";")
                Else
                    clsdbrepair.CompactDatabase(fromAccFileName, ToAccFileName, ";LANGID=0x0411;CP=932;COUNTRY=0", DbFormatOption.dbVersion120, "MS Access;PWD=" & JetPassword & ";")
                End If
            End If
            Return 1
        Catch ex As Exception
            MsgBox("アクセスDBの最適化に失敗しました。on atAccDB最適化" & vbCrLf & fromAccFileName & vbCrLf & ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Opens the database neither exclusive nor read-only and returns its trimmed Version property,
    ''' writing a readable label to C_VersionCode. For example "12.0" returns "12.0" and sets
    ''' "(AccDB)Access 2007 ". On failure it shows a message box and returns "", and C_VersionCode
    ''' stays empty because it is cleared first.
    ''' </summary>
    Public Function GetAccessVersion(ByVal AccFileName As String, ByVal JetPassword As String, Optional ByRef C_VersionCode As String = "") As String
        Dim Password As String
        Dim db As DaoDatabase
        Dim DBEngine As New DaoEngine
        Dim Version As String = ""

        Password = ""
        C_VersionCode = ""

        If Trim(JetPassword) = "" Then
            Password = ""
        Else
            Password = "MS Access;PWD=" & Trim(JetPassword) & ";"
        End If
        Try
            db = DBEngine.OpenDatabase(AccFileName, False, False, Password)
            Version = db.Version.Trim

            db.Close()
            db = Nothing
            DBEngine = Nothing

            Select Case Version
                Case "1.0"
                    C_VersionCode = "(MDB)Access 1.0"
                Case "1.1"
                    C_VersionCode = "(MDB)Access 1.1 / （VB3）"
                Case "2.0"
                    C_VersionCode = "(MDB)Access 2.0 / Jet.OLEDB.4.0"
                Case "2.5"
                    C_VersionCode = "(MDB)DAO 2.5(MDB)"
                Case "3.0"
                    C_VersionCode = "(MDB)Access 95 / DAO 3.0（VB4(32)） / Jet.OLEDB.3.51 / Jet.OLEDB.4.0"
                Case "3.5"
                    C_VersionCode = "(MDB)Access 97 / Access 2000 / DAO 3.5x（VB5）"
                Case "4.0"
                    C_VersionCode = "(MDB)Access 2000 / Jet.OLEDB.4.0 / DAO 3.6/ VB2010"
                Case "12.0"
                    C_VersionCode = "(AccDB)Access 2007 "
                Case "14.0"
                    C_VersionCode = "(AccDB)Access 2010(暗号化?) "
                ' Unlisted versions are still returned, with the raw value appended to the label.
                Case Else
                    C_VersionCode = "未知のバージョン  VerNO=" & Version
            End Select
            Return Version
        Catch ex As Exception
            MsgBox("アクセスDBのバージョン取得に失敗しました。on atGetAccessVersion" & vbCrLf & AccFileName & vbCrLf & ex.Message)
            Return ""
        End Try
    End Function
    '
    Private Sub RotateBackups(ByVal FileName As String, ByVal LogSave As Integer)
        '↓ パス名から世代名を付加する処理
        Dim Qpath, Qfname, Qnumb, Qext As String
        Dim OldFileName As String = ""
        Dim NewFileName As String = ""
        Dim q As Integer = 0
        If LogSave > 999 Or LogSave < 1 Then Exit Sub '  cancel処理

        Qpath = Path.GetDirectoryName(FileName)
        If Qpath = "" Then Qpath = "."
        Qfname = Path.GetFileNameWithoutExtension(FileName)
        Qext = Path.GetExtension(FileName)
        ' Deletes generations LogSave through LogSave+20 so the slot the oldest kept copy moves
        ' into is free for Rename, which fails on an existing target. With LogSave=3 and a.mdb,
        ' this removes a_023 down to a_003.
        For q = LogSave + 20 To LogSave Step -1
            Qnumb = SetZero(q)
            NewFileName = Qpath & "\" & Qfname & "_" & Qnumb & Qext
            If File.Exists(NewFileName) Then File.Delete(NewFileName)
        Next
        ' Shifting from the highest number down keeps each target free: with LogSave=3, a_002
        ' becomes a_003, then a_001 becomes a_002.
        For q = LogSave - 1 To 1 Step -1
            Qnumb = SetZero(q)
            OldFileName = Qpath & "\" & Qfname & "_" & Qnumb & Qext
            Qnumb = SetZero(q + 1)
            NewFileName = Qpath & "\" & Qfname & "_" & Qnumb & Qext
            If File.Exists(OldFileName) Then Rename(OldFileName, NewFileName)   'VB関数
        Next

        ' The current file takes the freed _001 name. With LogSave=1, only this step runs after
        ' the deletes.
        OldFileName = FileName
        Qnumb = SetZero(1)
        NewFileName = Qpath & "\" & Qfname & "_" & Qnumb & Qext
        If File.Exists(OldFileName) Then
            File.Move(OldFileName, NewFileName)
        End If
    End Sub
    Private Function SetZero(ByVal numb As Integer) As String
        ' Str(7) gives " 7", trimmed to "7", so "0007" becomes "007".
        Return Right("000" & Trim(Str(numb)), 3)
    End Function
End Module
