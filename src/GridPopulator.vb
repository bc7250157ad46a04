Imports System.Globalization
Imports System.IO

''' <summary>
''' 一覧（CSV テキスト、または DB の行）を DataGridView に表示する。
''' 見出しの末尾の表示指定：
'''   __S 文字（左寄せ）  __s 文字（非表示）  __L 整数（右寄せ）  __C 数値（右寄せ、#,##0）  __D 日付（中央）
'''   続けて _n を付けると、列幅を n 文字分とする。例） Dir__L_3 , 種__S_2
''' </summary>
Public Class GridPopulator

    '-----------------------------------------------------------
    ' 一覧表示（CSV）
    '   widths()  : 列幅（ピクセル）。指定があれば優先する
    '   headers() : 見出し。指定があれば CSV の見出しより優先する
    '   formats() : 表示指定（"S","s","L","C","D"）。指定があれば見出しの指定より優先する
    '   csvText   : 1行目が見出しの CSV テキスト（ファイルのパスでもよい）
    '   startRow  : 読み飛ばすデータ行数
    '   rowStep   : 何行毎に表示するか（1=全行）
    '   sortColumn: 並べ替える列（1～。0=CSV の順、負の値=降順）
    '   戻り値    : 表示した行数
    '-----------------------------------------------------------
    Public Function PopulateGrid(ByVal grid As DataGridView, ByVal widths() As Integer, ByVal headers() As String, ByVal formats() As String, ByVal csvText As String,
                                 Optional ByVal startRow As Integer = 0, Optional ByVal rowStep As Integer = 1, Optional ByVal sortColumn As Integer = 0,
                                 Optional ByVal label As Label = Nothing, Optional ByVal fontSize As Single = 9) As Integer
        ' Blank lines are already removed, so startRow and rowStep below count only non-blank
        ' lines.
        Dim lines As List(Of String) = ReadLines(csvText)
        Dim rows As New List(Of Object())
        Dim i, count As Integer

        If fontSize > 0 Then grid.Font = New Font(grid.Font.FontFamily, fontSize)
        ' With no lines at all the grid is still rebuilt, now with no columns, and 0 is reported.
        If lines.Count = 0 Then
            count = ShowRows(grid, New String() {}, rows)
            ShowCount(label, count)
            Return count
        End If
        For i = 1 + Math.Max(startRow, 0) To lines.Count - 1 Step Math.Max(rowStep, 1)
            ' Fields are split at every comma. ShowRows pads a row with fewer fields than the
            ' header with empty cells and cuts off the extra fields of a longer row.
            rows.Add(lines(i).Split(","c))
        Next
        ' formats is passed on as kinds, so a non-blank entry overrides the suffix written in the
        ' CSV header for that column.
        count = ShowRows(grid, lines(0).Split(","c), rows, formats)

        For i = 0 To grid.Columns.Count - 1
            ' Header overrides are applied after ShowRows, so column.Name keeps the CSV header
            ' without its suffix and only the displayed text changes.
            If headers IsNot Nothing AndAlso i < headers.Length AndAlso Trim(headers(i)) <> "" Then grid.Columns(i).HeaderText = headers(i)
            If widths IsNot Nothing AndAlso i < widths.Length AndAlso widths(i) > 0 Then grid.Columns(i).Width = widths(i)
        Next
        ' sortColumn is 1-based and its sign gives the direction: -2 sorts the second column
        ' descending, and a value beyond the column count is ignored. Parsed L and C cells hold
        ' Decimal values from CellValue.
        If sortColumn <> 0 AndAlso Math.Abs(sortColumn) <= grid.Columns.Count Then
            grid.Sort(grid.Columns(Math.Abs(sortColumn) - 1), If(sortColumn > 0, ComponentModel.ListSortDirection.Ascending, ComponentModel.ListSortDirection.Descending))
        End If
        ShowCount(label, count)
        Return count
    End Function

    '-----------------------------------------------------------
    ' 一覧表示（CSV）
    '   headerLine: 見出しの行（1～。0=見出し無し、列名は 1,2,3...）
    '   firstRow  : 見出しの次から数えた、最初に表示する行（1～）
    '   rowStep   : 何行毎に表示するか（1=全行）
    '   戻り値    : 表示した行数
    '-----------------------------------------------------------
    Public Function egrDataGridViewSet(ByVal grid As DataGridView, ByVal csvText As String, Optional ByVal headerLine As Integer = 1, Optional ByVal firstRow As Integer = 1,
                                       Optional ByVal rowStep As Integer = 1, Optional ByVal label As Label = Nothing) As Integer
        Dim lines As List(Of String) = ReadLines(csvText)
        Dim rows As New List(Of Object())
        Dim names() As String = New String() {}
        Dim i, count As Integer

        ' If headerLine points past the text, names stays empty, and the numbering below needs
        ' headerLine 0 or less, so the grid ends up with no columns.
        If headerLine > 0 AndAlso headerLine <= lines.Count Then
            names = lines(headerLine - 1).Split(","c)
        End If
        ' The start index is headerLine plus firstRow minus 1, counted from zero: headerLine 1
        ' with firstRow 1 gives index 1, the line after the header, and headerLine 0 with firstRow
        ' 1 gives index 0.
        For i = Math.Max(headerLine, 0) + Math.Max(firstRow, 1) - 1 To lines.Count - 1 Step Math.Max(rowStep, 1)
            rows.Add(lines(i).Split(","c))
        Next
        If headerLine <= 0 AndAlso rows.Count > 0 Then
            ' Columns are numbered from the field count of the first shown row; three fields give
            ' the names 1, 2 and 3.
            names = Enumerable.Range(1, rows(0).Length).Select(Function(n) n.ToString).ToArray
        End If
        count = ShowRows(grid, names, rows)
        ShowCount(label, count)
        Return count
    End Function

    '-----------------------------------------------------------
    ' 列の設定：表示した順（親・フォルダ・ファイル）を保つため、見出しのクリックでは並べ替えない
    '-----------------------------------------------------------
    Public Sub egvDataGridViewColumnSetting(ByVal grid As DataGridView)
        For Each column As DataGridViewColumn In grid.Columns
            ' Only the columns that exist now are changed; ShowRows recreates the columns, so this
            ' must run again after each repopulation.
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub

    '-----------------------------------------------------------
    ' 見出しから表示指定を取り出す。例） "Dir__L_3" → "Dir"（kind="L", width=3）
    '-----------------------------------------------------------
    Friend Shared Function ParseHeader(ByVal name As String, ByRef kind As String, ByRef width As Integer) As String
        Dim position As Integer
        Dim parts() As String
        kind = ""
        width = 0
        name = Trim(name)
        ' The last "__" is used, so "a__b__L" splits at the second one.
        position = name.LastIndexOf("__")
        ' Position 0 means the name starts with "__"; such a name, like one with no "__" at all,
        ' is returned unchanged with no kind.
        If position <= 0 Then Return name
        parts = name.Substring(position + 2).Split("_"c)
        ' An unknown code after "__" makes the whole name, suffix included, the header text.
        If Array.IndexOf(New String() {"S", "s", "L", "C", "D"}, parts(0)) < 0 Then Return name
        kind = parts(0)
        ' Val reads the leading digits, so "Dir__L_3" gives kind L and width 3, while a
        ' non-numeric width gives 0 and leaves the column width alone.
        If parts.Length > 1 Then width = CInt(Val(parts(1)))
        Return name.Substring(0, position)
    End Function

    '-----------------------------------------------------------
    ' 列を作り直して、行を表示する（表示指定に従う）。戻り値：行数
    '-----------------------------------------------------------
    Friend Shared Function ShowRows(ByVal grid As DataGridView, ByVal names() As String, ByVal rows As List(Of Object()), Optional ByVal kinds() As String = Nothing) As Integer
        Dim kindOf(names.Length - 1) As String
        Dim c, width As Integer

        ' The data source is dropped first because the rows of a bound grid cannot be cleared
        ' directly.
        grid.DataSource = Nothing
        grid.Rows.Clear()
        grid.Columns.Clear()
        ' With the placeholder row off, every row in the grid is a data row.
        grid.AllowUserToAddRows = False

        For c = 0 To names.Length - 1
            Dim column As New DataGridViewTextBoxColumn
            ' ParseHeader resets kind and width on each call, so a value from the previous column
            ' never carries over.
            column.HeaderText = ParseHeader(names(c), kindOf(c), width)
            column.Name = column.HeaderText
            ' A non-blank kinds entry replaces the kind from the header suffix; the suffix has
            ' already been stripped from the header text either way.
            If kinds IsNot Nothing AndAlso c < kinds.Length AndAlso Trim(kinds(c)) <> "" Then kindOf(c) = Trim(kinds(c))
            Select Case kindOf(c)
                Case "s"
                    column.Visible = False
                Case "L"
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "C"
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    column.DefaultCellStyle.Format = "#,##0"
                Case "D"
                    column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End Select
            ' A width of n characters is measured as 2n zeros plus 8 pixels of padding; width 3
            ' measures "000000" in the current grid font.
            If width > 0 Then column.Width = TextRenderer.MeasureText(New String("0"c, width * 2), grid.Font).Width + 8
            grid.Columns.Add(column)
        Next

        For Each row As Object() In rows
            Dim values(names.Length - 1) As Object
            ' Only as many fields as there are columns are copied; missing trailing fields stay
            ' Nothing.
            For c = 0 To Math.Min(row.Length, names.Length) - 1
                values(c) = CellValue(row(c), kindOf(c))
            Next
            grid.Rows.Add(values)
        Next
        Return rows.Count
    End Function

    ' 数値の列（L,C）は数値にする。空欄は Nothing、数値でない文字はそのまま。
    Private Shared Function CellValue(ByVal value As Object, ByVal kind As String) As Object
        Dim number As Decimal
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        ' Non-string values from a DataTable keep their own type and skip the kind-based
        ' conversion.
        If TypeOf value IsNot String Then Return value
        value = CStr(value).Trim
        If kind = "L" OrElse kind = "C" Then
            If value = "" Then Return Nothing
            ' NumberStyles.Number with the invariant culture accepts a sign and comma grouping, so
            ' "1,234" becomes 1234 and "12.5" becomes 12.5; text that fails to parse stays as
            ' trimmed text.
            If Decimal.TryParse(CStr(value), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Return number
        End If
        Return value
    End Function

    ' CSV の行（空行は除く）。一行のテキストが既存のファイルを指す時は、そのファイルを読む。
    Private Shared Function ReadLines(ByVal csvText As String) As List(Of String)
        csvText = If(csvText, "")
        ' Only a single non-blank line that names an existing file is read as a file; anything
        ' else is treated as the CSV text itself.
        If csvText.IndexOfAny(New Char() {ChrW(10), ChrW(13)}) < 0 AndAlso csvText.Trim <> "" AndAlso File.Exists(csvText.Trim) Then
            csvText = File.ReadAllText(csvText.Trim)
        End If
        ' CRLF and lone CR are turned into LF before splitting, and lines containing only spaces
        ' are dropped.
        Return csvText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10)).Where(Function(s) s.Trim <> "").ToList
    End Function

    Friend Shared Sub ShowCount(ByVal label As Label, ByVal count As Integer)
        BackupSettings.SetLabelText(label, "件数=" & count)
    End Sub

End Class
