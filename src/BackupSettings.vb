Imports System.Text.RegularExpressions

'''************************************************************************************************
'''*  Description : 文字列・日付・画面表示の共通処理クラス（SQL 文字列の加工を含む）
'''*            : 状態を持たないので、メンバーはすべて Shared（インスタンス経由でも呼べる）
'''************************************************************************************************
Public Class BackupSettings

    ''' <summary>
    ''' Used by 文字列分離取得, brr and brq, so a list saved with brr can be split again with either of
    ''' them; an item that itself contains "~!" comes back as two items.
    ''' </summary>
    Private Const ListSeparator As String = "~!"             '複数文字列の区切り

    ''' <summary>
    ''' A single Random is shared by every caller; Random is not thread-safe, so RandomNumber locks
    ''' this object around each draw.
    ''' </summary>
    Private Shared ReadOnly RandomSource As New Random()

#Region "文字列の切り出し"
    ''' <summary>
    ''' 左から指定文字数を取得する（Nothing は ""）
    ''' </summary>
    Public Shared Function TrimToLength(ByVal text As String, ByVal length As Integer) As String
        ' A zero or negative length gives "" instead of reaching Substring; a shorter text comes
        ' back whole, e.g. TrimToLength("abc", 5) = "abc".
        If text Is Nothing OrElse length <= 0 Then Return ""
        If text.Length <= length Then Return text
        Return text.Substring(0, length)
    End Function

    ''' <summary>
    ''' 右から指定文字数を取得する
    ''' </summary>
    Public Shared Function bjn(ByVal text As String, ByVal length As Integer) As String
        ' Same guards as TrimToLength but counted from the end, e.g. bjn("backup.log", 3) = "log".
        If text Is Nothing OrElse length <= 0 Then Return ""
        If text.Length <= length Then Return text
        Return text.Substring(text.Length - length)
    End Function

    ''' <summary>
    ''' 左から指定文字数を除いた残りを取得する
    ''' </summary>
    Public Shared Function RemoveLeft(ByVal text As String, ByVal count As Integer) As String
        If text Is Nothing Then Return ""
        ' Unlike TrimToLength, a count past the end gives "" rather than the text, e.g.
        ' RemoveLeft("abc", 5) = "".
        If count <= 0 Then Return text
        If count >= text.Length Then Return ""
        Return text.Substring(count)
    End Function

    ''' <summary>
    ''' 左から指定バイト数（Shift-JIS の幅：全角 2、半角 1）を取得する。全角文字は途中で切らない。
    ''' rest には切り取られた残りが入る。
    ''' </summary>
    Public Shared Function TrimByBytes(ByVal text As String, ByVal byteLength As Integer, Optional ByRef rest As String = Nothing) As String
        Dim width As Integer = 0
        Dim i As Integer
        If text Is Nothing Then text = ""
        For i = 0 To text.Length - 1
            ' The loop stops before a character that would overshoot, so a full-width character on
            ' the edge goes wholly to rest: "aあb" with byteLength 2 keeps 'a' (width 1), 'あ' would
            ' make 3, so the result is "a" and rest is "あb".
            If width + CharWidth(text.Chars(i)) > byteLength Then Exit For
            width += CharWidth(text.Chars(i))
        Next
        ' If no character overshoots, the VB For counter ends one past the last index, so i =
        ' text.Length, rest is "" and the whole text is returned; a zero or negative byteLength
        ' leaves i at 0 and returns "".
        rest = text.Substring(i)
        Return text.Substring(0, i)
    End Function

    ''' <summary>
    ''' 文字列の表示幅（Shift-JIS のバイト数）
    ''' </summary>
    Public Shared Function bioGetWidthLen(ByVal text As String) As Integer
        ' Sums CharWidth over every character, e.g. "aあ" gives 1 + 2 = 3.
        Dim width As Integer = 0
        If text Is Nothing Then Return 0
        For Each c As Char In text
            width += CharWidth(c)
        Next
        Return width
    End Function

    ''' <summary>
    ''' Only U+0000–U+007F and halfwidth katakana U+FF61–U+FF9F count as 1; everything else counts
    ''' 2, including accented Latin letters, and each half of a surrogate pair counts 2 on its own.
    ''' </summary>
    Private Shared Function CharWidth(ByVal c As Char) As Integer
        ' ASCII と半角カナは 1 バイト、それ以外は 2 バイト
        If AscW(c) >= 0 AndAlso AscW(c) < &H80 Then Return 1
        If AscW(c) >= &HFF61 AndAlso AscW(c) <= &HFF9F Then Return 1
        Return 2
    End Function

    ''' <summary>
    ''' 指定文字数に切り詰める。addEllipsis = True の時は、切り詰めた末尾を "..." にする
    ''' </summary>
    Public Shared Function bin(ByVal text As String, ByVal length As Integer, ByVal addEllipsis As Boolean) As String
        If text Is Nothing Then Return ""
        If text.Length <= length Then Return text
        ' With an ellipsis the result is still exactly length characters: bin("abcdefgh", 6, True)
        ' = "abc...". At length 3 or less the ellipsis is dropped and the text is only cut.
        If addEllipsis AndAlso length > 3 Then
            Return text.Substring(0, length - 3) & "..."
        End If
        Return TrimToLength(text, length)
    End Function

    ''' <summary>
    ''' 最後の区切り文字列より後を取得する（見つからない時は ""）
    ''' </summary>
    Public Shared Function TextAfter(ByVal text As String, ByVal key As String) As String
        ' TextAfter("a.b.c", ".") = "c"; with no "." the result is "".
        Return SplitAtLast(text, key, True, "")
    End Function

    ''' <summary>
    ''' 最後の区切り文字列より前を取得する（見つからない時は元の文字列）
    ''' </summary>
    Public Shared Function bjv(ByVal text As String, ByVal key As String) As String
        ' bjv("a.b.c", ".") = "a.b"; with no "." the text comes back unchanged.
        Return SplitAtLast(text, key, False, text)
    End Function

    ''' <summary>
    ''' パスのフォルダ部分（最後の区切り文字より前。区切りが無い時は ""）
    ''' </summary>
    Public Shared Function bjw(ByVal text As String, ByVal separator As String) As String
        ' bjw("C:\x\y.txt", "\") = "C:\x"; a bare file name gives "".
        Return SplitAtLast(text, separator, False, "")
    End Function

    ''' <summary>
    ''' パスのファイル名部分（最後の区切り文字より後。区切りが無い時は元の文字列）
    ''' </summary>
    Public Shared Function bjz(ByVal text As String, ByVal separator As String) As String
        ' bjz("C:\x\y.txt", "\") = "y.txt"; a bare file name is returned as is.
        Return SplitAtLast(text, separator, True, text)
    End Function

    ''' <summary>
    ''' 最後の key より後（takeAfter）か前。text が Nothing の時は ""、key が空か見つからない時は whenMissing。
    ''' </summary>
    Private Shared Function SplitAtLast(ByVal text As String, ByVal key As String, ByVal takeAfter As Boolean, ByVal whenMissing As String) As String
        If text Is Nothing Then Return ""
        ' In VB, Nothing = "" is True, so a Nothing or empty key goes straight to whenMissing
        ' without calling LastIndexOf.
        Dim pos As Integer = If(key = "", -1, text.LastIndexOf(key))
        If pos < 0 Then Return whenMissing
        ' Skipping key.Length drops the whole key, so a multi-character key works:
        ' SplitAtLast("a::b", "::", True, "") = "b".
        Return If(takeAfter, text.Substring(pos + key.Length), text.Substring(0, pos))
    End Function

    ''' <summary>
    ''' パスの最後の要素名（末尾の区切り文字を除いてから、最後の区切り文字より後）
    ''' </summary>
    Public Shared Function bka(ByVal text As String, ByVal separator As String) As String
        ' Only one trailing separator is removed first: bka("C:\data\logs\", "\") = "logs", but
        ' "C:\data\logs\\" still ends in "\" after RemoveSuffix, so it gives "".
        Return bjz(RemoveSuffix(text, separator), separator)
    End Function
#End Region

#Region "文字列の加工"
    ''' <summary>
    ''' 先頭が指定文字列なら、それを１つ除く（大文字小文字は区別しない）
    ''' </summary>
    Public Shared Function RemovePrefix(ByVal text As String, ByVal prefix As String) As String
        If text Is Nothing Then Return ""
        If prefix Is Nothing OrElse prefix = "" Then Return text
        If text.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Return text.Substring(prefix.Length)
        End If
        Return text
    End Function

    ''' <summary>
    ''' 末尾が指定文字列なら、それを１つ除く（大文字小文字は区別しない）
    ''' </summary>
    Public Shared Function RemoveSuffix(ByVal text As String, ByVal suffix As String) As String
        If text Is Nothing Then Return ""
        If suffix Is Nothing OrElse suffix = "" Then Return text
        ' Mirrors RemovePrefix at the end, with one copy and any case: RemoveSuffix("a\\", "\") =
        ' "a\".
        If text.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
            Return text.Substring(0, text.Length - suffix.Length)
        End If
        Return text
    End Function

    ''' <summary>
    ''' 先頭が指定文字列でなければ付ける
    ''' </summary>
    Public Shared Function bke(ByVal text As String, ByVal prefix As String) As String
        If text Is Nothing Then text = ""
        ' Unlike RemovePrefix, this test is ordinal and case-sensitive, so bke("Abc", "a") =
        ' "aAbc".
        If text.StartsWith(prefix, StringComparison.Ordinal) Then Return text
        Return prefix & text
    End Function

    ''' <summary>
    ''' 末尾が指定文字列でなければ付ける（空文字はそのまま）
    ''' </summary>
    Public Shared Function EnsureEnding(ByVal text As String, ByVal suffix As String) As String
        ' Empty or Nothing text stays "": EnsureEnding("", "\") = "", while EnsureEnding("C:\tmp",
        ' "\") = "C:\tmp\".
        If text Is Nothing OrElse text = "" Then Return ""
        If text.EndsWith(suffix, StringComparison.Ordinal) Then Return text
        Return text & suffix
    End Function

    ''' <summary>
    ''' 文字列置換（すべて）
    ''' </summary>
    Public Shared Function ReplaceText(ByVal text As String, ByVal oldText As String, ByVal newText As String) As String
        If text Is Nothing Then Return ""
        ' String.Replace throws on an empty oldValue, so an empty or Nothing oldText returns the
        ' text unchanged.
        If oldText Is Nothing OrElse oldText = "" Then Return text
        Return text.Replace(oldText, newText)
    End Function

    ''' <summary>
    ''' 文字列置換（最初の１か所）
    ''' </summary>
    Public Shared Function bkh(ByVal text As String, ByVal oldText As String, ByVal newText As String) As String
        If text Is Nothing Then Return ""
        If oldText Is Nothing OrElse oldText = "" Then Return text
        ' The search is ordinal and only the first hit changes: bkh("a-b-c", "-", "+") = "a+b-c".
        Dim pos As Integer = text.IndexOf(oldText, StringComparison.Ordinal)
        If pos < 0 Then Return text
        Return text.Substring(0, pos) & newText & text.Substring(pos + oldText.Length)
    End Function

    ''' <summary>
    ''' 指定した文字をすべて除く
    ''' </summary>
    Public Shared Function RemoveChars(ByVal text As String, ByVal chars As String) As String
        If text Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In text
            ' chars is a set of single characters, not a substring: RemoveChars("a-b_c", "-_") =
            ' "abc".
            If chars.IndexOf(c) < 0 Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 指定幅まで右を埋める
    ''' </summary>
    Public Shared Function bkz(ByVal text As String, ByVal width As Integer, ByVal padChar As Char) As String
        If text Is Nothing Then text = ""
        ' PadRight never shortens the text, so a longer text comes back whole; bkz("ab", 5, "0"c)
        ' = "ab000".
        Return text.PadRight(width, padChar)
    End Function

    ''' <summary>
    ''' 半角変換（全角英数記号・全角空白を半角にする）
    ''' </summary>
    Public Shared Function 半角変換(ByVal text As String) As String
        If text Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In text
            ' Full-width U+FF01–U+FF5E lines up with ASCII U+0021–U+007E, so subtracting &HFEE0
            ' maps 'Ａ' (U+FF21) to 'A' (U+0041); ideographic space U+3000 becomes ' ', and all
            ' other characters, such as full-width katakana, are left as they are.
            If AscW(c) >= &HFF01 AndAlso AscW(c) <= &HFF5E Then
                sb.Append(ChrW(AscW(c) - &HFEE0))
            ElseIf AscW(c) = &H3000 Then
                sb.Append(" "c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 文字列分離取得（"~!" 区切りの文字列を配列にする）
    ''' </summary>
    Public Shared Function 文字列分離取得(ByVal text As String) As String()
        If text Is Nothing Then text = ""
        ' VB Split keeps empty items, and an empty text gives a one-element array holding ""
        ' rather than an empty array; brq and brn are the ones that drop empties.
        Return Split(text, ListSeparator)
    End Function

    ''' <summary>
    ''' 文字列分離変換（配列を指定の区切りでつなぐ）
    ''' </summary>
    Public Shared Function 文字列分離変換(ByVal items() As String, ByVal separator As String) As String
        If items Is Nothing Then Return ""
        ' This is the inverse of 文字列分離取得 only when separator is "~!".
        Return String.Join(separator, items)
    End Function

    ''' <summary>
    ''' 数値を書式で文字列にする
    ''' </summary>
    Public Shared Function FormatNumber(ByVal value As Object, ByVal formatText As String) As String
        ' This is VB Format, so the format codes and separators follow VB Format rules and the
        ' current culture.
        Return Format(value, formatText)
    End Function

    ''' <summary>
    ''' "1" / "True" 等を Boolean にする
    ''' </summary>
    Public Shared Function ToBoolean(ByVal text As String) As Boolean
        ' & "" turns Nothing into "". Numeric text is true when non-zero ("1" and "-1" true, "0"
        ' false); otherwise only "true" in any case counts, so "yes" and "" are false.
        Dim value As String = (text & "").Trim().ToLower()
        If IsNumeric(value) Then Return Val(value) <> 0
        Return value = "true"
    End Function

    ''' <summary>
    ''' 文字列から 0 ～ bound-1 の数値を求める（同じ文字列なら、いつも同じ値）
    ''' </summary>
    Public Shared Function HashToNumber(ByVal text As String, ByVal bound As Integer) As Integer
        Dim hash As Long = 0
        If bound <= 0 Then Return 0
        For Each c As Char In (text & "")
            ' Reducing mod bound at every step keeps hash below bound, so hash * 31 cannot
            ' overflow a Long for any Integer bound. For "ab" with bound 10: 97 mod 10 = 7, then
            ' (7*31 + 98) = 315 mod 10 = 5.
            hash = (hash * 31 + AscW(c)) Mod bound
        Next
        Return CInt(hash)
    End Function

    ''' <summary>
    ''' 0 ～ maxValue-1 の乱数
    ''' </summary>
    Public Shared Function RandomNumber(ByVal maxValue As Integer) As Integer
        ' A zero or negative maxValue returns 0 without calling Next.
        If maxValue <= 0 Then Return 0
        SyncLock RandomSource
            Return RandomSource.Next(maxValue)
        End SyncLock
    End Function

    ''' <summary>
    ''' パスワード入力のヒント（入力例）。multiplier と increment の合同法で、英小文字・英大文字・
    ''' 数字・記号を順に並べた 12 文字を作る。
    ''' </summary>
    Public Shared Function BuildHint(ByVal multiplier As Integer, ByVal increment As Integer) As String
        ' The sets leave out l, o, I, O, 0 and 1.
        Dim kinds() As String = {"abcdefghijkmnpqrstuvwxyz", "ABCDEFGHJKLMNPQRSTUVWXYZ", "23456789", "!#$%&~^/-=+*"}
        ' The start value comes from the shared Random, so two calls with the same multiplier and
        ' increment still give different hints.
        Dim seed As Long = RandomNumber(65521)
        Dim hint As String = ""
        For i As Integer = 0 To 11
            ' Mod 65521 keeps seed below 65521, so seed * multiplier stays inside a Long for any
            ' Integer multiplier.
            seed = (seed * multiplier + increment) Mod 65521
            ' i Mod 4 cycles through the sets, so positions 0, 4 and 8 are lowercase, 1, 5 and 9
            ' uppercase, 2, 6 and 10 digits, and 3, 7 and 11 symbols, which gives three of each
            ' kind per hint.
            hint &= kinds(i Mod 4).Chars(CInt(seed Mod kinds(i Mod 4).Length))
        Next
        Return hint
    End Function
#End Region

#Region "文字種の判定（パスワード）"
    ''' <summary>半角空白を含むか</summary>
    Public Shared Function bko(ByVal text As String) As Boolean
        ' Only the half-width space U+0020 is found; a full-width space U+3000 gives False.
        Return (text & "").IndexOf(" "c) >= 0
    End Function

    ''' <summary>すべての文字が、指定の文字クラス（正規表現の [] の中身）に含まれるか</summary>
    Public Shared Function bkm(ByVal text As String, ByVal charClass As String) As Boolean
        ' charClass goes into the pattern as is, so ']', '\' or a leading '^' in it are read as
        ' regex syntax; with the * quantifier, an empty or Nothing text returns True.
        Return Regex.IsMatch(text & "", "^[" & charClass & "]*$")
    End Function

    ''' <summary>指定の文字クラスの文字を含むか</summary>
    Public Shared Function bkt(ByVal text As String, ByVal charClass As String) As Boolean
        ' Same pattern rules as bkm, but an empty text returns False because at least one
        ' character must match.
        Return Regex.IsMatch(text & "", "[" & charClass & "]")
    End Function

    ''' <summary>数字を含むか</summary>
    Public Shared Function bkp(ByVal text As String) As Boolean
        Return bkt(text, "0-9")
    End Function

    ''' <summary>英小文字を含むか</summary>
    Public Shared Function bkq(ByVal text As String) As Boolean
        Return bkt(text, "a-z")
    End Function

    ''' <summary>英大文字を含むか</summary>
    Public Shared Function bkr(ByVal text As String) As Boolean
        Return bkt(text, "A-Z")
    End Function

    ''' <summary>漢字を含むか</summary>
    Public Shared Function bks(ByVal text As String) As Boolean
        ' Covers the iteration mark U+3005, CJK Extension A and the main CJK Unified Ideographs
        ' block; the regex works on UTF-16 code units, so ideographs outside the BMP are not
        ' matched.
        Return bkt(text, "\u3005\u3400-\u4DBF\u4E00-\u9FFF")
    End Function
#End Region

#Region "日付・時刻"
    ''' <summary>
    ''' タイムスタンプ（yyMMddHHmmss）
    ''' </summary>
    Public Shared Function bmfGetTimeStamp() As String
        ' The year has two digits and the clock is local time; ToDateText rebuilds the full year
        ' by putting "20" in front.
        Return DateTime.Now.ToString("yyMMddHHmmss")
    End Function

    ''' <summary>
    ''' 2000/01/01 からの秒数
    ''' </summary>
    Public Shared Function bntGetSecondsNo(ByVal value As DateTime) As Long
        ' Floor rounds toward the earlier second, so times before the base give negative numbers;
        ' DateTime.Kind is not taken into account, so local and UTC values are both measured from
        ' the same base.
        Return CLng(Math.Floor((value - New DateTime(2000, 1, 1)).TotalSeconds))
    End Function

    ''' <summary>
    ''' 今日の日付（yyyyMMdd の数値）
    ''' </summary>
    Public Shared Function TodayNumber() As Integer
        ' Eight digits in yyyyMMdd order, so comparing the numbers compares the dates, and the
        ' value fits in an Integer.
        Return CInt(DateTime.Now.ToString("yyyyMMdd"))
    End Function

    ''' <summary>
    ''' タイムスタンプ（yyMMddHHmmss）を "yyyy/MM/dd HH:mm:ss" にする。形式が違う時はそのまま返す。
    ''' </summary>
    Public Shared Function ToDateText(ByVal stamp As String) As String
        Dim s As String = (stamp & "").Trim()
        ' Only the first 12 characters must be digits, and anything after them is dropped; there
        ' is no range check, so a "13" in the month position is copied through.
        If Not Regex.IsMatch(s, "^[0-9]{12}") Then Return s
        Return "20" & s.Substring(0, 2) & "/" & s.Substring(2, 2) & "/" & s.Substring(4, 2) & " " &
               s.Substring(6, 2) & ":" & s.Substring(8, 2) & ":" & s.Substring(10, 2)
    End Function

    ''' <summary>
    ''' 日時の比較。差が tolerance 秒以内なら 0、date1 が前なら -1、後なら 1（mode は 0：秒単位）
    ''' </summary>
    Public Shared Function CompareDates(ByVal date1 As DateTime, ByVal date2 As DateTime, ByVal tolerance As Double, ByVal mode As Integer) As Integer
        Dim diff As Double = (date1 - date2).TotalSeconds
        ' With tolerance = DateTolerance (2): a difference of 1.5 s gives 0, date1 3 s later gives
        ' 1, and date1 3 s earlier gives -1.
        If Math.Abs(diff) <= tolerance Then Return 0
        Return Math.Sign(diff)
    End Function

    ''' <summary>
    ''' 指定ミリ秒 待つ
    ''' </summary>
    Public Shared Sub Sleep(ByVal milliseconds As Integer)
        ' Zero or negative values return at once; Thread.Sleep(-1) would otherwise wait forever.
        If milliseconds > 0 Then System.Threading.Thread.Sleep(milliseconds)
    End Sub
#End Region

#Region "画面表示"
    ''' <summary>
    ''' ラベルに文字を表示して再描画する（label が Nothing なら何もしない）
    ''' </summary>
    Public Shared Sub SetLabelText(ByVal label As Label, ByVal text As String)
        If label Is Nothing Then Return
        label.Text = text
        ' Refresh repaints right away, so the text shows even while long work keeps the UI thread
        ' busy.
        label.Refresh()
    End Sub

    ''' <summary>
    ''' Same as the other overload with the arguments in the opposite order.
    ''' </summary>
    Public Shared Sub SetLabelText(ByVal text As String, ByVal label As Label)
        SetLabelText(label, text)
    End Sub

    ''' <summary>
    ''' 警告表示の文字色
    ''' </summary>
    Public Shared ReadOnly Property WarningColor As Color
        Get
            Return Color.Red
        End Get
    End Property

    ''' <summary>
    ''' フォームを画面（作業領域）の中央に置く。mode = 0 は位置を変えない
    ''' </summary>
    Public Shared Sub CenterForm(ByVal form As Form, Optional ByVal mode As Integer = 1)
        ' Any mode other than 0 centers the form.
        If form Is Nothing OrElse mode = 0 Then Return
        ' WorkingArea leaves out the taskbar. With an area of 1920x1040 at (0,0) and an 800x600
        ' form, the form goes to (560, 220); a form larger than the area gets a negative offset.
        Dim area As Rectangle = Screen.FromControl(form).WorkingArea
        ' Manual start position stops the form's own StartPosition from moving it again when it is
        ' shown.
        form.StartPosition = FormStartPosition.Manual
        form.Location = New Point(area.Left + (area.Width - form.Width) \ 2, area.Top + (area.Height - form.Height) \ 2)
    End Sub

    ''' <summary>
    ''' フォームを閉じる（mode は呼出元の表示区分）
    ''' </summary>
    Public Shared Sub CloseForm(ByVal form As Form, Optional ByVal mode As Integer = 0)
        If form Is Nothing Then Return
        form.Close()
    End Sub

    ''' <summary>
    ''' フォームの画面イメージを既定のプリンタに印刷する。プリンタが無い・印刷できない時は何もせず -1
    ''' </summary>
    Public Shared Function PrintForm(ByVal form As Form) As Integer
        Try
            ' The capture is taken at the form's current size through DrawToBitmap.
            Using image As New Bitmap(form.Width, form.Height)
                form.DrawToBitmap(image, New Rectangle(0, 0, form.Width, form.Height))
                Using document As New System.Drawing.Printing.PrintDocument()
                    ' IsValid is False when no usable default printer is set, so -1 is returned
                    ' before anything is sent.
                    If Not document.PrinterSettings.IsValid Then Return -1
                    document.DefaultPageSettings.Landscape = (form.Width > form.Height)
                    AddHandler document.PrintPage,
                        Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
                            ' The scale is capped at 1, so the image is only shrunk: an image of
                            ' 1000x500 with margins of 650x900 gives min(0.65, 1.8) = 0.65, so it
                            ' prints at 650x325.
                            Dim scale As Double = Math.Min(1.0, Math.Min(e.MarginBounds.Width / image.Width, e.MarginBounds.Height / image.Height))
                            e.Graphics.DrawImage(image, e.MarginBounds.Left, e.MarginBounds.Top, CInt(image.Width * scale), CInt(image.Height * scale))
                            e.HasMorePages = False
                        End Sub
                    ' Print runs PrintPage before it returns, so the image is still alive when the
                    ' handler draws it, and the Using blocks dispose of it afterwards.
                    document.Print()
                End Using
            End Using
            Return 1
        Catch ex As Exception
            ' Any error in capture or printing gives -1; success gives 1.
            Return -1
        End Try
    End Function
#End Region

#Region "コンボボックス・入力候補"
    ''' <summary>コンボボックスの項目を "~!" でつなぐ</summary>
    Public Shared Function brr(ByVal combo As ComboBox) As String
        Dim items As New List(Of String)
        For Each item As Object In combo.Items
            ' CStr turns a Nothing item into "".
            items.Add(CStr(item))
        Next
        Return String.Join(ListSeparator, items)
    End Function

    ''' <summary>区切り文字列をコンボボックスの項目にする</summary>
    Public Shared Sub brq(ByVal combo As ComboBox, ByVal text As String, ByVal clearItems As Boolean, ByVal selectFirst As Boolean)
        If clearItems Then combo.Items.Clear()
        For Each item As String In Split(text & "", ListSeparator)
            ' Empty items are skipped, so "a~!~!b" adds two items; with clearItems False, new
            ' items are appended after the existing ones, duplicates included.
            If item <> "" Then combo.Items.Add(item)
        Next
        ' SelectedIndex 0 may be an item that was already there when clearItems is False.
        If selectFirst AndAlso combo.Items.Count > 0 Then combo.SelectedIndex = 0
    End Sub

    ''' <summary>入力候補を先頭から maxCount 件まで区切りでつなぐ</summary>
    Public Shared Function bro(ByVal values As AutoCompleteStringCollection, ByVal separator As String, ByVal maxCount As Integer) As String
        Dim items As New List(Of String)
        ' Takes from the start of the collection; a zero or negative maxCount gives "".
        For i As Integer = 0 To Math.Min(values.Count, maxCount) - 1
            items.Add(values(i))
        Next
        Return String.Join(separator, items)
    End Function

    ''' <summary>区切り文字列を入力候補にする</summary>
    Public Shared Sub brn(ByVal values As AutoCompleteStringCollection, ByVal text As String, ByVal separator As String, ByVal clearItems As Boolean)
        If clearItems Then values.Clear()
        For Each item As String In Split(text & "", separator)
            ' Same rule as brq: empty pieces are dropped, so doubled separators add nothing.
            If item <> "" Then values.Add(item)
        Next
    End Sub
#End Region

#Region "端末情報"
    ''' <summary>
    ''' 端末固有の ID（Windows の MachineGuid）。取れない時は ""
    ''' </summary>
    Public Shared Function GetMachineKey() As String
        Try
            ' GetValue returns Nothing when the key is missing and "" when the value is missing;
            ' CStr(Nothing) & "" also gives "".
            Dim value As Object = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", "")
            Return CStr(value) & ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ホスト名。取れない時は ""
    ''' </summary>
    Public Shared Function GetHostName() As String
        Try
            Return System.Net.Dns.GetHostName()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' MAC アドレス（稼働中で最初のループバック以外のインターフェース）。無い時は ""
    ''' </summary>
    Public Shared Function bqf() As String
        Try
            ' The first interface in the order GetAllNetworkInterfaces returns it that is up, not
            ' loopback and has a non-empty address wins; PhysicalAddress.ToString gives hex digits
            ' with no separators.
            For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso
                   nic.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                    Dim address As String = nic.GetPhysicalAddress().ToString()
                    If address <> "" Then Return address
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function
#End Region

