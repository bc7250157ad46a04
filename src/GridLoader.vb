Imports System.Data.Odbc

''' <summary>
''' SQL の結果を DataTable・DataGridView に読み込む。表示中の一覧をエクセルのファイルに出力する。
''' </summary>
Public Class GridLoader

    '-----------------------------------------------------------
    ' データセット取得
    '   戻り値： 行数、負の値 = エラー（画面に表示する）
    '-----------------------------------------------------------
    Public Function DBデータセット取得(ByVal conn As OdbcConnection, ByVal sql As String, ByRef table As DataTable) As Integer
        ' A fresh table is assigned before the query, so the caller gets an empty DataTable rather
        ' than Nothing even when Fill fails and -1 is returned.
        table = New DataTable
        Try
            Using adapter As New OdbcDataAdapter(sql, conn)
                adapter.Fill(table)
            End Using
            ' 日本語の列名は、ドライバが長さを多めに返し、NUL 文字の後ろに余分な文字が付くので除く
            For Each column As DataColumn In table.Columns
                ' Keeps only the text before the first NUL character: "名前" followed by NUL and
                ' "xx" becomes "名前", and a name with no NUL stays as it is.
                column.ColumnName = column.ColumnName.Split(ChrW(0))(0)
            Next
            ' A query that returns no rows gives 0, which counts as success; only a negative value
            ' means an error.
            Return table.Rows.Count
        Catch ex As Exception
            ' The SQL text goes into the message so the statement that failed can be seen on
            ' screen.
            MessageBox.Show("データの取得に失敗しました。 on GridLoader.DBデータセット取得" & vbCrLf & vbCrLf & sql & vbCrLf & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function

    '-----------------------------------------------------------
    ' SQL の結果を一覧表示する（列は作り直す。見出しの表示指定 __C 等に従う）
    '   readOnlyColumns : 結果の列を読取専用とする（後から足す列は対象外）
    '   statusLabel, countLabel : 状態、件数の表示先（Nothing は表示しない）
    '   fontSize        : 文字の大きさ（0 はそのまま）
    '   autoSize        : 列幅を内容に合わせる
    '   戻り値          : 行数、負の値 = エラー
    '-----------------------------------------------------------
    Public Function callDB(ByVal conn As OdbcConnection, ByVal sql As String, ByVal grid As DataGridView, Optional ByVal readOnlyColumns As Boolean = True,
                           Optional ByVal statusLabel As Label = Nothing, Optional ByVal countLabel As Label = Nothing,
                           Optional ByVal fontSize As Single = 9, Optional ByVal autoSize As Boolean = True) As Integer
        Dim table As DataTable = Nothing
        Dim count As Integer

        BackupSettings.SetLabelText(statusLabel, "データ取得中")
        count = DBデータセット取得(conn, sql, table)
        ' On failure the grid is left as it was and the negative value is passed back.
        If count < 0 Then Return count

        ' The font is set before ShowRows because ShowRows measures the widths for suffixes such
        ' as __L_3 in grid.Font.
        If fontSize > 0 Then grid.Font = New Font(grid.Font.FontFamily, fontSize)
        ' The table is copied into header names and ItemArray rows instead of being bound, so the
        ' grid stays unbound and HelpForm filtering uses its row-hiding branch.
        count = GridPopulator.ShowRows(grid, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray,
                                       table.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray).ToList)
        For Each column As DataGridViewColumn In grid.Columns
            ' This reaches only the columns ShowRows just created; columns the caller adds later
            ' keep their own setting.
            column.ReadOnly = readOnlyColumns
        Next
        If autoSize Then grid.AutoResizeColumns()
        BackupSettings.SetLabelText(statusLabel, "")
        GridPopulator.ShowCount(countLabel, count)
        Return count
    End Function

    '-----------------------------------------------------------
    ' 表示中の一覧をエクセルのファイルに出力する
    '   withHeader  : 見出しを出力する
    '   selectedOnly: 選択中の行だけ出力する
    '   visibleOnly : 表示中の行・列だけ出力する（絞込の結果）
    '   戻り値      : 出力した行数、負の値 = エラー
    '-----------------------------------------------------------
    Public Function Excel出力_ログ情報_全件(ByVal grid As DataGridView, ByVal fileName As String, Optional ByVal label As Label = Nothing,
                                          Optional ByVal withHeader As Boolean = True, Optional ByVal selectedOnly As Boolean = False, Optional ByVal visibleOnly As Boolean = True) As Integer
        Dim columns As List(Of DataGridViewColumn)
        Dim rows As New List(Of Object())

        ' When visibleOnly is False, the Or lets hidden columns through too. Ordering by
        ' DisplayIndex makes the file follow the on-screen column order rather than the order the
        ' columns were created.
        columns = grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible Or Not visibleOnly).OrderBy(Function(c) c.DisplayIndex).ToList
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then Continue For
            ' Rows hidden by the HelpForm filter are skipped here, so the file matches the
            ' filtered view.
            If visibleOnly And Not row.Visible Then Continue For
            If selectedOnly And Not row.Selected Then Continue For
            ' Cells are read by each column's Index, so every array lines up with the header list
            ' ordered by DisplayIndex.
            rows.Add(columns.Select(Function(c) row.Cells(c.Index).Value).ToArray)
        Next
        BackupSettings.SetLabelText(label, "出力中  " & fileName)
        ' With withHeader False the names argument is Nothing; the row count comes back from
        ' WriteExcelFile.
        Return WriteExcelFile(fileName, If(withHeader, columns.Select(Function(c) c.HeaderText).ToArray, Nothing), rows)
    End Function

    '-----------------------------------------------------------
    ' 見出しと行をエクセルのファイルに書く（ConnectionManager も使う）
    '   戻り値      : 出力した行数、負の値 = エラー（画面に表示する）
    '-----------------------------------------------------------
    Friend Shared Function WriteExcelFile(ByVal fileName As String, ByVal names() As String, ByVal rows As IEnumerable(Of Object())) As Integer
        Try
            ' Any exception while writing is caught here, shown with the file name and turned into
            ' -1, so a caller only has to test for a negative result.
            Return ExcelConverter.WriteSheet(fileName, names, rows.ToList)
        Catch ex As Exception
            MessageBox.Show("エクセルファイルの出力に失敗しました。" & vbCrLf & vbCrLf & fileName & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function

End Class
