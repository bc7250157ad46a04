''' <summary>
''' サーバーキーとサーバー側パスの組み立て
''' The server key is the s_name of dav010-dav013 and the service name WebDavClient branches on:
''' the distinctive label of the URL's host ("https://webdav.yandex.ru/dav" gives "yandex").
''' Split parts are name & "-s" & NNN, older generations add "_b" & N, as WebDavClient names them.
''' </summary>
Public Class PathBuilder

#Region "Const"

    ''' <summary>
    ''' These marks are used whenever BuildSplitName or ParseSplitName gets an empty partText or
    ''' generationText, so both methods agree by default.
    ''' </summary>
    Public Const PartMark As String = "-s"
    Public Const GenerationMark As String = "_b"

    ''' <summary>
    ''' Second-level labels under a two-letter country code ("goo.ne.jp", "x.co.uk"): the key is
    ''' the label before them.
    ''' </summary>
    Private Shared ReadOnly CountrySecondLevels() As String = {"ac", "co", "com", "ed", "go", "gr", "lg", "ne", "net", "or", "org"}

#End Region

#Region "サーバーキー"

    '----------------------------------------------------
    '   URL からサーバーキー (s_name) を作る
    '   "https://webdav.4shared.com/" -> "4shared"   IP アドレス・単一名はホスト名のまま
    '----------------------------------------------------
    Public Function bzuMakeServerKey(ByVal url As String) As String

        Dim host As String = url.Trim.ToLower
        Dim position As Integer
        Dim labels() As String
        Dim index As Integer

        position = host.IndexOf("://")
        If position >= 0 Then
            host = host.Substring(position + 3)
        End If
        position = host.IndexOfAny(New Char() {"/"c, "\"c, "?"c, "#"c})
        If position >= 0 Then
            host = host.Substring(0, position)
        End If
        ' The path is cut before this step, so an "@" inside the path can never reach this point.
        position = host.LastIndexOf("@")
        If position >= 0 Then
            host = host.Substring(position + 1)
        End If
        position = host.LastIndexOf(":")
        If position >= 0 Then
            host = host.Substring(0, position)
        End If

        labels = host.Split("."c)
        If labels.Length < 2 OrElse IsNumeric(labels(labels.Length - 1)) Then
            Return host
        End If

        ' The key is normally the second-to-last label: "webdav.4shared.com" gives index 1,
        ' "4shared". For "webdav.goo.ne.jp", "jp" has two letters and "ne" is listed, so the index
        ' moves back to "goo". The index > 0 guard keeps "co.uk" as "co".
        index = labels.Length - 2
        If labels(labels.Length - 1).Length = 2 AndAlso index > 0 AndAlso Array.IndexOf(CountrySecondLevels, labels(index)) >= 0 Then
            index -= 1
        End If
        Return labels(index)

    End Function

#End Region

#Region "パス"

    '----------------------------------------------------
    '   連続した区切り文字を１つにする（"://" はそのまま）
    '   区切りで始まらず、途中に区切りがあるものは、先頭に区切りを付ける。
    '----------------------------------------------------
    Public Function CollapseSeparators(ByVal text As String, Optional ByVal separator As String = "/") As String

        Dim doubled As String = separator & separator
        Dim startIndex As Integer = 0
        Dim position As Integer
        Dim head As String
        Dim tail As String

        position = text.IndexOf(":" & doubled)
        If position >= 0 Then
            startIndex = position + 2
        ElseIf Not text.StartsWith(separator) AndAlso text.IndexOf(separator) > 0 Then
            text = separator & text
        End If

        head = text.Substring(0, startIndex)
        tail = text.Substring(startIndex)
        ' A single Replace turns "///" into "//", so the loop repeats until no doubled separator
        ' is left.
        While tail.IndexOf(doubled) >= 0
            tail = tail.Replace(doubled, separator)
        End While
        Return head & tail

    End Function

    '----------------------------------------------------
    '   サーバー側パスの格納フォルダ   "/a/b/c.txt" -> "/a/b"
    '----------------------------------------------------
    Public Function byl(ByVal remotePath As String) As String

        Dim position As Integer

        ' Backslashes become slashes and trailing slashes are dropped first, so "/a/b/" gives
        ' "/a". Inputs such as "/a", "a" or "" have no slash after index 0 and yield the root "/".
        remotePath = remotePath.Trim.Replace("\", "/").TrimEnd("/"c)
        position = remotePath.LastIndexOf("/")
        If position <= 0 Then
            Return "/"
        End If
        Return remotePath.Substring(0, position)

    End Function

    '----------------------------------------------------
    '   区切り毎に URL エスケープする（区切りはそのまま）
    '----------------------------------------------------
    Public Function bym(ByVal remotePath As String, Optional ByVal separator As String = "/") As String

        ' Each segment is escaped on its own so the separators survive: "/a b/c" splits into "",
        ' "a b" and "c" and is rejoined as "/a%20b/c". The empty first segment keeps the leading
        ' slash.
        Dim parts() As String = Split(remotePath, separator)
        Dim i As Integer

        For i = 0 To parts.Length - 1
            parts(i) = Uri.EscapeDataString(parts(i))
        Next
        Return Join(parts, separator)

    End Function

    '----------------------------------------------------
    '   文字列をコードページ codePage のバイト列にする
    '----------------------------------------------------
    Public Function bza(ByVal text As String, ByVal codePage As Integer) As Byte()

        ' Encoding.GetEncoding throws for a code page that the runtime does not know.
        Return System.Text.Encoding.GetEncoding(codePage).GetBytes(text)

    End Function

#End Region

#Region "分割ファイル名"

    '----------------------------------------------------
    '   分割ファイル名を作る   ("a.txt", 2, 3) -> "a.txt-s002_b3"
    '   partNumber 0 は分割なし、generation 0 は最新世代。
    '----------------------------------------------------
    Public Function BuildSplitName(ByVal name As String, ByVal partNumber As Integer, Optional ByVal generation As Integer = 0, Optional ByVal partText As String = "", Optional ByVal generationText As String = "") As String

        If partText = "" Then partText = PartMark
        If generationText = "" Then generationText = GenerationMark

        ' The part number is always padded to three digits and is written before the generation,
        ' the order that ParseSplitName undoes from the end.
        If partNumber > 0 Then
            name = name & partText & partNumber.ToString("000")
        End If
        If generation > 0 Then
            name = name & generationText & generation.ToString
        End If
        Return name

    End Function

    '----------------------------------------------------
    '   分割ファイル名を分解する   "a.txt-s002_b3" -> "a.txt", 2, 3
    '   分割でない名前は partNumber 0、最新世代は generation 0。
    '----------------------------------------------------
    Public Function ParseSplitName(ByVal name As String, ByRef partNumber As Integer, ByRef generation As Integer, Optional ByVal partText As String = "", Optional ByVal generationText As String = "") As String

        If partText = "" Then partText = PartMark
        If generationText = "" Then generationText = GenerationMark

        ' The generation is cut first because it is the last suffix. For "a.txt-s002_b3", "_b3"
        ' gives 3 and leaves "a.txt-s002"; then "-s002" gives 2 and leaves "a.txt".
        generation = CutNumber(name, generationText, "{1,9}")
        partNumber = CutNumber(name, partText, "{3}")
        Return name

    End Function

    ''' <summary>
    ''' name の末尾の mark と数字（digits はその桁数の正規表現）を切り取り、その数を返す。なければ 0 で、name はそのまま。
    ''' </summary>
    Private Shared Function CutNumber(ByRef name As String, ByVal mark As String, ByVal digits As String) As Integer

        Dim found As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(name, System.Text.RegularExpressions.Regex.Escape(mark) & "([0-9]" & digits & ")$")

        ' A match at index 0 means the whole name is just a mark and digits, such as "_b3". That
        ' is treated as not split, so the name is never emptied.
        If Not found.Success OrElse found.Index = 0 Then Return 0
        name = name.Substring(0, found.Index)
        ' The digit pattern allows at most nine digits, so the largest value, 999999999, always
        ' fits in an Integer.
        Return CInt(found.Groups(1).Value)

    End Function

#End Region

End Class
