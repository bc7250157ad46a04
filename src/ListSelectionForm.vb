''' <summary>
''' Modal dialog that shows the rows of a CSV file in a read-only grid and returns the cell values
''' of one chosen row. ShowSelection stores its arguments in public fields, opens the dialog, and
''' after it closes hands back SelectedValues and returns Result. On Load, Sync.RetGrid is called
''' with the section name and size, then Loader.PopulateGrid fills ResultGrid from SourcePath and
''' the row and column fields. Sync.SetGrid is called again on closing. Enter, a double click on a
''' row, or the confirm button copy every column of that row and set Result to 1, while cancel sets
''' it to 0.
''' </summary>
Public Class ListSelectionForm

#Region "　フィールド"

  '定数
  Public Const StateIdle As Integer = 0
  Public Const StateBusy As Integer = 1
  Public Const StateDone As Integer = 2

  ''' <summary>一覧選択CSVのファイルパス（フルパス）</summary>
  Public SourcePath As String

  ''' <summary>
  ''' These arrays and StartRow, StepSize and SortMode are passed unchanged to PopulateGrid on Load,
  ''' so they must be set before ShowSelection.
  ''' </summary>
  Public RowIndexes As Integer() = {}
  ''' <summary>一覧選択CSVのデータヘッダ（見出し・項目名）</summary>
  Public HeaderNames As String() = {}
  Public ColumnTypes As String() = {}

  Public StartRow As Integer = 0
  Public StepSize As Integer = 1
  Public SortMode As Integer = 0
  ''' <summary>
  ''' ShowSelection sets this from reload_Auto, and within this form only FormReCenter reads it.
  ''' </summary>
  Public DefaultRowIndex As Integer = 0

  ''' <summary>キャプション</summary>
  Public Title As String = "一覧選択"

  ''' <summary>フォームサイズ</summary>
  Public DialogWidth As Integer = 400
  ''' <summary>フォームサイズ</summary>
  Public DialogHeight As Integer = 300

  ''' <summary>終了状態（戻り値）</summary>
  Public Result As Integer = 0

  ''' <summary>戻り値：選択した行の値　配列番号=(列順 - 1)</summary>
  Public SelectedValues() As Object = {}

  'ローカル
  Const Const_With As Integer = 300
  ''' <summary>
  ''' This is the minimum client height, and Const_With is the minimum width, both enforced by the
  ''' Resize handler.
  ''' </summary>
  Const Const_Height As Integer = 200

  ''' <summary>アセンブリ名（デフォルトのフォルダ名に使用する）</summary>
  Public AssemblyName As String = My.Application.Info.AssemblyName
  'ローカル-------------------------------------------------------------------
  ''' <summary>フォーム設定用のセクション名</summary>
  Const p_Section As String = "_SelDispCSV"
  '共通クラス
  Protected Progress As BackupSettings = New BackupSettings
  Protected Loader As GridPopulator = New GridPopulator

#End Region

#Region "　サブルーチン：Main"

  ''' <summary>表示・選択する</summary>
  ''' <param name="FILEPATH_FullName">一覧選択CSVのファイルパス（フルパス）</param>
  ''' <returns>終了状態（戻り値）</returns>
  Public Function ShowSelection(ByVal FILEPATH_FullName As String _
                            , Optional ByRef ret_Value() As Object = Nothing _
                            , Optional ByVal reload_Auto As Integer = 0 _
                            , Optional ByVal caption As String = "" _
                            , Optional ByVal PosX As Integer = 0 _
                            , Optional ByVal PosY As Integer = 0) As Integer
    'オプション項目
    SourcePath = FILEPATH_FullName
    DefaultRowIndex = reload_Auto
    Title = caption
    ' A requested size replaces the default only when it is larger than 400 by 300. For example,
    ' PosX 350 leaves DialogWidth at 400.
    If PosX > 400 Then DialogWidth = PosX
    If PosY > 300 Then DialogHeight = PosY
    '確定ボタンを押さない場合（戻り値が不要な場合）は、確定ボタンを無効とする
    If (ret_Value Is Nothing) Then
      ' Enter and a double click still confirm a row and set Result to 1 while this button is
      ' disabled.
      ConfirmButton.Enabled = False 'False:無効[Disable]、True:有効[Enable]
    End If
    'ダイアログを表示
    Me.ShowDialog()
    '終了状態（戻り値）を返す
    ret_Value = SelectedValues
    ' Result is 1 only after a row is confirmed. Otherwise it keeps its earlier value, which is 0
    ' on a new form.
    ShowSelection = Result
  End Function

#End Region

