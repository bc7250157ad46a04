''' <summary>
''' ファイル・フォルダ操作の共通クラス
''' Local paths keep the program's backslash form ("C:\a\b", "\\srv\share"). Under Mono the
''' program runs with MONO_IOMAP=all, which maps them onto the file system.
''' </summary>
Public Class FileCollector

#Region "Structure"

    ''' <summary>
    ''' One file found by bvk. ezm is the folder the entry is relative to, ezl the path below it
    ''' (a file collected from a folder keeps that folder's name in front).
    ''' </summary>
    Public Structure BlockEntry
        ''' <summary>
        ''' The path uses "\" separators and starts with the name of the collected file or folder
        ''' itself. Collecting "C:\a\proj" gives, for example, "proj\x\y.txt".
        ''' </summary>
        Public ezl As String
        ''' <summary>
        ''' This is the parent of the collected source, for example "C:\a" for the source
        ''' "C:\a\proj".
        ''' </summary>
        Public ezm As String
    End Structure

#End Region

#Region "Const"

    ''' <summary>Older local copies are kept as name & "_b" & N, the same form as on the server.</summary>
    Public Const GenerationMark As String = "_b"
    ''' <summary>Characters that are replaced by ReplaceSymbols in a file name.</summary>
    Private Const SymbolChars As String = "#%&+;'{}[]^`~=,"

#End Region

#Region "作業フォルダ"

    '----------------------------------------------------
    '   ユーザー毎の作業フォルダを返す（末尾の区切りなし）
    '----------------------------------------------------
    Public Function GetAppDataFolder(ByVal programName As String, Optional ByVal userName As String = "") As String

        ' ApplicationData can come back empty, for example when no home folder is set. The
        ' program's startup folder is used instead.
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        If folder.Trim = "" Then
            folder = Application.StartupPath
        End If
        ' Program and user names are trimmed. Path.Combine joins them without a trailing
        ' separator.
        folder = IO.Path.Combine(folder, programName.Trim)
        If userName.Trim <> "" Then
            folder = IO.Path.Combine(folder, userName.Trim)
        End If
        Return folder

    End Function

    '----------------------------------------------------
    '   フォルダに書込みできるか？  0=できる  -1=できない
    '----------------------------------------------------
    Public Function CheckFolderAccess(ByVal folder As String) As Integer

        ' The process id in the probe name keeps two running instances from using the same file.
        ' NormalizePath removes a doubled "\" when folder already ends with one.
        Dim probe As String = NormalizePath(folder & "\" & "~access" & Process.GetCurrentProcess.Id.ToString & ".tmp")

        Try
            ' Writing and then deleting an empty file is the test. Any exception, including a
            ' missing folder, gives -1.
            IO.File.WriteAllText(probe, "")
            IO.File.Delete(probe)
        Catch ex As Exception
            Return -1
        End Try
        Return 0

    End Function

    '----------------------------------------------------
    '   フォルダを用意して、そのパスを返す
    '----------------------------------------------------
    Public Function strPrepareLocalFolder(ByVal folder As String) As String

        ' CreateDirectory does nothing for an existing folder. Errors are ignored, so the path is
        ' returned even when the folder could not be made; CheckFolderAccess can confirm it.
        folder = NormalizePath(folder)
        Try
            IO.Directory.CreateDirectory(folder)
        Catch ex As Exception
        End Try
        Return folder

    End Function

    '----------------------------------------------------
    '   ファイルの格納フォルダを用意する  1=用意した  -1=失敗
    '----------------------------------------------------
    Public Function bwg(ByVal filePath As String) As Integer

        ' A bare file name has no folder part and returns 1 without creating anything.
        Dim folder As String = GetFolderPart(NormalizePath(filePath))

        If folder = "" Then Return 1
        Try
            IO.Directory.CreateDirectory(folder)
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

#End Region

#Region "パス"

    '----------------------------------------------------
    '   重なった "\" を１つにする。先頭の "\\" (UNC, 特殊パス) は残す。
    '----------------------------------------------------
    Public Function NormalizePath(ByVal filePath As String) As String

        Dim head As String = ""

        filePath = filePath.Trim
        ' A leading "\\" is set aside so that the loop below cannot merge it into a single "\".
        If filePath.StartsWith("\\") Then
            head = "\\"
            filePath = filePath.Substring(2)
        End If
        ' An absolute path of this platform ("/home/...") keeps its "/"; only the separators the
        ' program adds are doubled up, and those are "\".
        While filePath.IndexOf("\\") >= 0
            ' The loop repeats because one Replace pass leaves pairs behind. For example, "a\\\b"
            ' (three backslashes) becomes "a\\b" and then "a\b".
            filePath = filePath.Replace("\\", "\")
        End While
        Return head & filePath

    End Function

    '----------------------------------------------------
    '   索引（dav010, dav013）のキーにするローカルパス。区切りが "/" の OS の絶対パスは、
    '   同じ所を指す共有の形にする   "/tmp/Docs/a.txt" -> "\\tmp\Docs\a.txt"（区切りが "\" なら、そのまま）
    '----------------------------------------------------
    Public Function ToIndexPath(ByVal filePath As String) As String

        ' The path is returned unchanged on a "\" system and for any path that does not start with
        ' "/".
        If IO.Path.DirectorySeparatorChar = "\"c OrElse Not filePath.Trim.StartsWith("/") Then Return filePath
        ' The leading "/" becomes a second "\" in front, which gives the UNC-like "\\" form.
        Return "\" & filePath.Trim.Replace("/", "\")

    End Function

    '----------------------------------------------------
    '   パスを区切り毎に分解する   "c:\a\b\" -> {"c:", "a", "b"}
    '----------------------------------------------------
    Public Function buhGetPathSplit(ByVal filePath As String) As String()

        Dim parts As New List(Of String)

        ' Both separators split the path. Blank parts are dropped, so leading "\\" and trailing
        ' separators disappear, while the parts themselves are not trimmed.
        For Each part As String In filePath.Split(New Char() {"\"c, "/"c})
            If part.Trim <> "" Then
                parts.Add(part)
            End If
        Next
        Return parts.ToArray

    End Function

    '----------------------------------------------------
    '   フォルダ自身の名前（最後の区切りの後）を返す   "c:\a\proj\" -> "proj"
    '----------------------------------------------------
    Public Function GetParentPath(ByVal folder As String) As String

        Dim parts() As String = buhGetPathSplit(folder)

        ' An empty path gives "". Otherwise the last segment is returned; for a file path that is
        ' the file name, which bvk and AddEntry rely on.
        If parts.Length = 0 Then Return ""
        Return parts(parts.Length - 1)

    End Function

    '----------------------------------------------------
    '   長すぎるパスのファイル名部分を詰める（拡張子は残す）
    '----------------------------------------------------
    Public Function ShortenFileName(ByVal filePath As String, ByVal maxLength As Integer) As String

        If filePath.Length <= maxLength Then Return filePath

        Dim folder As String = GetFolderPart(filePath)
        Dim name As String = filePath.Substring(folder.Length).TrimStart("\"c, "/"c)
        Dim extension As String = IO.Path.GetExtension(name)
        Dim baseName As String = name.Substring(0, name.Length - extension.Length)
        ' The room for the name is maxLength minus the folder, one separator and the extension.
        ' For example, "C:\dir\abcdefgh.txt" with a maximum of 15 keeps 15-7-4=4 characters and
        ' gives "C:\dir\abcd.txt".
        Dim keep As Integer = maxLength - (folder.Length + 1) - extension.Length

        ' At least one character of the name stays, even if the folder alone is too long.
        If keep < 1 Then keep = 1
        If baseName.Length > keep Then
            baseName = baseName.Substring(0, keep)
        End If
        ' The result is always rebuilt with "\", even when the input used "/".
        Return folder & "\" & baseName & extension

    End Function

    '----------------------------------------------------
    '   ファイル名部分の記号を "_" に置き換える
    '----------------------------------------------------
    Public Function ReplaceSymbols(ByVal filePath As String) As String

        Dim folder As String = GetFolderPart(filePath)
        ' The name keeps its leading separator, and only the part after the last separator is
        ' changed. For example, "C:\a#b\x#y.txt" becomes "C:\a#b\x_y.txt".
        Dim name As String = filePath.Substring(folder.Length)
        Dim i As Integer

        For i = 0 To SymbolChars.Length - 1
            name = name.Replace(SymbolChars.Chars(i), "_"c)
        Next
        Return folder & name

    End Function

    ''' <summary>
    ''' The folder part of a path, without the last separator ("" when there is none).
    ''' </summary>
    Private Function GetFolderPart(ByVal filePath As String) As String

        ' Both "\" and "/" count as separators, so paths of either form can be split.
        Dim position As Integer = filePath.LastIndexOfAny(New Char() {"\"c, "/"c})

        If position < 0 Then Return ""
        Return filePath.Substring(0, position)

    End Function

#End Region

#Region "ファイル"

    '----------------------------------------------------
    '   1=ファイル  2=フォルダ  -1=存在しない
    '----------------------------------------------------
    Public Function buq(ByVal filePath As String) As Integer

        ' A file is checked first, then a folder. A path that is neither returns -1.
        If IO.File.Exists(filePath) Then Return 1
        If IO.Directory.Exists(filePath) Then Return 2
        Return -1

    End Function

    '----------------------------------------------------
    '   ファイルサイズ（存在しなければ 0）
    '----------------------------------------------------
    Public Function GetFileSize(ByVal filePath As String) As Long

        ' A missing file and an empty file both return 0.
        If Not IO.File.Exists(filePath) Then Return 0
        Return New IO.FileInfo(filePath).Length

    End Function

    '----------------------------------------------------
    '   ファイル削除  1=削除した  0=なかった  -1=失敗
    '   retryCount 回まで、1秒おきにやり直す。
    '----------------------------------------------------
    Public Function DeleteFile(ByVal filePath As String, Optional ByVal retryCount As Integer = 0) As Integer

        Dim attempt As Integer

        ' There are retryCount + 1 attempts in all. The default of 0 tries only once.
        For attempt = 0 To retryCount
            If Not IO.File.Exists(filePath) Then
                ' If the file is absent on the first check, the result is 0. If it disappears on a
                ' later attempt, an earlier try counts as having removed it, and the result is 1.
                If attempt = 0 Then Return 0
                Return 1
            End If
            Try
                IO.File.Delete(filePath)
                Return 1
            Catch ex As Exception
                ' The method waits only between attempts, not after the last one.
                If attempt < retryCount Then
                    Threading.Thread.Sleep(1000)
                End If
            End Try
        Next
        Return -1

    End Function

    '----------------------------------------------------
    '   ファイル名変更  1=成功  -1=失敗
    '----------------------------------------------------
    Public Function RenameFile(ByVal sourcePath As String, ByVal destPath As String) As Integer

        Try
            ' File.Move fails when destPath already exists, and that case also returns -1.
            IO.File.Move(sourcePath, destPath)
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

    '----------------------------------------------------
    '   コピー先になければコピーする   戻り値 ""=正常  それ以外=エラー内容
    '----------------------------------------------------
    Public Function CopyIfMissing(ByVal sourcePath As String, ByVal destPath As String) As String

        ' An existing destination counts as success and is never overwritten.
        If IO.File.Exists(destPath) Then Return ""
        Try
            IO.File.Copy(sourcePath, destPath, False)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""

    End Function

    '----------------------------------------------------
    '   世代を繰り下げる   path -> path_b1 -> path_b2 ... path_bN (最古は削除)
    '   戻り値  1=正常  0=世代なし  -1=失敗
    '----------------------------------------------------
    Public Function RotateBackups(ByVal filePath As String, ByVal generations As Integer) As Integer

        Dim index As Integer

        If generations < 1 Then Return 0
        Try
            ' The oldest generation is deleted first to free its name. With generations=3: _b3 is
            ' deleted, _b2 becomes _b3, _b1 becomes _b2, and the file becomes _b1.
            If IO.File.Exists(filePath & GenerationMark & generations.ToString) Then
                IO.File.Delete(filePath & GenerationMark & generations.ToString)
            End If
            ' Shifting from the highest number down means each Move targets a name that was just
            ' freed. Missing generations are skipped.
            For index = generations - 1 To 1 Step -1
                If IO.File.Exists(filePath & GenerationMark & index.ToString) Then
                    IO.File.Move(filePath & GenerationMark & index.ToString, filePath & GenerationMark & (index + 1).ToString)
                End If
            Next
            If IO.File.Exists(filePath) Then
                IO.File.Move(filePath, filePath & GenerationMark & "1")
            End If
        Catch ex As Exception
            ' An error part way through leaves the generations that were already moved in their
            ' new places.
            Return -1
        End Try
        Return 1

    End Function

    '----------------------------------------------------
    '   days 日より古いファイルを削除する   戻り値 = 削除件数
    '----------------------------------------------------
    Public Function DeleteOldFiles(ByVal folder As String, ByVal days As Integer, Optional ByVal mask As String = "*.*") As Integer

        Dim count As Integer = 0
        ' The cutoff is measured from now, so days=0 selects every file last written before this
        ' moment.
        Dim limit As DateTime = DateTime.Now.AddDays(-days)
        ' With the default "*.*", MatchesWildcard accepts every name, including names without an
        ' extension.
        Dim masks() As String = SplitPatterns(mask, True)

        If Not IO.Directory.Exists(folder) Then Return 0
        ' Only files directly in the folder are checked; subfolders are not searched.
        For Each fileInfo As IO.FileInfo In New IO.DirectoryInfo(folder).GetFiles()
            If MatchesPatterns(fileInfo.Name, Nothing, masks, True) AndAlso fileInfo.LastWriteTime < limit Then
                Try
                    fileInfo.Delete()
                    count += 1
                Catch ex As Exception
                End Try
            End If
        Next
        Return count

    End Function

    '----------------------------------------------------
    '   出力ファイルが開かれていないか確かめ、古いファイルを消す
    '   True=書込みできる  False=他で開かれたまま
    '----------------------------------------------------
    Public Function Excelオープン(ByVal filePath As String, Optional ByVal retryCount As Integer = 3, Optional ByVal deleteOld As Boolean = True) As Boolean

        Dim attempt As Integer

        ' With deleteOld, both 0 (no file) and 1 (deleted) mean the file can be written. The
        ' retries come from DeleteFile.
        If deleteOld Then Return DeleteFile(filePath, retryCount) >= 0
        For attempt = 0 To retryCount
            Try
                If Not IO.File.Exists(filePath) Then Return True
                ' Opening with FileShare.None fails while another process has the file open. The
                ' stream is closed again at once.
                Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                End Using
                Return True
            Catch ex As Exception
                If attempt < retryCount Then
                    Threading.Thread.Sleep(1000)
                End If
            End Try
        Next
        Return False

    End Function

    '----------------------------------------------------
    '   パスの確認   mode 1=ファイル名(格納フォルダが必要)  それ以外=フォルダ名
    '   戻り値  0=空欄  1=正常  -1=エラー（メッセージ表示済み）
    '----------------------------------------------------
    Public Function CheckPath(ByVal filePath As String, ByVal mode As Integer, ByVal maxLength As Integer) As Integer

        Dim folder As String

        filePath = filePath.Trim
        If filePath = "" Then Return 0

        ' The length is checked after trimming. The message shows the limit and the path.
        If filePath.Length > maxLength Then
            MessageBox.Show("パス名が長すぎます。" & vbCrLf & vbCrLf & CStr(maxLength) & " 文字以下にして下さい。" & vbCrLf & vbCrLf & filePath, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        If mode = 1 Then
            ' In mode 1 only the folder part must exist. A bare file name has no folder part and
            ' passes.
            folder = GetFolderPart(filePath)
        Else
            folder = filePath
        End If
        If folder <> "" AndAlso Not IO.Directory.Exists(folder) Then
            MessageBox.Show("フォルダが存在しません。" & vbCrLf & vbCrLf & filePath, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
        Return 1

    End Function

#End Region

#Region "テキスト"

    '----------------------------------------------------
    '   テキストを追記する（newLine=True で改行を付ける）   1=正常  -1=失敗
    '----------------------------------------------------
    Public Function AppendText(ByVal filePath As String, ByVal body As String, Optional ByVal newLine As Boolean = True, Optional ByVal encodingName As String = "shift_jis") As Integer

        Return WriteText(filePath, body, True, newLine, encodingName)

    End Function

    '----------------------------------------------------
    '   テキストを書く（append=False で上書き）   1=正常  -1=失敗
    '----------------------------------------------------
    Public Function WriteText(ByVal filePath As String, ByVal body As String, ByVal append As Boolean, Optional ByVal newLine As Boolean = False, Optional ByVal encodingName As String = "shift_jis") As Integer

        If newLine Then
            ' The added line break is always CRLF, whatever the platform.
            body = body & vbCrLf
        End If
        ' The return value of bwg is not checked. A missing folder then shows up as a write
        ' exception and -1.
        bwg(filePath)
        Try
            If append Then
                IO.File.AppendAllText(filePath, body, GetEncoding(encodingName))
            Else
                IO.File.WriteAllText(filePath, body, GetEncoding(encodingName))
            End If
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

    '----------------------------------------------------
    '   テキストを UTF-8 で保存する   1=正常  -1=失敗
    '----------------------------------------------------
    Public Function SaveText(ByVal filePath As String, ByVal body As String, Optional ByVal append As Boolean = False) As Integer

        Return WriteText(filePath, body, append, False, "utf-8")

    End Function

    '----------------------------------------------------
    '   テキストを読む（なければ ""）
    '----------------------------------------------------
    Public Function btq(ByVal filePath As String, Optional ByVal encodingName As String = "shift_jis") As String

        If Not IO.File.Exists(filePath) Then Return ""
        Try
            ' Any read error returns "", the same result as a missing file.
            Return IO.File.ReadAllText(filePath, GetEncoding(encodingName))
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function GetEncoding(ByVal encodingName As String) As System.Text.Encoding

        ' A blank encoding name or "utf-8" gives UTF-8 without a byte order mark. Any other name
        ' is looked up with Encoding.GetEncoding.
        If encodingName.Trim = "" Then Return New System.Text.UTF8Encoding(False)
        If encodingName.Trim.ToLower = "utf-8" Then Return New System.Text.UTF8Encoding(False)
        Return System.Text.Encoding.GetEncoding(encodingName.Trim)

    End Function

#End Region

#Region "分割・結合"

    '----------------------------------------------------
    '   ファイルを partSizeKb (KB) 毎に分割する   filePath & mark & "001", "002", ...
    '   戻り値  分割数  -1=エラー（message に内容）
    '----------------------------------------------------
    Public Function btv(ByVal filePath As String, ByVal partSizeKb As Long, Optional ByRef message As Object = Nothing, Optional ByVal mark As String = "-s") As Integer

        ' The size in KB is converted to bytes. A value of zero or less returns -1 with a message.
        Dim partSize As Long = partSizeKb * 1024
        Dim buffer(65535) As Byte
        Dim partCount As Integer = 0
        Dim written As Long
        Dim readCount As Integer

        If partSize < 1 Then
            message = "分割サイズが不正です。 Size=" & partSizeKb.ToString
            Return -1
        End If
        Try
            Using source As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
                ' An empty file still gives one (empty) part, so that it is sent.
                Do
                    partCount += 1
                    written = 0
                    ' Part names add the mark and a three-digit number starting at 001. For
                    ' example, "x.dat" gives "x.dat-s001".
                    Using part As New IO.FileStream(filePath & mark & (partCount Mod 1000).ToString("000"), IO.FileMode.Create, IO.FileAccess.Write)
                        Do While written < partSize
                            ' Each read is limited to the smaller of the 64 KB buffer and the room
                            ' left in the part. Every part except the last therefore holds exactly
                            ' partSize bytes; a 150 KB file with 64 KB parts gives 64, 64 and 22,
                            ' and 3 is returned.
                            readCount = source.Read(buffer, 0, CInt(Math.Min(buffer.Length, partSize - written)))
                            ' Reaching the end of the source stops the current part early, which
                            ' makes it the last part.
                            If readCount <= 0 Then Exit Do
                            part.Write(buffer, 0, readCount)
                            written += readCount
                        Loop
                    End Using
                Loop While source.Position < source.Length
            End Using
        Catch ex As Exception
            message = "ファイル分割 失敗 File=" & filePath & vbCrLf & ex.Message
            Return -1
        End Try
        Return partCount

    End Function

    '----------------------------------------------------
    '   分割ファイル filePath & mark & "001".."NNN" を filePath に結合する
    '   戻り値  結合数  -1=エラー（message に内容）
    '----------------------------------------------------
    Public Function btw(ByVal filePath As String, ByVal partCount As Integer, Optional ByRef message As Object = Nothing, Optional ByVal mark As String = "-s") As Integer

        Dim index As Integer
        Dim partPath As String

        Try
            ' FileMode.Create truncates any existing target before the parts are appended.
            Using target As New IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write)
                For index = 1 To partCount
                    partPath = filePath & mark & index.ToString("000")
                    ' The join stops at the first missing part and returns -1, leaving the target
                    ' with only the parts copied so far.
                    If Not IO.File.Exists(partPath) Then
                        message = "分割ファイルが欠番で存在しません。 File=" & partPath
                        Return -1
                    End If
                    Using part As New IO.FileStream(partPath, IO.FileMode.Open, IO.FileAccess.Read)
                        ' Parts are appended in numeric order, which reverses btv.
                        part.CopyTo(target)
                    End Using
                Next
            End Using
            ' The parts stay when the joined file is empty, so that the caller can join again.
            If New IO.FileInfo(filePath).Length > 0 Then
                For index = 1 To partCount
                    ' Each part is deleted after a successful, non-empty join.
                    IO.File.Delete(filePath & mark & index.ToString("000"))
                Next
            End If
        Catch ex As Exception
            message = "ファイル結合 失敗 File=" & filePath & vbCrLf & ex.Message
            Return -1
        End Try
        Return partCount

    End Function

#End Region

#Region "マスク"

    '----------------------------------------------------
    '   "Thumbs.db,~$*,*.tgz" をマスクの配列にする（lowerCase=True で小文字）
    '----------------------------------------------------
    Public Function SplitPatterns(ByVal maskList As String, Optional ByVal lowerCase As Boolean = True) As String()

        Dim masks As New List(Of String)

        ' A Nothing list gives an empty array, which MatchesPatterns treats as "all files".
        If maskList Is Nothing Then Return masks.ToArray
        ' Comma, semicolon and pipe all separate masks, and blank entries are dropped. For
        ' example, "Thumbs.db; ~$*" gives {"thumbs.db", "~$*"}.
        For Each mask As String In maskList.Split(New Char() {","c, ";"c, "|"c})
            If mask.Trim <> "" Then
                If lowerCase Then
                    masks.Add(mask.Trim.ToLower)
                Else
                    masks.Add(mask.Trim)
                End If
            End If
        Next
        Return masks.ToArray

    End Function

    '----------------------------------------------------
    '   対象ファイルか？   除外マスクに合えば False、対象マスクが空か合えば True
    '----------------------------------------------------
    Public Function MatchesPatterns(ByVal fileName As String, ByVal excludeMasks() As String, ByVal includeMasks() As String, Optional ByVal ignoreCase As Boolean = True) As Boolean

        ' The exclude masks are checked first, so an excluded name is rejected even when an
        ' include mask also matches it.
        If excludeMasks IsNot Nothing Then
            For Each mask As String In excludeMasks
                If MatchesWildcard(fileName, mask, ignoreCase) Then Return False
            Next
        End If
        ' With no include masks, every name that is not excluded is accepted.
        If includeMasks Is Nothing OrElse includeMasks.Length = 0 Then Return True
        For Each mask As String In includeMasks
            If MatchesWildcard(fileName, mask, ignoreCase) Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' "*" is any run of characters and "?" one character. As on Windows, "*.*" also matches a
    ''' name without an extension.
    ''' </summary>
    Private Function MatchesWildcard(ByVal fileName As String, ByVal mask As String, ByVal ignoreCase As Boolean) As Boolean

        Dim options As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.None
        Dim pattern As String

        mask = mask.Trim
        ' A blank mask matches nothing.
        If mask = "" Then Return False
        If mask = "*.*" Then mask = "*"
        If ignoreCase Then options = System.Text.RegularExpressions.RegexOptions.IgnoreCase
        ' The mask is escaped, then "*" and "?" are restored as wildcards, and the pattern is
        ' anchored to the whole name. For example, "~$*" becomes "^~\$.*$".
        pattern = "^" & System.Text.RegularExpressions.Regex.Escape(mask).Replace("\*", ".*").Replace("\?", ".") & "$"
        Return System.Text.RegularExpressions.Regex.IsMatch(fileName, pattern, options)

    End Function

    '----------------------------------------------------
    '   ファイル・フォルダを集める（フォルダは配下の全ファイル）
    '   mask  対象マスク（"" は全て）   excludeExtensions  除く拡張子
    '   戻り値  件数
    '----------------------------------------------------
    Public Function bvk(ByVal sources() As String, ByRef entries() As BlockEntry, Optional ByVal mask As String = "", Optional ByVal excludeExtensions() As String = Nothing, Optional ByRef label As Label = Nothing) As Integer

        Dim found As New List(Of BlockEntry)
        Dim masks() As String = SplitPatterns(mask, True)
        Dim source As String

        If sources IsNot Nothing Then
            For Each item As String In sources
                ' Trailing separators are removed so that GetFolderPart and GetParentPath return
                ' the parent and the last name. For example, "C:\a\proj\" gives "C:\a" and "proj".
                source = NormalizePath(item).TrimEnd("\"c, "/"c)
                ' A source that is neither a file nor a folder is skipped without error.
                If IO.File.Exists(source) Then
                    AddEntry(found, GetFolderPart(source), GetParentPath(source), masks, excludeExtensions)
                ElseIf IO.Directory.Exists(source) Then
                    CollectFolder(found, GetFolderPart(source), GetParentPath(source), New IO.DirectoryInfo(source), masks, excludeExtensions, label)
                End If
            Next
        End If
        ' entries is replaced even when nothing was found, and then holds an empty array.
        entries = found.ToArray
        Return entries.Length

    End Function

    Private Sub CollectFolder(ByVal found As List(Of BlockEntry), ByVal baseFolder As String, ByVal relativeFolder As String, ByVal folder As IO.DirectoryInfo, ByVal masks() As String, ByVal excludeExtensions() As String, ByRef label As Label)

        ' The label shows each folder as it is entered.
        BackupSettings.SetLabelText(label, folder.FullName)
        For Each fileInfo As IO.FileInfo In folder.GetFiles()
            ' The relative path is built with "\" whatever the platform separator is.
            AddEntry(found, baseFolder, relativeFolder & "\" & fileInfo.Name, masks, excludeExtensions)
        Next
        ' Subfolders are visited after the folder's own files, depth first.
        For Each subFolder As IO.DirectoryInfo In folder.GetDirectories()
            CollectFolder(found, baseFolder, relativeFolder & "\" & subFolder.Name, subFolder, masks, excludeExtensions, label)
        Next

    End Sub

    Private Sub AddEntry(ByVal found As List(Of BlockEntry), ByVal baseFolder As String, ByVal relativePath As String, ByVal masks() As String, ByVal excludeExtensions() As String)

        Dim entry As BlockEntry
        ' The extension is taken from the last segment, lower-cased and without its dot. A name
        ' without an extension gives "", which no exclusion can match.
        Dim extension As String = IO.Path.GetExtension(GetParentPath(relativePath)).TrimStart("."c).ToLower

        ' The mask is tested against the file name only, never against the folder part of the
        ' relative path.
        If Not MatchesPatterns(GetParentPath(relativePath), Nothing, masks, True) Then Return
        If excludeExtensions IsNot Nothing AndAlso extension <> "" Then
            For Each excluded As String In excludeExtensions
                ' Excluded extensions are compared without their leading dot and without regard to
                ' case, so ".TGZ" excludes "a.tgz".
                If excluded IsNot Nothing AndAlso excluded.Trim.TrimStart("."c).ToLower = extension Then Return
            Next
        End If
        entry.ezm = baseFolder
        entry.ezl = relativePath
        found.Add(entry)

    End Sub

#End Region

#Region "ショートカット"

    '----------------------------------------------------
    '   デスクトップにショートカットを作る   kind 2=プログラムメニュー  それ以外=デスクトップ
    '   この環境では、指定の名前で起動定義（.desktop 形式のテキスト）を書く。
    '   戻り値  1=正常  -1=失敗
    '----------------------------------------------------
    Public Function CreateShortcut(ByVal targetPath As String, ByVal shortcutName As String, Optional ByVal kind As Integer = 1, Optional ByVal arguments As String = "", Optional ByVal workFolder As String = "", Optional ByVal description As String = "") As Integer

        Dim folder As String
        Dim body As New System.Text.StringBuilder
        ' The target is quoted and its backslashes become platform separators, so a path with
        ' spaces still works as one argument.
        Dim command As String = """" & NormalizePath(targetPath).Replace("\"c, IO.Path.DirectorySeparatorChar) & """"

        If kind = 2 Then
            ' Kind 2 writes to the Programs folder. Every other value writes to the desktop.
            folder = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        Else
            folder = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        End If
        ' A .NET program file is started through the runtime where that is Mono.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' The quoted program path becomes the argument of the mono command.
            command = "mono " & command
        End If
        If arguments.Trim <> "" Then
            command = command & " " & arguments.Trim
        End If
        If workFolder.Trim = "" Then
            ' The default working folder is the target's own folder.
            workFolder = GetFolderPart(NormalizePath(targetPath))
        End If

        ' The lines end with LF only.
        body.Append("[Desktop Entry]" & vbLf)
        body.Append("Type=Application" & vbLf)
        ' The display name drops the extension. The file itself is saved under shortcutName
        ' exactly as given, so the caller chooses its extension.
        body.Append("Name=" & IO.Path.GetFileNameWithoutExtension(shortcutName) & vbLf)
        body.Append("Exec=" & command & vbLf)
        body.Append("Path=" & workFolder & vbLf)
        If description.Trim <> "" Then
            body.Append("Comment=" & description.Trim & vbLf)
        End If
        body.Append("Terminal=false" & vbLf)

        ' The definition is written as UTF-8 without a byte order mark, replacing any existing
        ' file. WriteText's 1 or -1 is returned.
        Return WriteText(IO.Path.Combine(folder, shortcutName), body.ToString, False, False, "utf-8")

    End Function

#End Region

End Class
