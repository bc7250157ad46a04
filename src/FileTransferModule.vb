' Turns single files into packed form and back, writes one-line transfer log records, builds and
' recognises the ~!ac and ~!db marked paths, keeps the user password in the settings store, and
' clears or compacts the tracking databases. UploadFile and CopyFileToTarget mirror each other.
' Both read ArchiveMode from StartupModule.Ini.Settings when they are called, so a file must be
' unpacked while the mode it was packed under is still set. GetExtensionByMode gives the suffix
' each mode leaves on packed files, which RemoteFileOps uses to match server entries. The helper
' objects below are created once with the module and reused by every call that needs them.
Imports System.IO

''' <summary>
''' Shared helpers for packing, unpacking, logging, special paths and the stored password.
''' Ini.Settings.ArchiveMode picks the format: 0 is a plain copy, 2 is zip, 3 is PackFiles at level
''' 5, and 1 or any other value is PackFiles at level 1.
''' </summary>
Module FileTransferModule
  '###############################################################
  '#
  '# 開発用　ファンクション
  '#
  '###############################################################

#Region "Const"
  Private Const CheckEnabled As Boolean = True
  ''' <summary>
  ''' Legend for the three marks that the status overload of WriteLogEntry puts at the start of each
  ''' record, for positive, zero and negative status.
  ''' </summary>
  Public Const StatusLegend As String = "○:成功  －:スキップ  ★:失敗"
  Private Const PasswordKeyName As String = "Pcv4Tnm"
#End Region

#Region "Declare"
  ''' <summary>
  ''' Gives the prefix removal, padding and ending helpers used by IsCompressTarget, WriteLogEntry,
  ''' ResolveRemotePath and NormalizeDrivePath.
  ''' </summary>
  Private stringTool As BackupSettings = New BackupSettings

  ''' <summary>
  ''' Appends log lines and joins or normalises paths, for WriteLogEntry, BuildMarkedPath and
  ''' ResolveRemotePath.
  ''' </summary>
  Private fileTool As FileCollector = New FileCollector
  ''' <summary>
  ''' Used only by DeleteDavRecords to run its four delete statements.
  ''' </summary>
  Private sqlRunner As DbCommandRunner = New DbCommandRunner

  ''' <summary>
  ''' Supplies the server key that WriteLogEntry writes into the log's name column.
  ''' </summary>
  Private pathTool As PathBuilder = New PathBuilder

#End Region

#Region "開発用 ********************************************************************************"
  '----------------------------------------------------
  '   モードから拡張子を返す
  '----------------------------------------------------
  Public Function GetExtensionByMode(ByVal mode As Integer) As String

    Dim ext As String = ""
    ' Modes 1 and 3 and any unlisted value all give .Fx, matching UploadFile, where those modes go
    ' through PackFiles. Mode 0 copies the file unchanged and adds no suffix, and mode 2 gives
    ' .zip. For example, ArchiveMode 7 returns .Fx.
    Select Case mode
      Case 0
        ext = ""
      Case 1
        ext = ".Fx"
      Case 2
        ext = ".zip"
      Case 3
        ext = ".Fx"
      Case Else
        ext = ".Fx"
    End Select
    Return ext

  End Function

  '----------------------------------------------------
  '   ファイルを圧縮・暗号化して出力する
  '----------------------------------------------------
  Public Function UploadFile(ByVal sourcePath As String, ByVal targetPath As String, Optional ByRef errMsg As Object = Nothing, Optional ByRef lab As Windows.Forms.Label = Nothing) As Integer

    ' The password check runs before the mode is looked at, so even the plain-copy mode 0 refuses
    ' to run when UserPassword has fewer than 10 characters. In that case -1 is returned and
    ' targetPath is not touched.
    If StartupModule.Ini.Settings.UserPassword.Length < 10 Then
      MessageBox.Show("＜＜  Fonline  ＞＞" + vbCrLf + vbCrLf + "エラー" + vbCrLf + "まだ、パスワードが登録されていないので、処理を中止します。" + vbCrLf + vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return -1
    End If

    ' Decided from the extension of sourcePath, and read only by the zip branch.
    Dim useCompress As Boolean = IsCompressTarget(sourcePath)
    ' Created on every call, even in modes that never use it, and released after the Select.
    Dim archiver As ZipArchiver = New ZipArchiver
    Dim result As Integer = 0

    Select Case StartupModule.Ini.Settings.ArchiveMode
      Case 0
        ' Mode 0 overwrites any existing target and leaves result at 0.
        File.Copy(sourcePath, targetPath, True)
      Case 1
        ' PackFiles gets a one-element file array, both CopPassword and UserPassword, a level
        ' argument of 1 and the no-compress extension list. Its return value becomes the result
        ' unchanged.
        result = ArchiveApi.PackFiles(targetPath, New String() {sourcePath}, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, 1, StartupModule.Ini.Settings.NoCompressExtensions, "", lab, Nothing, Nothing, Nothing)
      Case 2
        ' True as the fourth argument selects packing. CopyFileToTarget passes False with the same
        ' other arguments to reverse it.
        result = archiver.RunArchive(sourcePath, targetPath, StartupModule.Ini.Settings.UserPassword, True, useCompress, errMsg, lab, True)
      Case 3
        StartupModule.Log.Write(0, "Fx暗号化開始(2重暗号) " + sourcePath, "")
        ' Same call as mode 1 except for level 5, with a start entry written to the log first.
        result = ArchiveApi.PackFiles(targetPath, New String() {sourcePath}, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, 5, StartupModule.Ini.Settings.NoCompressExtensions, "", lab, Nothing, Nothing, Nothing)
      Case Else
        result = ArchiveApi.PackFiles(targetPath, New String() {sourcePath}, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, 1, StartupModule.Ini.Settings.NoCompressExtensions, "", lab, Nothing, Nothing, Nothing)
    End Select

    ' Reached on every mode's path, so the archiver is released whichever branch ran.
    archiver.Release(False)
    Return result

  End Function

  '----------------------------------------------------
  '   ファイルを解凍・復号して出力する
  '----------------------------------------------------
  Public Function CopyFileToTarget(ByVal sourcePath As String, ByVal targetPath As String, Optional ByRef errMsg As Object = Nothing, Optional ByRef lab As Windows.Forms.Label = Nothing) As Integer

    Dim useCompress As Boolean
    Dim archiver As ZipArchiver = New ZipArchiver
    Dim result As Integer = 0
    ' Here the decision uses targetPath, the unpacked file's name, where UploadFile uses the
    ' source.
    useCompress = IsCompressTarget(targetPath)

    Select Case StartupModule.Ini.Settings.ArchiveMode
      Case 0
        ' The copy is skipped when the two paths differ only by case or surrounding spaces,
        ' because File.Copy onto the same file throws. The result stays 0 either way.
        If sourcePath.ToLower.Trim <> targetPath.ToLower.Trim Then
          File.Copy(sourcePath, targetPath, True)
        End If
      Case 1
        ' Only the directory of targetPath is passed, so the file-name part of targetPath is not
        ' used in this branch. Both passwords must be the ones the file was packed with.
        result = ArchiveApi.UnpackFile(Path.GetDirectoryName(targetPath), sourcePath, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, lab, Nothing, Nothing, Nothing)
      Case 2
        result = archiver.RunArchive(sourcePath, targetPath, StartupModule.Ini.Settings.UserPassword, False, useCompress, errMsg, lab, True)
      Case 3
        ' Mode 3 unpacks with exactly the mode 1 call; the level chosen when packing is not passed
        ' on this side.
        result = ArchiveApi.UnpackFile(Path.GetDirectoryName(targetPath), sourcePath, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, lab, Nothing, Nothing, Nothing)
      Case Else
        ' Unknown modes unpack like mode 1, as UploadFile packs them.
        result = ArchiveApi.UnpackFile(Path.GetDirectoryName(targetPath), sourcePath, StartupModule.Ini.Settings.CopPassword, StartupModule.Ini.Settings.UserPassword, lab, Nothing, Nothing, Nothing)
    End Select

    archiver.Release(False)
    Return result

  End Function

  '----------------------------------------------------
  '   圧縮対象の拡張子か？
  '----------------------------------------------------
  Private Function IsCompressTarget(ByVal filePath As String) As Boolean

    ' When NoCompression is off, every file counts as compressible and the extension list is not
    ' read.
    If Not StartupModule.Ini.Settings.NoCompression Then
      Return True
    End If

    Dim pos As Integer
    Dim ext As String = Path.GetExtension(filePath)
    ' The extension is reduced to upper-case text ending in a comma, for example report.pdf gives
    ' PDF, before it is searched for.
    ext = stringTool.RemovePrefix(ext, ".")
    ext = ext.Trim.ToUpper
    ext = stringTool.EnsureEnding(ext, ",")

    ' IndexOf is a plain substring search, so NoCompressExtensions has to hold entries in the same
    ' upper-case, comma-terminated form to match.
    pos = StartupModule.Ini.Settings.NoCompressExtensions.IndexOf(ext)
    If pos >= 0 Then Return False

    Return True

  End Function

  '----------------------------------------------------
  '   １レコードのログを書き込む
  '   引数
  '   by:IN  status  1以上(成功),0(スキップ),マイナス(失敗)　表示時に使用
  '   by:IN  filePath  ファイル名
  '   by:IN  displayName  表示名
  '   by:IN  logKind  1:標準Log  それ以外:エラーログ
  '----------------------------------------------------
  Public Sub WriteLogEntry(ByVal status As Integer, ByVal filePath As String, ByVal displayName As String, Optional ByVal logKind As Integer = 1)

    ' Built up into the whole record: status mark, time, padded server key and display name, each
    ' followed by a comma.
    Dim ico As String = CStr(0)

    ' Only a negative status adds to AppGlobals.ErrorCount; a skip or success leaves it unchanged.
    Select Case status
      Case Is > 0
        ico = "○,"
      Case 0
        ico = "－,"
      Case Is < 0
        ico = "★,"
        AppGlobals.ErrorCount += 1

    End Select

    Dim logFileName As String = pathTool.bzuMakeServerKey(filePath)
    ' Spaces are appended and the text is cut to 10 characters so the column lines up. For
    ' example, a 4-character key becomes that key plus 6 spaces, then a comma.
    logFileName = stringTool.TrimToLength(logFileName + "                     ", 10) + ","

    Dim tim As DateTime = DateTime.Now
    ' The time stamp has month and day but no year.
    Dim datein As String = tim.ToString("MM/dd HH:mm:ss") + ","

    ico = ico + datein + logFileName + displayName + ","

    ' logKind 1 appends to UploadLogFile and every other value to DownloadLogFile, both written as
    ' shift_jis.
    If logKind = 1 Then
      fileTool.AppendText(AppGlobals.UploadLogFile, ico, True, "shift_jis")
    Else
      fileTool.AppendText(AppGlobals.DownloadLogFile, ico, True, "shift_jis")
    End If

  End Sub

  '----------------------------------------------------
  '   １レコードのログを書き込む
  '   引数
  '   by:IN  filePath  ファイル名
  '   by:IN  displayName  表示名
  '   by:IN  logKind  1:標準Log  それ以外:エラーログ
  '----------------------------------------------------
  Public Sub WriteLogEntry(ByVal filePath As String, ByVal displayName As String, Optional ByVal logKind As Integer = 1)

    Dim ico As String = CStr(0)

    Dim logFileName As String = pathTool.bzuMakeServerKey(filePath)
    logFileName = stringTool.TrimToLength(logFileName + "                     ", 10) + ","

    Dim tim As DateTime = DateTime.Now
    Dim datein As String = tim.ToString("MM/dd HH:mm:ss") + ","

    ' Same record layout as the status overload, but with a blank two-space mark and no change to
    ' ErrorCount.
    ico = "  ,"
    ico = ico + datein + logFileName + displayName + ","

    If logKind = 1 Then
      fileTool.AppendText(AppGlobals.UploadLogFile, ico, True, "shift_jis")
    Else
      fileTool.AppendText(AppGlobals.DownloadLogFile, ico, True, "shift_jis")
    End If
    Return
  End Sub

  '----------------------------------------------------
  '   ~!ac パスを作る
  '----------------------------------------------------
  Public Function BuildAcPath(ByVal number As Integer, Optional ByVal fileName As String = "") As String

    ' Kind 1 selects the ~!ac root; BuildDbPath below uses kind 2 for ~!db.
    Return BuildMarkedPath(1, number, fileName)

  End Function

  '----------------------------------------------------
  '   ~!db パスを作る
  '----------------------------------------------------
  Public Function BuildDbPath(ByVal number As Integer, Optional ByVal fileName As String = "") As String

    Return BuildMarkedPath(2, number, fileName)

  End Function

  '----------------------------------------------------
  '   特殊パスを作る
  '----------------------------------------------------
  Public Function BuildMarkedPath(ByVal kind As Integer, ByVal number As Integer, Optional ByVal fileName As String = "") As String

    Dim markedPath As String = ""
    ' Any kind other than 1 or 2 returns an empty string before the number or name is used.
    Select Case kind
      Case 1
        markedPath = "\\~!ac"
      Case 2
        markedPath = "\\~!db"
      Case Else
        Return ""
    End Select

    '+++++++++++++++++++++++++++++++++++++++++++++
    If fileName.Trim = "" Then
      ' Without a file name, the result is the root plus the number and is not normalised. For
      ' example, kind 1 with number 3 gives \\~!ac\3.
      markedPath += "\" + number.ToString()
    Else
      Dim name As String = Path.GetFileName(fileName)
      ' The full fileName, including any folders it holds, is placed after the number, and the
      ' joined string goes through NormalizePath.
      markedPath = fileTool.NormalizePath(markedPath + "\" + number.ToString() + "\" + fileName)
    End If
    Return markedPath

  End Function

  '----------------------------------------------------
  '   バッチファイルの起動パスから作った、バッチ名を実パスに戻す
  '----------------------------------------------------
  Public Function ResolveRemotePath(ByVal fileName As String, ByVal serverDir As String) As String

    ' An empty or root server directory means no prefix has to be mapped, so only a leading
    ' backslash is stripped from the name.
    If serverDir.Trim = "" Or serverDir.Trim = "\" Then
      fileName = stringTool.RemovePrefix(fileName, "\")
      Return fileName
    End If

    Dim tmp As String = ""
    ' The parent is taken before serverDir gets its trailing backslash. The part of fileName after
    ' serverDir is then joined under that parent, passed through NormalizeDrivePath and stripped
    ' of a leading backslash.
    Dim parentPath As String = fileTool.GetParentPath(serverDir)
    serverDir = stringTool.EnsureEnding(serverDir, "\")
    tmp = fileTool.NormalizePath(parentPath + "\" + stringTool.RemovePrefix(fileName, serverDir))
    tmp = NormalizeDrivePath(tmp)
    tmp = stringTool.RemovePrefix(tmp, "\")

    Return tmp

  End Function

  '----------------------------------------------------
  '   特殊パスか？
  '----------------------------------------------------
  Public Function HasMarkedPath(ByVal se_path As String) As Boolean

    Dim key As Integer = -1

    ' Plain substring checks, so a marker anywhere in the path counts, not only at the start. The
    ' match is case-sensitive.
    key = se_path.IndexOf("~!ac")
    If key >= 0 Then Return True

    key = se_path.IndexOf("~!db")
    If key >= 0 Then Return True

    Return False
  End Function

  '--------------------------------------------------
  '   パスをター名に変更する
  Public Function NormalizeDrivePath(ByVal targetPath As String) As String

    targetPath = targetPath.Trim
    ' The input is trimmed, a leading \\ becomes ^, and every :\ becomes ^d\. For example, C:\data
    ' gives C^d\data and \\srv\x gives ^srv\x.
    If stringTool.TrimToLength(targetPath, 2) = "\\" Then
      targetPath = "^" + stringTool.RemoveLeft(targetPath, 2)
    End If
    targetPath = targetPath.Replace(":\", "^d\")
    Return targetPath

  End Function

  '----------------------------------------------------
  '   パスワードを暗号化して保存する
  '----------------------------------------------------
  Public Function SavePasswordToStore(ByVal password As String) As Integer

    ' The trimmed password is encrypted with StartupModule.CryptKey and stored in a section built
    ' from Fonline plus the OEM code, so each OEM code keeps its own value. The value name is the
    ' same text as PasswordKeyName and must match what LoadPassword reads. SaveSetting's return
    ' code is passed through.
    Dim retn As Integer = StartupModule.Sync.SaveSetting("Fonline" + AppGlobals.OemCode.ToString, "sys", "Pcv4Tnm", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, password.Trim))

    Return retn

  End Function

  '----------------------------------------------------
  '   保存されているパスワードを復号して取得する
  '----------------------------------------------------
  Public Function LoadPassword() As String

    ' Reads the same section and value name that SavePasswordToStore writes, with an empty default
    ' when nothing is stored, then decrypts with the same CryptKey.
    Dim retn As String = CStr(StartupModule.Sync.GetSetting("Fonline" + AppGlobals.OemCode.ToString, "sys", "Pcv4Tnm", ""))

    retn = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, retn, False, False)

    Return retn

  End Function
  '----------------------------------------------------
  '  UPDN同時起動確認をするか？
  '----------------------------------------------------
  Public Function IsUpDnStopEnabled() As Boolean


    ' Only forwards to ReadUpDnStopFlag.
    Return ReadUpDnStopFlag()

  End Function

  '----------------------------------------------------
  '   UPDN停止データーを更新する
  '----------------------------------------------------
  Public Sub SetUpDnStopFlag(Optional ByVal UpDnStop As Boolean = False)

    Dim num As Integer = 0
    ' Stored as the text 1 or 0 under UpDnStop in the section named by the OEM code, which
    ' ReadUpDnStopFlag reads back.
    If UpDnStop = True Then
      num = StartupModule.Ini.WriteSetting(AppGlobals.OemCode, "UpDnStop", "1")
    Else
      num = StartupModule.Ini.WriteSetting(AppGlobals.OemCode, "UpDnStop", "0")
    End If

  End Sub

  '----------------------------------------------------
  '   UPDN停止データーを取得する
  '   戻り値  停止=True、停止していない=False
  '----------------------------------------------------
  Public Function ReadUpDnStopFlag() As Boolean

    Dim upstop As String = ""

    upstop = StartupModule.Ini.ReadSetting(AppGlobals.OemCode, "UpDnStop", "0")
    ' Only the text 0 (after trimming) counts as not stopped, and a missing value defaults to 0.
    ' Values such as 1, an empty string or any other text read as stopped.
    If upstop.Trim = "0" Then
      Return False
    End If


    Return True

  End Function


  '----------------------------------------------------
  '   指定されたファイルをdav010、dav013、dav011、dav012から削除する
  '   引数
  '   IN       s_Filename   ファイル名　""なら全部
  '----------------------------------------------------

  Public Function DeleteDavRecords(Optional ByVal s_Filename As String = "") As Integer

    Dim sql As String = ""
    sql = ""
    ' The same optional filter is applied to four tables in a fixed order: dav010 and dav013 on
    ' MainConnection, then dav011 and dav012 on LogConnection. A blank name drops the where
    ' clause, so every row of each table is removed.
    sql += "delete from dav010 "
    If s_Filename.Trim <> "" Then
      ' Single quotes in the name are doubled so that a name such as it's.txt stays inside the SQL
      ' literal. The name is trimmed but keeps its case.
      sql += " where s_name = '" + s_Filename.Trim.Replace("'", "''") + "' "
    End If
    Dim ret As Integer


    ret = sqlRunner.ExecuteSql(AppGlobals.MainConnection, sql, Nothing)
    ' The first negative result stops the sequence with -1, and deletions already run stay done.
    ' Zero rows affected does not count as failure.
    If ret < 0 Then Return -1

    sql = ""
    sql += "delete from dav013 "
    If s_Filename.Trim <> "" Then
      sql += " where s_name = '" + s_Filename.Trim.Replace("'", "''") + "' "
    End If

    ret = sqlRunner.ExecuteSql(AppGlobals.MainConnection, sql, Nothing)
    If ret < 0 Then Return -1

    sql = ""
    sql += "delete from dav011 "
    If s_Filename.Trim <> "" Then
      sql += " where s_name = '" + s_Filename.Trim.Replace("'", "''") + "' "
    End If

    ret = sqlRunner.ExecuteSql(AppGlobals.LogConnection, sql, Nothing)
    If ret < 0 Then Return -1

    sql = ""
    sql += "delete from dav012 "
    If s_Filename.Trim <> "" Then
      sql += " where s_name = '" + s_Filename.Trim.Replace("'", "''") + "' "
    End If

    ret = sqlRunner.ExecuteSql(AppGlobals.LogConnection, sql, Nothing)
    If ret < 0 Then Return -1


    ' 1 means all four statements ran without a negative result.
    Return 1
  End Function

  '----------------------------------------------------
  '   データベース（Fonline.mdb、BakupLog.mdb）を最適化する
  '   最適化はファイルを入れ替えるので、その間 接続を閉じて、後で開き直す。
  '   戻り値  1 = 正常、-1 = 失敗
  '----------------------------------------------------
  Public Function OptimizeDatabase() As Integer

    Dim ret As Integer = 1

    ' Both connections are closed because compaction replaces the database files. Finally reopens
    ' them even if a compaction throws.
    AppGlobals.MainConnection.Close()
    AppGlobals.LogConnection.Close()
    Try
      ' A result below 1 from either compaction sets -1, but the second file is still compacted.
      If JetDbCompactor.CompactMdbFile(AppGlobals.WorkFolder + "Fonline.mdb", AppGlobals.MainDbPassword, 3, Nothing) < 1 Then ret = -1
      If JetDbCompactor.CompactMdbFile(AppGlobals.WorkFolder + "BakupLog.mdb", AppGlobals.LogDbPassword, 3, Nothing) < 1 Then ret = -1
    Finally
      AppGlobals.MainConnection.Open()
      AppGlobals.LogConnection.Open()
    End Try

    Return ret
  End Function

#End Region


End Module