#Region "　イベント：フォーム"

  ''' <summary>読み込み時</summary>
  Private Sub ListSelectionForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

    'キャプション
    If Title.Trim <> "" Then
      Me.Text = Title
    End If

    '画面設定・読込
    'グリッドの幅も読み込む
    Dim ret As Long
    ' The requested DialogWidth and DialogHeight are passed here together with the assembly name
    ' and section, which SetGrid uses again on closing.
    Sync.RetGrid(Me, AssemblyName, p_Section _
                          , DialogWidth, DialogHeight, 0, 0)

    StatusLabel.Text = ""

    'DataGridViewを読み込み
    ret = Loader.PopulateGrid(ResultGrid, RowIndexes, HeaderNames, ColumnTypes, SourcePath _
                          , StartRow, StepSize, SortMode, StatusLabel, 9)

    ' This runs after loading, so the grid is view-only whatever PopulateGrid set.
    ResultGrid.ReadOnly = True
    ResultGrid.AllowUserToDeleteRows = False

  End Sub

  ''' <summary>終了時</summary>
  Private Sub ListSelectionForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    '画面設定・登録
    'グリッドの幅も登録
    Sync.SetGrid(Me, AssemblyName, p_Section)

  End Sub

  ''' <summary>フォームを中央に表示</summary>
  Private Sub FormReCenter()
    Progress.CenterForm(Me, DefaultRowIndex)
  End Sub

  ''' <summary>リサイズ時</summary>
  Private Sub ListSelectionForm_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize

    'フォームのClientSizeを取得
    Dim cliRect As Size = Me.ClientSize
    Dim btn幅 As Integer = 0

    '最小サイズフォームより、小さくならないよう、サイズを再設定する
    If cliRect.Width < Const_With Then cliRect.Width = Const_With
    If cliRect.Height < Const_Height Then cliRect.Height = Const_Height

    ' When the form is too small it is set from the clamped client size. For example, client width
    ' 280 is clamped to 300, and a form narrower than 300 becomes 310.
    If Me.Width < Const_With Then Me.Width = cliRect.Width + 10
    If Me.Height < Const_Height Then Me.Height = cliRect.Height + 35

    'ステータスバー
    StatusLabel.Left = 3
    StatusLabel.Top = cliRect.Height - StatusLabel.Height - 3
    StatusLabel.Width = cliRect.Width - 6

    'ボタン
    ConfirmButton.Top = StatusLabel.Top - ConfirmButton.Height - 3
    FilterButton.Top = ConfirmButton.Top
    CancelButton.Top = ConfirmButton.Top
    ' The three buttons share the width left after four 3-pixel gaps. For example, client width
    ' 400 gives CInt(388 / 3) = 129 each, placed at Left 3, 135 and 267.
    btn幅 = CInt((cliRect.Width - 12) / 3)
    ConfirmButton.Width = btn幅
    FilterButton.Width = ConfirmButton.Width
    CancelButton.Width = ConfirmButton.Width
    ConfirmButton.Left = 3
    FilterButton.Left = ConfirmButton.Left + btn幅 + 3
    CancelButton.Left = FilterButton.Left + btn幅 + 3

    ResultGrid.Top = 3
    ResultGrid.Left = 3
    ResultGrid.Width = cliRect.Width - 6
    ' The grid reaches down to 3 pixels above the buttons.
    ResultGrid.Height = ConfirmButton.Top - 6

    System.Windows.Forms.Application.DoEvents()
  End Sub

#End Region

#Region "　イベント：ボタン"

  ''' <summary>絞込：ボタンクリック</summary>
  Private Sub btn絞込_Click(sender As Object, e As System.EventArgs) Handles FilterButton.Click
    btn絞込_Click()
  End Sub

  ''' <summary>絞込実行</summary>
  Private Sub btn絞込_Click()

    Dim i As Integer = 0

    '絞込ボタンがonの時
    If (Me.FilterButton.Enabled = False) Then Exit Sub

    'データグリッドビューの行を全て表示する
    For i = 0 To ResultGrid.Rows.Count - 1
      ResultGrid.Rows(i).Visible = True
    Next i
    ResultGrid.Refresh()

  End Sub

  ''' <summary>中止：ボタンクリック</summary>
  Private Sub btn中止_Click(sender As Object, e As System.EventArgs) Handles CancelButton.Click

    ' Result 0 tells ShowSelection that nothing was chosen.
    Result = 0
    '閉じる
    Me.Close()

  End Sub

#End Region

#Region "　イベント：DataGridView（新規表示・閲覧・検索）"

  ''' <summary>KeyDown</summary>
  Private Sub dgv_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ResultGrid.KeyDown
    'Enterキーの時
    If e.KeyData = Keys.Enter Then
      e.Handled = True

      ' With no current cell, nothing is returned and the dialog stays open.
      If Me.ResultGrid.CurrentCell Is Nothing Then Exit Sub
      Dim Rowid As Integer = Me.ResultGrid.CurrentCell.RowIndex
      btn確定Click(Rowid)

    End If

  End Sub

  ''' <summary>CellDoubleClick</summary>
  Private Sub dgv_CellDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ResultGrid.CellDoubleClick

    'ダブルクリックした時
    If e.RowIndex <> -1 Then
      btn確定Click(e.RowIndex)
    End If

  End Sub

  ''' <summary>確定：ボタンクリック</summary>
  Private Sub btn確定_Click(sender As Object, e As System.EventArgs) Handles ConfirmButton.Click
    ' Any exception, such as CurrentCell being Nothing, is swallowed and the dialog stays open.
    Try

      Dim Rowid As Integer = Me.ResultGrid.CurrentCell.RowIndex

      btn確定Click(Rowid)
    Catch ex As Exception

    End Try
  End Sub

  Private Sub btn確定Click(ByVal Rowid As Integer)
    ' SelectedValues is rebuilt with one entry per column in column order, so index i holds column
    ' i. For example, 3 columns give indexes 0 to 2.
    ReDim SelectedValues(0)

    Dim i As Integer = 0

    For i = 0 To ResultGrid.Columns.Count - 1
      ReDim Preserve SelectedValues(i)
      SelectedValues(i) = ResultGrid.Item(i, Rowid).Value
    Next i
    ' Result 1 marks a confirmed row, which ShowSelection returns together with SelectedValues.
    Result = 1

    '閉じる
    Me.Close()

  End Sub

#End Region

End Class