#Region "SQL 文字列"
    ''' <summary>
    ''' 接続文字列の整形（各項目の前後空白と空の項目を除く）
    ''' </summary>
    Public Shared Function NormalizeConnectionString(ByVal connectionString As String) As String
        Dim parts As New List(Of String)
        ' For example " Driver={x} ; ; Dbq=a.mdb ;" becomes "Driver={x};Dbq=a.mdb".
        For Each part As String In (connectionString & "").Split(";"c)
            If part.Trim() <> "" Then parts.Add(part.Trim())
        Next
        Return String.Join(";", parts)
    End Function

    ''' <summary>
    ''' メッセージ表示用に、接続文字列のパスワードを伏せる
    ''' </summary>
    Public Shared Function MaskConnectionString(ByVal connectionString As String) As String
        ' \b keeps "MyPwd=" from matching; "Uid=a;Pwd=xyz" becomes "Uid=a;Pwd=****", and the value
        ' is replaced up to the next ';'.
        Return Regex.Replace(connectionString & "", "(\b(?:pwd|password)\s*=)[^;]*", "$1****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' DB の種類。1:Access（.mdb/.accdb、Access ドライバ、SQLite）　2:SQL Server　0:その他
    ''' </summary>
    Public Shared Function GetDbType(ByVal connectionString As String) As Integer
        Dim text As String = (connectionString & "").ToLower()
        ' SQL Server is tested first, so a string that matches both groups gives 2.
        If text.Contains("sqloledb") OrElse text.Contains("sqlncli") OrElse text.Contains("sql server") Then Return 2
        If text.Contains(".mdb") OrElse text.Contains(".accdb") OrElse text.Contains("microsoft access") OrElse text.Contains("sqlite") Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' SQL 文を、FROM の前・テーブル名・WHERE の条件（ORDER BY と末尾の ; を除く）に分ける。
    ''' SELECT/DELETE/UPDATE 以外の文字列は、条件そのもの（先頭の WHERE は除く）として扱う。
    ''' </summary>
    Public Shared Sub SplitCondition(ByVal sql As String, ByRef head As String, ByRef tableName As String, ByRef condition As String)
        ' Trim, then trailing semicolons, then trim again, so "select * from t ;" becomes "select
        ' * from t".
        Dim text As String = (sql & "").Trim().TrimEnd(";"c).Trim()
        ' 引用符の中の語を拾わないよう、文字列リテラルを伏せた写しで位置を探す
        Dim masked As String = Regex.Replace(text, "'[^']*'", Function(m As Match) New String("_"c, m.Length))
        ' masked has the same length as text, so positions found in it line up with text. head is
        ' everything before the first word "from" (for example "select a,b" or "delete"), or the
        ' word "update"; table is the next token.
        Dim statement As Match = Regex.Match(masked, "^(?:(?<head>.*?)\bfrom|(?<head>update))\s+(?<table>[^\s;]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim body As Integer = 0
        head = ""
        tableName = ""
        If statement.Success Then
            ' Both head groups start at position 0, so the group length alone is enough to cut
            ' head from the unmasked text.
            head = text.Substring(0, statement.Groups("head").Length).Trim()
            tableName = statement.Groups("table").Value
            body = statement.Index + statement.Length
        End If
        ' RightToLeft finds the last ORDER BY after the table name; the condition stops there.
        Dim orderBy As Match = Regex.Match(masked.Substring(body), "\border\s+by\b", RegexOptions.IgnoreCase Or RegexOptions.RightToLeft)
        Dim bodyEnd As Integer = If(orderBy.Success, body + orderBy.Index, masked.Length)
        ' First WHERE between the table name and ORDER BY. For "select a from t1 where x='from'
        ' order by a;": head "select a", table "t1", condition "x='from'", because the masked
        ' literal hides the inner word.
        Dim where As Match = Regex.Match(masked.Substring(body, bodyEnd - body), "\bwhere\b", RegexOptions.IgnoreCase)
        If where.Success Then
            condition = text.Substring(body + where.Index + where.Length, bodyEnd - body - where.Index - where.Length).Trim()
        ElseIf statement.Success Then
            condition = ""
        Else
            ' The text was not recognised as a statement and has no WHERE, so everything before
            ' any ORDER BY is the condition: "a=1" stays "a=1", while "where a=1" went through the
            ' branch above and became "a=1".
            condition = text.Substring(0, bodyEnd).Trim()
        End If
    End Sub

    ''' <summary>
    ''' WHERE 句（条件が空なら ""）
    ''' </summary>
    Public Shared Function BuildWhere(ByVal condition As String) As String
        ' & "" lets a Nothing condition give "" here, so the Trim on the next line is never called
        ' on Nothing.
        If (condition & "").Trim() = "" Then Return ""
        Return "where " & condition.Trim()
    End Function

    ''' <summary>
    ''' リーダー用の SELECT 文。SELECT 文はそのまま、それ以外は指定テーブルの SELECT に付ける
    ''' </summary>
    Public Shared Function BuildReaderSql(ByVal sql As String, ByVal tableName As String) As String
        Dim text As String = (sql & "").Trim()
        ' "" gives "select * from t"; "order by a" gives "select * from t order by a"; "x=1" gives
        ' "select * from t where x=1". A SELECT is returned as is and tableName is ignored.
        If text = "" Then Return "select * from " & tableName
        If Regex.IsMatch(text, "^select\b", RegexOptions.IgnoreCase) Then Return text
        If Regex.IsMatch(text, "^(where|order\s+by)\b", RegexOptions.IgnoreCase) Then Return "select * from " & tableName & " " & text
        Return "select * from " & tableName & " where " & text
    End Function

    ''' <summary>
    ''' ORDER BY 句を付けたままの SQL（末尾の ; と空白を除く）
    ''' </summary>
    Public Shared Function OrderBy句_得る(ByVal sql As String) As String
        ' Unlike SplitCondition, ORDER BY is kept: "select * from t order by a ; " becomes "select
        ' * from t order by a".
        Return (sql & "").Trim().TrimEnd(";"c).TrimEnd()
    End Function

    ''' <summary>
    ''' SQL 文字列内の ' を '' にする。addQuotes = True の時は、全体を ' で囲む
    ''' </summary>
    Public Shared Function EscapeQuotes(ByVal text As String, Optional ByVal addQuotes As Boolean = False) As String
        ' EscapeQuotes("O'Neil", True) = "'O''Neil'"; Nothing gives "''" when quotes are added.
        Dim escaped As String = (text & "").Replace("'", "''")
        If addQuotes Then Return "'" & escaped & "'"
        Return escaped
    End Function

    ''' <summary>
    ''' CSV 出力用の文字列。項目内の "," を mode で置き換える（0:そのまま 1:"~" 20:"｜"）
    ''' </summary>
    Public Shared Function FormatOutputText(ByVal text As String, ByVal mode As Integer) As String
        ' Modes other than 1 and 20 leave commas in place; "a,b" gives "a~b" in mode 1 and "a｜b"
        ' (full-width U+FF5C) in mode 20.
        Select Case mode
            Case 1
                Return (text & "").Replace(",", "~")
            Case 20
                Return (text & "").Replace(",", "｜")
            Case Else
                Return text & ""
        End Select
    End Function
#End Region

End Class
