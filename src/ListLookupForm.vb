' Shows a modal, read-only grid filled from a SQL query and returns the cell values of the row the
' user picks. A caller either sets the public fields directly or calls ShowSelectionDialog, which
' stores its arguments in those fields before the dialog opens. On load, the saved window settings
' are restored, and the grid is filled by GridPopulator and then sized. Pressing Enter or
' double-clicking a row copies that row into SelectedValues, sets ReturnCode to ModeSingle and
' closes the form. Closing saves the window settings again, and the abort button hands closing to
' BackupSettings.
Partial Public Class ListLookupForm

    '　戻り値の定数
    Public Const ModeDefault As Integer = 0
    Public Const ModeSingle As Integer = 1
    Public Const ModeMulti As Integer = 2


    '　引数項目
    Public QueryText As String    'SQL文
    Public ColumnWidths As Integer() = {}
    Public ColumnHeaders() As String = {} '一覧の上で表示する項目名
    Public ColumnFormats() As String = {}
    Public StartRow As Integer = 0
    Public RowStep As Integer = 1
    Public FetchOffset As Integer = 0
    Public DisplayMode As Integer = 0
    Public Title As String = "一覧選択" '画面のタイトル表示の文字
    Public MinWidth As Integer = 400
    Public MinHeight As Integer = 300

    '　戻り値
    Public ReturnCode As Integer = 0
    ''' <summary>
    ''' Holds one element per grid column after a selection, and stays empty otherwise.
    ''' </summary>
    Public SelectedValues() As Object = {}   '戻り値配列

    Private Const CN_幅 As Integer = 300
    Private Const CN_高さ As Integer = 200

    '　画面制御
    Public ApplicationName As String = My.Application.Info.AssemblyName           'プログラム名
    ''' <summary>
    ''' The same name is passed to both the load and the save, so the form restores what it last
    ''' stored.
    ''' </summary>
    Private Const mst_CsvFlNm As String = "_SelDispCSV" 'CSV制御ファイル名
    Protected Presenter As New BackupSettings
    Protected Loader As New GridPopulator
    '-----------------------------------------------------------
    ' メソッド名  ： 初期処理
    '-----------------------------------------------------------
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        AddHandler AbortButton.Click, AddressOf CloseForm

    End Sub

    '************************************************************
    '  パブリックメソッド
    '*************************************************************
    '-----------------------------------------------------------
    ' DB一覧画面
    '-----------------------------------------------------------
    Public Function ShowSelectionDialog('一覧を表示する
        ByVal SQL As String,
        Optional ByRef Value() As Object = Nothing,
        Optional ByVal ButtonKbn As Integer = 0,
        Optional ByVal FormTitle As String = "",
        Optional ByVal Width As Integer = 0,
        Optional ByVal Height As Integer = 0
    ) As Integer
        ' Title is always overwritten, so the default empty FormTitle leaves the caption to the
        ' designer, because Load skips blank titles.
        QueryText = SQL
        DisplayMode = ButtonKbn
        Title = FormTitle

        ' Sizes only replace the minimum when they are larger. For example, Width 350 or the
        ' default 0 keeps 400, while 500 sets 500.
        If Width > 400 Then
            MinWidth = Width
        End If

        If Height > 300 Then
            MinHeight = Height
        End If

        ' ShowDialog blocks until the form closes, so by the next line rowsset has already filled
        ' SelectedValues and ReturnCode if a row was chosen.
        Me.ShowDialog()
        ' The ByRef argument receives the same array reference that SelectedValues holds.
        Value = SelectedValues
        Return ReturnCode

    End Function
    '-----------------------------------------------------------
    ' 画面ロード
    '-----------------------------------------------------------
    Private Sub Frm一覧参照_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Title.Trim <> "" Then
            Me.Text = Title
        End If

        'CSVの設定を読込む（最初に１回だけ行えばよい）
        StartupModule.Sync.LoadFormSettings(Me, ApplicationName, mst_CsvFlNm, Me.MinWidth, Me.MinHeight, 0, 0)
        Me.StatusLabel.Text = ""  '初期化
        ' The status label is cleared first, so it shows only what this fill reports.
        Loader.PopulateGrid(ResultGrid, ColumnWidths, ColumnHeaders, ColumnFormats, Me.QueryText, StartRow, RowStep, FetchOffset, StatusLabel, 9)

        Me.ResultGrid.Font = New Font(StartupModule.Ini.Settings.FontType, StartupModule.Ini.Settings.FontSize)

        ResultGrid.ReadOnly = True '読み取り専用とする
        ResultGrid.AllowUserToDeleteRows = False   'ユーザーによる行削除を無効化

        '最後にリサイズ設定する
        ResultGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        ' Columns are resized last, after the data and font are in place, so the widths fit the
        ' final content.
        ResultGrid.AutoResizeColumns()

    End Sub
    '=============================================================
    'サブルーチン群
    '=============================================================
    '-----------------------------------------------------------
    ' フォームの終了
    '-----------------------------------------------------------
    ''' <summary>
    ''' フォームの終了
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Frm一覧参照_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'CSV設定を格納する（最後一度だけでよい）
        StartupModule.Sync.SaveFormSettings(Me, ApplicationName, mst_CsvFlNm)
    End Sub

    Private Sub CloseForm()
        ' DisplayMode is passed on, so the abort behaviour depends on the mode the caller gave.
        Presenter.CloseForm(Me, DisplayMode)
    End Sub
    '-----------------------------------------------------------
    ' アクションイベントイベント
    '-----------------------------------------------------------
    ''' <summary>
    ''' アクションイベントイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ResultGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ResultGrid.KeyDown
        If e.KeyData = Keys.Enter Then
            ' Marking Enter as handled stops the grid's default move to the next row, so the
            ' current row is the one returned.
            e.Handled = True

            If ResultGrid.CurrentCell IsNot Nothing Then
                Dim idx As Integer = ResultGrid.CurrentCell.RowIndex
                rowsset(idx)
            End If
        End If

    End Sub

    Private Sub ResultGrid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ResultGrid.CellDoubleClick
        ' A RowIndex of -1 means the column header was double-clicked, and that is ignored.
        If e.RowIndex >= 0 Then
            rowsset(e.RowIndex)
        End If
    End Sub

    Private Sub rowsset(ByVal index As Integer)
        ' The array grows one slot per column. With three columns it ends with indices 0 to 2.
        ' With no columns it keeps a single Nothing element.
        ReDim SelectedValues(0)
        Dim i As Integer
        For i = 0 To ResultGrid.Columns.Count - 1
            ReDim Preserve SelectedValues(i)
            SelectedValues(i) = ResultGrid(i, index).Value
        Next
        ReturnCode = ModeSingle '選択されてた

        ' Close raises FormClosing, which saves the window settings before ShowDialog returns.
        Me.Close()

    End Sub
End Class
