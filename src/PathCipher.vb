' Encrypts and decrypts file paths or URLs one segment at a time, so the separators stay readable
' and only the names are hidden. EncodePath turns every separator into "/", drops empty segments,
' and replaces each segment with the marker followed by the output of CipherCore.ewj, which
' ToUrlSafe then makes fit for a path. DecodePath scans the text character by character and
' reverses only those segments that begin with the marker. Both directions share keyBytes and
' markerValue, so a path decodes correctly only with the same key and marker that encoded it.
Partial Public Class PathCipher
    Private storedKey1 As String = "HPrAW5VzwExg85LgjJBIt7ffJ0ZZgwK+AAI73uCrdNK2uv10n8g8ypdbc0VBwdJWSh9F+PElx/93xan25"
    Private storedKey2 As String = "WGtwcZiPRauPIa3VIhHgRlogzGH32ARAbZEI5Ne88X98UnWxG9QpOITe9mgGhtX1eofeou7m1aZdPA0jtnfCTfgzGOuOpPqGlIU1DpdmOdhOnxJ48+byMJ70="
    Private storedKey3 As String = "7n99I2aKSBA2129KjwXeJDU3zzaX5noU0IJRbzXTzZVyd6h0gQazGsOD"
    Private storedKey4 As String = "OQ+rn8PRdPtAamBLj/K9TPFp+TqpWefjEdHAcxQKg63yUuyEhurKh2nrXTTZq=="
    Private storedKey5 As String = "njAqw5O923ebGviZrSSDyC7J0hWioEIgGHKQw5FkYY1eKRnGeqXavtQKrWjrFGct5z1nSHuyABF21EOoeCQS+wD6E/2VA9GI="
    Public Const DefaultMarker As String = "!-^-"

    Public Sub New(Optional ByVal key As String = "")
        ' A blank or whitespace-only key leaves currentKey at baseKeyText from its field
        ' initializer. In either case keyBytes becomes the Shift_JIS bytes of the key followed by
        ' keySuffix.
        If key.Trim() <> "" Then
            key = key.Trim()
            currentKey = key
        End If
        keyBytes = GetBytes2(currentKey & keySuffix)
    End Sub
    ''' <summary>
    ''' The getter always returns an empty string, so the key cannot be read back. The setter
    ''' ignores blank values; otherwise it replaces the key and rebuilds keyBytes the same way the
    ''' constructor does.
    ''' </summary>
    Public Property Password() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value <> "" Then
                currentKey = value
                keyBytes = GetBytes2(value & keySuffix)
            End If
        End Set
    End Property

    Private markerValue As String = "!-^-"
    ''' <summary>
    ''' This prefix tags a segment as encoded, and blank values are ignored. After a change, paths
    ''' encoded under the old marker no longer start with the current one, so DecodePath returns
    ''' them unchanged.
    ''' </summary>
    Public Property Marker() As String
        Get
            Return markerValue
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value <> "" Then
                markerValue = value
            End If
        End Set
    End Property

    Private Const ShiftJisCodePage As Integer = 932             '＜TIPS＞## コードページ "Shift_JIS"932 (．Netでの日本語変換には指定が必要)
    Private Const EncodeVersion As Integer = 30	' byte配列→Base64への変換バージョン
    Private defaultSecretText As String = "Gutr6nB12DffeksIuHIgbiLgYsuPNzkzq95GkAwsujNLAgMgIYb0wZu2I7lhZ0kYo2f3JrLSjbBr0vo9v9GRPmCojtHSaqFGfthEKk7jRSvjUwMGVJ782RIkKVtFhiKUtenIbqs32Yi1kaqWHQ7ifzRFk4QezsB9MGYFUuNap2D0_ofSdPIVrKduI74fQvKoWjrLksWnejPuoUpXgXvhfE7j2OzcAhRfTyXXFSiHlht8"	'秘密鍵(テキスト)
    Private baseKeyText As String = "w4S3dh7fh54HjiYtDvbhyu89wQwERghjiopHhJR654HnIgjkEwsXzA1Y7jK80JkTrVbMhuErtGbnUATHaCcYuFKQsrjmRePDGhdmNzRYkFdsntbwCGgUqAXzGVbywDKhqaPBvFtyDkQ15H9W68BvyPSHcQETRfjuoxvVbbBEdTkiQyhiLwvMrGi1O0"
    Private secretText As String = defaultSecretText	'秘密鍵(テキスト)
    Private keySuffix As String = baseKeyText	'秘密鍵
    Private currentKey As String = baseKeyText	'一時的に使われる暗号化鍵
    ''' <summary>
    ''' Filled by the constructor and by the Password setter. Every EncodeSegment and DecodeSegment
    ''' call reads it.
    ''' </summary>
    Private keyBytes() As Byte = {} '鍵(バイナリデータ)
    Private helper As BackupSettings = New BackupSettings  'ツール

    Public Function EncodePath(ByVal path As String) As String
        Return EncodePathCore(path)
    End Function
    Private Function EncodePathCore(ByVal path As String) As String
        Dim result As String
        Dim i As Integer

        Dim startsWithSlash As Boolean = Nothing
        Dim endsWithSlash As Boolean = Nothing

        path = path.Trim()
        ' Backslashes become slashes so that Windows paths and URLs split the same way. The
        ' encoded output therefore uses only "/" as its separator.
        path = path.Replace("\", "/")

        Dim parts() As String
        parts = Split(path, "/")
        result = ""

        startsWithSlash = False
        endsWithSlash = False
        If helper.TrimToLength(path, 1) = "/" Then
            startsWithSlash = True
        End If
        If helper.bjn(path, 1) = "/" Then
            endsWithSlash = True
        End If

        ' Empty parts are skipped, which collapses repeated slashes. For example, "a//b" splits
        ' into a, "", b and gives the encoded a, then "/", then the encoded b. "/a" splits into
        ' "", a and gives "/" plus the encoded a, because a separator is added for any index above
        ' zero.
        For i = 0 To parts.Length - 1
            If parts(i).Trim() <> "" Then
                If i > 0 Then
                    result = (result & "/")
                End If

                parts(i) = parts(i).Trim()

                ' A part that already starts with the marker is copied unchanged, so encoding a
                ' path that is already encoded does not encrypt it a second time.
                If parts(i).IndexOf(markerValue) = 0 Then	'BASE64中は暗号化しない
                    result = (result & parts(i))	'そのまま継ぐ
                Else
                    result = (result & markerValue & EncodeSegment(parts(i).Trim(), keyBytes))
                End If
            End If
        Next

        ' The loop alone can add a leading slash and always drops a trailing one. For example,
        ' "a/" splits into a, "" and loses its slash. Reapplying the two flags that were captured
        ' before the loop restores the input's outer slashes.
        If startsWithSlash Then
            result = helper.bke(result, "/")
        Else
            result = helper.RemovePrefix(result, "/")
        End If

        If endsWithSlash Then
            result = helper.EnsureEnding(result, "/")
        Else
            result = helper.RemoveSuffix(result, "/")
        End If

        Return result
    End Function

    Public Function DecodePath(ByVal path As String) As String
        Return cas(path)
    End Function

    ''' <summary>
    ''' Code page 932 is the default, so the same key text always yields the same key bytes,
    ''' whatever the system's locale.
    ''' </summary>
    Public Function GetBytes2(ByVal text As String, Optional ByVal codePage As Integer = ShiftJisCodePage) As Byte()
        Dim bytes() As Byte
        bytes = System.Text.Encoding.GetEncoding(codePage).GetBytes(text)
        Return bytes
    End Function

    Private Function EncodeSegment(ByVal text As String, ByVal key() As Byte, Optional ByRef status As Integer = 0, Optional ByVal codePage As Integer = ShiftJisCodePage) As String
        ' EncodeVersion selects the format. Only version 30 is implemented; any other value shows
        ' an error box and returns an empty string.
        Select Case EncodeVersion
            Case 30
                Return EncodeSegment30(text, key)
        End Select
        System.Windows.Forms.MessageBox.Show("Error on ClsFileBase64" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "cBcodeVer が不正です。" & (30).ToString(), "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Return ""
    End Function
    Private Function EncodeSegment30(ByVal text As String, ByVal key() As Byte) As String
        Dim encoded As String

        ' Removing "/" from the cipher text is essential here, because a slash left inside a
        ' segment would split it in two when cas scans for separators.
        encoded = CipherCore.ewj(text, key)

        encoded = ToUrlSafe(encoded)

        Return encoded
    End Function

    Private Function DecodeSegment(ByVal text As String, ByVal key() As Byte, Optional ByRef status As Integer = 0, Optional ByVal codePage As Integer = ShiftJisCodePage) As String
        Select Case EncodeVersion
            Case 30
                Return DecodeSegment30(text, key)
        End Select
        System.Windows.Forms.MessageBox.Show("Error on ClsFileBase64" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "cBcodeVer が不正です。" & (30).ToString(), "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Return ""
    End Function
    Private Function DecodeSegment30(ByVal text As String, ByVal key() As Byte) As String
        Dim decoded As String

        ' Any exception from FromUrlSafe or CipherCore.ewk is shown in a message box together with
        ' the text, and the segment becomes an empty string. The surrounding path still decodes.
        Try
            text = FromUrlSafe(text)
            decoded = CipherCore.ewk(text, key)
        Catch err As Exception
            MsgBox("Error on _atBcode_Decode_30" & vbCrLf & err.Message & vbCrLf & text)
            decoded = ""
        End Try

        Return decoded
    End Function

    ''' <summary>
    ''' The three replacements must mirror FromUrlSafe character for character, or decoding receives
    ''' different Base64 than the encoder produced.
    ''' </summary>
    Private Function ToUrlSafe(ByVal text As String) As String
        Dim currentMarker As String

        currentMarker = markerValue
        If currentMarker = "!-^-" Then
            text = helper.ReplaceText(text, "+", "^")
            text = helper.ReplaceText(text, "/", "_")
            text = helper.ReplaceText(text, "=", "-")
        Else
            text = helper.ReplaceText(text, "+", "^")
            text = helper.ReplaceText(text, "/", "_")
            text = helper.ReplaceText(text, "=", "-")
        End If
        Return text
    End Function
    Private Function FromUrlSafe(ByVal text As String) As String
        Dim currentMarker As String

        currentMarker = markerValue
        If currentMarker = "!-^-" Then
            text = helper.ReplaceText(text, "^", "+")
            text = helper.ReplaceText(text, "_", "/")
            text = helper.ReplaceText(text, "-", "=")
        Else
            text = helper.ReplaceText(text, "^", "+")
            text = helper.ReplaceText(text, "_", "/")
            text = helper.ReplaceText(text, "-", "=")
        End If
        Return text
    End Function


    ''' <summary>
    ''' DecodePath's body. Each segment that starts with the marker is decoded; every other
    ''' segment and every separator ("/" or "\") stays where it is, so "http://host/..." and local
    ''' paths keep their shape and their segment count.
    ''' </summary>
    Private Function cas(ByVal path As String) As String
        Dim result As New System.Text.StringBuilder
        Dim segment As New System.Text.StringBuilder
        Dim i As Integer

        If path Is Nothing Then Return ""

        ' Each "/" or "\" sends the collected segment through DecodeMarkedSegment and is then
        ' copied as it is. Clearing the builder afterwards starts the next segment empty.
        For i = 0 To path.Length - 1
            If path.Chars(i) = "/"c Or path.Chars(i) = "\"c Then
                result.Append(DecodeMarkedSegment(segment.ToString()))
                result.Append(path.Chars(i))
                segment.Length = 0
            Else
                segment.Append(path.Chars(i))
            End If
        Next
        ' Flushes the text after the last separator. That text is empty when the path ends in a
        ' separator, and it is then appended as nothing.
        result.Append(DecodeMarkedSegment(segment.ToString()))

        Return result.ToString()
    End Function

    Private Function DecodeMarkedSegment(ByVal segment As String) As String
        ' Only a marker at position 0 counts, and it is stripped before decoding. With the default
        ' marker, "!-^-abc" passes "abc" to DecodeSegment, while an empty segment is returned
        ' unchanged.
        If segment.IndexOf(markerValue) <> 0 Then
            Return segment
        End If
        Return DecodeSegment(segment.Substring(markerValue.Length), keyBytes)
    End Function

End Class
