''' <summary>
''' システムログの書込み
''' One log file (StartupModule.Log: BkOnLog\SysLog_yyMMdd.txt), appended in Shift_JIS. Each record
''' is "yyyy/MM/dd HH:mm:ss" + marker + level mark + title + detail. Errors carry "★★>" and
''' warnings "◆>", the marks the error dialogs tell the user to search for.
''' Write/WriteDetail/WriteEnd build one record block that is written at WriteEnd (or at the next
''' record, Close); every other record is written at once.
''' </summary>
Public Class LogWriter

#Region "Const"

    Public Const ErrorMark As String = "★★>"
    Public Const WarningMark As String = "◆>"
    Private Const InfoMark As String = "  "
    ''' <summary>
    ''' Twenty spaces match the width of the "yyyy/MM/dd HH:mm:ss" stamp plus its following space
    ''' (19 + 1). Continuation lines therefore start under the level mark when no marker is set.
    ''' </summary>
    Private Const DetailIndent As String = "                    "

#End Region

#Region "Declare"

    Private _logPath As String = ""
    ''' <summary>
    ''' Only WriteLog and Write compare against this level. Lines, traces, errors, events, reports
    ''' and separators are always written.
    ''' </summary>
    Private _minimumLevel As Integer = 0
    Private _marker As String = ""
    ''' <summary>
    ''' ShowErrors reads this count when its mode is negative. It grows in Record for each level of
    ''' 2 or more, and once per WriteError call.
    ''' </summary>
    Private _errorCount As Integer = 0
    ''' <summary>
    ''' An empty builder means no block is open. Every writing method except WriteDetail flushes it
    ''' first.
    ''' </summary>
    Private _pending As New System.Text.StringBuilder
    Private _fileTool As New FileCollector

#End Region

    '----------------------------------------------------
    '   初期化   logPath ログファイル  minimumLevel これより低いレベルの記録は書かない
    '----------------------------------------------------
    Public Sub New(ByVal logPath As String, Optional ByVal minimumLevel As Integer = 0)

        _logPath = logPath
        _minimumLevel = minimumLevel

    End Sub

    '----------------------------------------------------
    '   終了（書きかけの記録を書く）
    '----------------------------------------------------
    Public Sub Close()

        WriteEnd()

    End Sub

    '----------------------------------------------------
    '   行頭に付ける印（例 "*" = バックグラウンド処理）
    '----------------------------------------------------
    Public Sub SetMarker(ByVal marker As String)

        _marker = marker

    End Sub

#Region "１行・１記録"

    '----------------------------------------------------
    '   １行書く
    '----------------------------------------------------
    Public Sub WriteLine(ByVal text As String)

        ' Flushing first keeps the file in call order, so an open block is never overtaken by a
        ' later single line.
        WriteEnd()
        Output(Stamp() & InfoMark & " " & Indent(text))

    End Sub

    '----------------------------------------------------
    '   トレース行を書く
    '----------------------------------------------------
    Public Sub WriteTrace(ByVal text As String)

        WriteEnd()
        Output(Stamp() & InfoMark & " [trace] " & Indent(text))

    End Sub

    '----------------------------------------------------
    '   記録を書く   level 0=情報 1=注意 2以上=エラー
    '----------------------------------------------------
    Public Sub WriteLog(ByVal level As Integer, ByVal title As String, Optional ByVal detail As String = "")

        WriteEnd()
        ' The flush happens before the level check, so even a filtered call closes an open block.
        If level < _minimumLevel Then Return
        Output(Record(level, title, detail))

    End Sub

    '----------------------------------------------------
    '   エラー記録を書く（レベルに関わらずエラーとして数える）
    '----------------------------------------------------
    Public Sub WriteError(ByVal level As Integer, ByVal title As String, Optional ByVal detail As String = "")

        WriteEnd()
        ' WriteError does not go through Record, so it counts here exactly once, and the error
        ' mark is used whatever level is passed.
        _errorCount += 1
        Output(Stamp() & ErrorMark & " " & TitleText(title, detail))

    End Sub

    '----------------------------------------------------
    '   エラー内容（複数行）を書く
    '----------------------------------------------------
    Public Sub WriteError(ByVal message As String)

        WriteError(2, message, "")

    End Sub

    '----------------------------------------------------
    '   処理の開始・終了などの出来事を書く
    '----------------------------------------------------
    Public Sub WriteEvent(ByVal title As String, Optional ByVal detail As String = "", Optional ByVal level As Integer = 0)

        WriteEnd()
        Output(Record(level, "【" & title & "】", detail))

    End Sub

    '----------------------------------------------------
    '   処理結果のまとめを書く（区切り線の後に記録）
    '----------------------------------------------------
    Public Sub Report(ByVal level As Integer, ByVal title As String, Optional ByVal detail As String = "")

        ' WriteSeparator flushes any open block, so Report needs no WriteEnd of its own.
        WriteSeparator("-")
        Output(Record(level, title, detail))

    End Sub

    '----------------------------------------------------
    '   区切り線を書く
    '----------------------------------------------------
    Public Sub WriteSeparator(Optional ByVal mark As String = "=")

        WriteEnd()
        ' In Visual Basic, Nothing compares equal to "", so a Nothing mark also falls back to "=".
        ' Only the first character is repeated: "-=" gives 80 dashes.
        If mark = "" Then mark = "="
        Output(New String(mark.Chars(0), 80))

    End Sub

#End Region

#Region "複数行の記録"

    '----------------------------------------------------
    '   記録を始める（WriteDetail で詳細を足し、WriteEnd で書く）
    '----------------------------------------------------
    Public Sub Write(ByVal level As Integer, ByVal title As String, Optional ByVal detail As String = "")

        WriteEnd()
        If level < _minimumLevel Then Return
        ' The block is held until WriteEnd, the next record or Close.
        _pending.Append(Record(level, title, detail))

    End Sub

    '----------------------------------------------------
    '   記録に詳細行を足す
    '----------------------------------------------------
    Public Sub WriteDetail(ByVal text As String)

        ' Called without an open block, for example after Write filtered its record, this opens
        ' one headed by a bare stamp line. The details are still written.
        If _pending.Length = 0 Then
            _pending.Append(Stamp() & InfoMark)
        End If
        _pending.Append(vbCrLf & DetailIndent & Indent(text))

    End Sub

    '----------------------------------------------------
    '   始めた記録を書く
    '----------------------------------------------------
    Public Sub WriteEnd()

        If _pending.Length = 0 Then Return
        Output(_pending.ToString)
        ' Setting Length to 0 empties the builder for the next block without creating a new one.
        _pending.Length = 0

    End Sub

#End Region

    '----------------------------------------------------
    '   エラーがあれば、ログファイルを開く（シェル）
    '   mode マイナス=エラーがある時だけ  それ以外=いつも   logPath ""=このログ
    '----------------------------------------------------
    Public Sub ShowErrors(Optional ByVal mode As Integer = -1, Optional ByVal logPath As String = "")

        WriteEnd()
        ' A mode of zero or more opens the log even when no error was counted.
        If mode < 0 AndAlso _errorCount = 0 Then Return
        If logPath.Trim = "" Then logPath = _logPath
        ' When Output skipped a blank log path, no file exists and nothing opens.
        If Not IO.File.Exists(logPath) Then Return
        Try
            Process.Start("EXPLORER.EXE", """" & logPath & """")
        Catch ex As Exception
        End Try

    End Sub

#Region "Private"

    Private Function Stamp() As String

        ' The marker follows the stamp's space directly. The level mark then comes right after it,
        ' so a marker such as "*" shifts the whole line.
        Return DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & _marker

    End Function

    Private Function Record(ByVal level As Integer, ByVal title As String, ByVal detail As String) As String

        Dim mark As String = InfoMark

        If level >= 2 Then
            mark = ErrorMark
            ' Counting happens while the text is built. A level-2 record from Write is counted
            ' before it is flushed, and also when it is never flushed.
            _errorCount += 1
        ElseIf level = 1 Then
            mark = WarningMark
        End If
        Return Stamp() & mark & " " & TitleText(title, detail)

    End Function

    Private Function DetailText(ByVal detail As String) As String

        ' A detail that is Nothing or only whitespace adds no second line.
        If detail Is Nothing OrElse detail.Trim = "" Then Return ""
        Return vbCrLf & DetailIndent & Indent(detail)

    End Function

    ''' <summary>A record without a title shows its detail on the first line.</summary>
    Private Function TitleText(ByVal title As String, ByVal detail As String) As String

        If title Is Nothing OrElse title.Trim = "" Then Return Indent(detail)
        Return Indent(title) & DetailText(detail)

    End Function

    ''' <summary>Continuation lines of a multi-line text are indented under the first.</summary>
    Private Function Indent(ByVal text As String) As String

        If text Is Nothing Then Return ""
        ' CRLF and lone CR are first turned into LF, so each break becomes exactly one CRLF. For
        ' example, "a" CRLF "b" becomes "a", CRLF, the 20-space indent, then "b", rather than two
        ' breaks.
        Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf & DetailIndent)

    End Function

    Private Sub Output(ByVal text As String)

        ' With a blank path every write is silently dropped, while the error count still grows.
        If _logPath.Trim = "" Then Return
        ' Each record or block goes out in one AppendText call, so a block's lines reach the file
        ' together.
        Call _fileTool.AppendText(_logPath, text, True, "shift_jis")

    End Sub

#End Region

End Class
