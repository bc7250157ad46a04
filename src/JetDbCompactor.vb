' Compacts an .mdb file in place through OLE DB connection strings, and creates new .mdb files.
' CompactMdbFile builds source and _tmp destination strings with BuildConnectionString and hands
' both to JetCompacter. It then rotates numbered backups so the original becomes the _001 copy,
' and moves the temp file into the original's name. Success returns 1 and failure -1, with the
' message sent to ErrMessage or to a message box.
Imports System.IO
Module JetDbCompactor
    Public Function CompactMdbFile(ByVal AccFileName As String, ByVal JetPassword As String, Optional ByVal LogSave As Integer = 3, Optional ByRef ErrMessage As Object = Nothing) As Integer
        Dim Result As Integer = 0
        Dim clsdbrepair As JetCompacter = Nothing
        Dim tmpFile, ErrMsg, FolderPath, fname, ext As String
        Dim Pre As String, Post As String
        FolderPath = Path.GetDirectoryName(AccFileName)
        fname = Path.GetFileNameWithoutExtension(AccFileName)
        ext = Path.GetExtension(AccFileName)
        '________________ 指定拡張子チェック
        Application.DoEvents()
        Select Case UCase(ext)
            Case ".MDB" '正常 → 次へ
            Case Else '異常
                ErrMsg = "＜＜ MDB最適化エラー ＞＞" & vbCrLf & vbCrLf & _
                         "MDBファイルではありません。" & vbCrLf & vbCrLf & _
                         "FileName=" & AccFileName
                If Not IsNothing(ErrMessage) Then
                    ErrMessage = ErrMsg
                Else
                    MessageBox.Show(ErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return -1
        End Select
        '________________ メイン処理
        tmpFile = Path.Combine(FolderPath, fname & "_tmp" & ext)  '一時DB名セット
        ' The same trimmed password goes into both strings, so they differ only in Data Source.
        Pre = BuildConnectionString(AccFileName, JetPassword)
        Post = BuildConnectionString(tmpFile, JetPassword)
        Try
            If File.Exists(tmpFile) Then File.Delete(tmpFile)
            clsdbrepair = New JetCompacter
            ' No result is checked here. A failure reaches the Catch only as an exception, and the
            ' file moves below run only after this call returns normally.
            clsdbrepair.CompactDatabase(Pre, Post)
            clsdbrepair = Nothing
            RotateBackups(AccFileName, LogSave)  'ファイル入れ替え 旧ファイルに世代名を付ける
            If File.Exists(AccFileName) Then File.Delete(AccFileName)
            File.Move(tmpFile, AccFileName)  '圧縮したファイルに入れ替え
            Result = 1
        Catch ex As Exception
            ErrMsg = "MDBの最適化に失敗しました。 on atMDB最適化" & vbCrLf & ex.Message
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
    ''' Returns 1 when JetCreator.Create accepts the connection string. Otherwise it shows a message
    ''' box and returns -1, with no ErrMessage route.
    ''' </summary>
    Public Function CreateMdbFile(ByVal AccFileName As String, ByVal JetPassword As String) As Integer
        'COMのクラスカテゴリが登録されているところでは作動する
        Dim Result As Integer = 0
        Dim ErrMsg, FullName As String
        Dim Catalog As JetCreator

        FullName = BuildConnectionString(AccFileName, JetPassword)
        Try
            Catalog = New JetCreator
            Catalog.Create(FullName)
            Result = 1
        Catch ex As Exception
            ErrMsg = "MDBの作成に失敗しました。 on atMDB作成" & vbCrLf & ex.Message
            MsgBox(ErrMsg)
            Result = -1
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' For "a.mdb " with password " pw", this returns Provider=Microsoft.Jet.OLEDB.4.0;Jet
    ''' OLEDB:Database Password=pw;Data Source=a.mdb; and a blank password omits the password part.
    ''' </summary>
    Private Function BuildConnectionString(ByVal AccFileName As String, ByVal JetPassword As String) As String
        Dim Provider As String
        Provider = "Provider=Microsoft.Jet.OLEDB.4.0;"
        JetPassword = JetPassword.Trim
        If JetPassword <> "" Then
            Provider = Provider & "Jet OLEDB:Database Password=" & JetPassword & ";"
        End If
        Provider = Provider & "Data Source=" & AccFileName.Trim & ";"
        Return Provider
    End Function
    '
    Private Sub RotateBackups(ByVal FileName As String, ByVal LogSave As Integer)
        '↓ パス名から世代名を付加する処理
        Dim Qpath, Qfname, Qnumb, Qext As String
        Dim OldFileName As String = ""
        Dim NewFileName As String = ""
        Dim q As Integer = 0
        ' Same generation scheme as above: with LogSave=3, _003 to _023 are deleted, _002 becomes
        ' _003 and _001 becomes _002, then the file becomes _001. Values outside 1 to 999 skip
        ' rotation.
        If LogSave > 999 Or LogSave < 1 Then Exit Sub '  cancel処理

        Qpath = Path.GetDirectoryName(FileName)
        Qfname = Path.GetFileNameWithoutExtension(FileName)
        Qext = Path.GetExtension(FileName)
        For q = LogSave + 20 To LogSave Step -1
            Qnumb = SetZero(q)
            NewFileName = Path.Combine(Qpath, Qfname & "_" & Qnumb & Qext)
            If File.Exists(NewFileName) Then File.Delete(NewFileName)
        Next
        For q = LogSave - 1 To 1 Step -1
            Qnumb = SetZero(q)
            OldFileName = Path.Combine(Qpath, Qfname & "_" & Qnumb & Qext)
            Qnumb = SetZero(q + 1)
            NewFileName = Path.Combine(Qpath, Qfname & "_" & Qnumb & Qext)
            If File.Exists(OldFileName) Then Rename(OldFileName, NewFileName)   'VB関数
        Next

        OldFileName = FileName
        Qnumb = SetZero(1)
        NewFileName = Path.Combine(Qpath, Qfname & "_" & Qnumb & Qext)
        If File.Exists(OldFileName) Then
            File.Move(OldFileName, NewFileName)
        End If
    End Sub
    Private Function SetZero(ByVal numb As Integer) As String
        Return Right("000" & Trim(Str(numb)), 3)
    End Function
End Module
