Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' SQL の結果をエクセルのファイルに出力する。
''' </summary>
Public Class ConnectionManager

    '-----------------------------------------------------------
    ' 検索結果のエクセル出力
    '   sql   : 見出しの表示指定（__C 等）は、列の書式・非表示になる
    '   lot   : 指定があれば、lot 列がその値の行だけ出力する（"" は全行）
    '   戻り値: 出力した行数、負の値 = エラー
    '-----------------------------------------------------------
    Public Function Excel出力_Log_検索結果(ByVal conn As OdbcConnection, ByVal sql As String, ByVal fileName As String, Optional ByVal lot As String = "", Optional ByVal label As Label = Nothing) As Integer
        Dim table As DataTable = Nothing
        Dim count As Integer

        BackupSettings.SetLabelText(label, "出力中  " & fileName)
        ' DBデータセット取得 fills table through its ByRef argument. A negative count is an error and is
        ' returned unchanged.
        count = New GridLoader().DBデータセット取得(conn, sql, table)
        If count < 0 Then Return count
        Dim rows As IEnumerable(Of DataRow) = table.Rows.Cast(Of DataRow)
        ' The filter applies only when lot is not blank and the result has a "lot" column. A
        ' DBNull lot compares as "", and both sides are trimmed before the comparison.
        If Trim(lot) <> "" AndAlso table.Columns.Contains("lot") Then rows = rows.Where(Function(r) CStr(If(IsDBNull(r("lot")), "", r("lot"))).Trim = lot.Trim)
        ' Column names are passed on as they come from the query, with any display markers still
        ' attached, and the row count comes back from the writer.
        Return GridLoader.WriteExcelFile(fileName, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray, rows.Select(Function(r) r.ItemArray))
    End Function

End Class
