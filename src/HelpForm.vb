Imports System.Globalization

''' <summary>
''' DataGridView の補助（行数、絞込）。
''' </summary>
Public Class HelpForm

    '-----------------------------------------------------------
    ' 表示中の行数（新規行、非表示の行は数えない）
    '-----------------------------------------------------------
    Public Shared Function GetTotalGridRowsCount(ByVal grid As DataGridView) As Integer
        ' Rows hidden by the row-hiding filter below are left out, so the count reflects the
        ' current filter.
        Return grid.Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Visible AndAlso Not r.IsNewRow)
    End Function

    '-----------------------------------------------------------
    ' 汎用フィルタ：セルをクリックすると、その列が同じ値の行だけに絞り込む（重ねて絞り込める）。
    ' 見出しをクリックすると、絞込を解除する。
    '   label        : 絞込の内容の表示先（Nothing は表示しない）
    '   text         : 絞り込む値（"" はクリックしたセルの値）
    '   rightButton  : True = 右ボタンの時だけ絞り込む
    '   partialMatch : True = 値を含む行に絞り込む（部分一致）
    '   戻り値       : 絞込後の行数、負の値 = 絞り込まなかった
    '-----------------------------------------------------------
    Public Shared Function clsdataGridView_汎用_フィルタ(ByVal grid As DataGridView, ByVal e As DataGridViewCellMouseEventArgs, Optional ByVal label As Label = Nothing,
                                                      Optional ByVal text As String = "", Optional ByVal rightButton As Boolean = True, Optional ByVal partialMatch As Boolean = False) As Integer
        Dim view As DataView = Nothing
        Dim value As Object
        Dim column As DataGridViewColumn

        ' By default only a right click filters; any other button returns -1 without changing
        ' anything.
        If rightButton AndAlso e.Button <> MouseButtons.Right Then Return -1
        ' Clicks on the row-header column have index -1 and are ignored.
        If e.ColumnIndex < 0 Then Return -1
        If TypeOf grid.DataSource Is DataTable Then view = CType(grid.DataSource, DataTable).DefaultView
        ' A bound DataTable is filtered through its DefaultView; an unbound grid leaves view as
        ' Nothing and uses the row-hiding branch.
        If TypeOf grid.DataSource Is DataView Then view = CType(grid.DataSource, DataView)
        column = grid.Columns(e.ColumnIndex)

        If e.RowIndex < 0 Then
            ' 見出し：絞込の解除
            If view IsNot Nothing Then
                ' Clearing RowFilter removes every stacked condition at once.
                view.RowFilter = ""
            Else
                For Each row As DataGridViewRow In grid.Rows
                    row.Visible = True
                Next
            End If
            ShowFilter(label, "")
            Return GetTotalGridRowsCount(grid)
        End If

        ' A non-empty text argument is used in place of the clicked cell's value.
        value = If(text <> "", text, grid(e.ColumnIndex, e.RowIndex).Value)
        ' Unbound columns, such as those built by GridPopulator.ShowRows, have an empty
        ' DataPropertyName and fall through to the row-hiding branch.
        If view IsNot Nothing AndAlso column.DataPropertyName <> "" Then
            Dim expression As String = FilterExpression(column.DataPropertyName, value, partialMatch)
            ' Each new condition is ANDed onto the existing filter: "[a] = 1" followed by a click
            ' on b = x gives "([a] = 1) AND [b] = 'x'".
            view.RowFilter = If(view.RowFilter = "", expression, "(" & view.RowFilter & ") AND " & expression)
        Else
            ' The current cell is cleared first because a DataGridView will not hide the row that
            ' holds it.
            grid.CurrentCell = Nothing
            For Each row As DataGridViewRow In grid.Rows
                ' Only rows that are still visible are tested, so each click narrows the previous
                ' result instead of replacing it.
                If row.IsNewRow OrElse Not row.Visible Then Continue For
                row.Visible = Matches(row.Cells(e.ColumnIndex).Value, value, partialMatch)
            Next
        End If
        ' The label shows only the latest condition, not the whole stack.
        ShowFilter(label, column.HeaderText & "=" & CStr(If(value Is Nothing OrElse IsDBNull(value), "", value)))
        Return GetTotalGridRowsCount(grid)
    End Function

    ' DataView の絞込式（値は式の中で文字・数値として扱う）
    Private Shared Function FilterExpression(ByVal name As String, ByVal value As Object, ByVal partialMatch As Boolean) As String
        ' Backslash and closing bracket are escaped so that any column name fits inside the [ ]
        ' quoting of the expression.
        Dim field As String = "[" & name.Replace("\", "\\").Replace("]", "\]") & "]"
        If value Is Nothing OrElse IsDBNull(value) Then Return field & " IS NULL"
        If partialMatch Then
            Dim pattern As String = ""
            For Each ch As Char In CStr(value).Replace("'", "''")
                ' Each of *, %, [ and ] is wrapped in brackets so it matches itself: "50%" becomes
                ' "50[%]" inside '*...*'.
                pattern &= If("*%[]".IndexOf(ch) >= 0, "[" & ch & "]", ch.ToString)
            Next
            Return "CONVERT(" & field & ", 'System.String') LIKE '*" & pattern & "*'"
        End If
        If TypeOf value Is String OrElse TypeOf value Is Char Then Return field & " = '" & CStr(value).Replace("'", "''") & "'"
        If TypeOf value Is Boolean Then Return field & " = " & CStr(value)
        ' The invariant culture keeps a dot as the decimal separator, so 1234.5 is written as
        ' 1234.5 whatever the user's locale.
        If IsNumeric(value) Then Return field & " = " & Convert.ToString(value, CultureInfo.InvariantCulture)
        ' Any other type is compared as text: the column converted to String against the value's
        ' invariant-culture text.
        Return "CONVERT(" & field & ", 'System.String') = '" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function

    Private Shared Function Matches(ByVal cell As Object, ByVal value As Object, ByVal partialMatch As Boolean) As Boolean
        ' Nothing and DBNull both become empty text, so an empty clicked cell matches other empty
        ' cells.
        Dim cellText As String = If(cell Is Nothing OrElse IsDBNull(cell), "", Convert.ToString(cell, CultureInfo.InvariantCulture))
        Dim valueText As String = If(value Is Nothing OrElse IsDBNull(value), "", Convert.ToString(value, CultureInfo.InvariantCulture))
        ' Contains is ordinal and case-sensitive, and an empty value matches every row.
        If partialMatch Then Return cellText.Contains(valueText)
        Return cellText = valueText
    End Function

    Private Shared Sub ShowFilter(ByVal label As Label, ByVal text As String)
        BackupSettings.SetLabelText(label, If(text = "", "", "絞込  " & text))
    End Sub

End Class
