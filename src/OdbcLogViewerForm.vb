''' <summary>
''' Shows transfer-log rows read over ODBC in a modal grid. The user can switch between the raw log
''' for the last n days and a per-lot summary grouped by server, work type and result. ShowLog
''' stores the caller's connection and options in public fields, shows the form modally, disposes it
''' and returns Result. Load restores the saved layout and period, then fills the grid once while
''' the mブーブー flag holds back the period combo's change handler. After that, period or display-type
''' changes rebuild the grid through 期間表示 or 代替表示, and export, cleanup and filtering act on what the
''' grid currently shows.
''' </summary>
Public Class OdbcLogViewerForm
    '☆      クラス変数宣言      '
    Public Const ModeIdle As Integer = 0
    Public Const ModeRunning As Integer = 1
    Public Const ModeDone As Integer = 2

    ''' <summary>
    ''' Set by ShowLog. When it is Nothing, both display routines skip the query and only restyle
    ''' the grid.
    ''' </summary>
    Public Connection As Odbc.OdbcConnection
    ''' <summary>
    ''' Receives the caller's SQL in ShowLog, but each 期間表示 call and the export handler overwrite it
    ''' with queries built from the period combo.
    ''' </summary>
    Public SqlText As String              '選択用SQLコマンド 
    ''' <summary>
    ''' Read only by 画面位置, together with FormWidth and FormHeight. Load does not use these fields;
    ''' it calls LoadFormSettings with its own size values.
    ''' </summary>
    Public PositionMode As Integer = 1    '画面位置Type
    ''' <summary>
    ''' ShowLog replaces this with its title argument. Load copies it to the caption only when it is
    ''' not blank, so the empty default leaves the designer caption in place.
    ''' </summary>
    Public Title As String = "一覧参照"    '作業画面Title 
    Public FormWidth As Integer = 400
    Public FormHeight As Integer = 300
    ''' <summary>
    ''' Combined with cstrテーブル名, this is the key under which LoadFormSettings and SaveFormSettings
    ''' read and write this form's layout.
    ''' </summary>
    Public AppName As String = My.Application.Info.AssemblyName

    Const cstrテーブル名 As String = "_一覧参照ODBC"

    ''' <summary>
    ''' ShowLog returns this after the dialog closes. Within this class, only the cancel button
    ''' assigns it, and it assigns 0.
    ''' </summary>
    Public Result As Integer = 0

    Const cintMinWidth As Integer = 300
    Const cintMinHeight As Integer = 200

    '＊----------------------------------------------------------------------------------------------------------＊
    '『  フラグ 』
    Dim mブーブー As Boolean = True
    '                                                                               '
    Dim m一覧表示_エクセル_Output As BackupSettings = New BackupSettings
    ''' <summary>
    ''' The helpers are reached by method, not by what their type names suggest. CenterForm and
    ''' OrderBy句_得る go through the first, Excelオープン through mエクセル_Input, Excel出力_Log_検索結果 through
    ''' the ConnectionManager, DBデータセット取得 and Excel出力_ログ情報_全件 through the GridLoader, and Excel出力_詳細
    ''' through the ExcelConverter.
    ''' </summary>
    Dim mエクセル_Input As FileCollector = New FileCollector
    Dim m一覧表示_Log_Output_Excel As ConnectionManager = New ConnectionManager
    Dim m一覧表示_DataSet_Select As GridLoader = New GridLoader
    Dim m一覧表示ODBC_エクセル_Output_詳細 As ExcelConverter = New ExcelConverter
    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   ShowLog
    '   機能:   ログ一覧画面をモーダル表示する 
    '   引数:   
    '           ByRef in_Cn As Odbc.OdbcConnection　   : IN  Connectionクラス 
    '           strSQL As String                       : IN  処理用SQL文 
    '           Optional inti_DispType As Integer = 1  : IN  一覧表示Type
    '           Optional instrタイトル As String = ""  : IN  処理名称
    '           Optional IntWidth As Integer = 400      : IN  クライアントエリア：幅 
    '           Optional Inthight As Integer = 300      : IN  クライアントエリア：高 
    '   戻り値: Integer    : 処理結果 
    '------------------------------------------------------------------------------------------------------------------------
    Public Function ShowLog(ByRef in_Cn As Odbc.OdbcConnection, _
                        ByVal strSQL As String, _
                      Optional ByVal inti_DispType As Integer = 1, _
                      Optional ByVal instrタイトル As String = "", _
                      Optional ByVal IntWidth As Integer = 400, _
                      Optional ByVal Inthight As Integer = 300) As Integer
        '========================================================================================
        If in_Cn.State = ConnectionState.Closed Then
            ' A closed connection ends the call before the form is shown and returns 0, the same
            ' value a cancel gives.
            MessageBox.Show("Cnがクローズ中です。" + vbCrLf + vbCrLf + _
                            "on    Frm一覧選択ODBC.表示選択", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If
        ' The arguments are kept in fields because the form's event handlers, not this method, use
        ' them once ShowDialog starts.
        Connection = in_Cn
        SqlText = strSQL
        PositionMode = inti_DispType
        '------------------------------------------------------------------------------------------------------------------------
        Title = instrタイトル
        '************************************************************************************************************************
        FormWidth = IntWidth
        FormHeight = Inthight
        ' ShowDialog blocks until the form closes, so FormClosing has already saved the settings
        ' when Dispose runs. After this call the instance cannot be shown again.
        Me.ShowDialog()
        Me.Dispose()
        Return Result
    End Function


    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   Form Load 
    '   機能:   Form LOAD
    '   引数:   
    '           sender                                 : in
    '           e                                      : in       
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub Frm一覧選択ODBC_Log_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strKey As String = ""
        '************************************************************************************************************************
        '== 画面タイトル設定 =====================================================================================
        If Title.Trim() <> "" Then
            Me.Text = Title
        End If
        Me.TopMost = True
        '== 画面位置設定 =====================================================================================
        StartupModule.Sync.LoadFormSettings(Me, AppName, cstrテーブル名, 380, 500, 0, 0)

        ' Setting Text can raise PeriodComboBox.SelectedIndexChanged, but mブーブー is still True, so
        ' that handler returns at once and the explicit call below does the only initial load. Val
        ' reads the leading number, so "7日" gives 7 and non-numeric text gives 0.
        PeriodComboBox.Text = StartupModule.Ini.Settings.LogDisplayPeriod.ToString()
        期間表示(CInt(Val(PeriodComboBox.Text)))
        ' From here on, period changes made by the user reload the grid through the change
        ' handler.
        mブーブー = False
        StatusLabel.Text = "凡例） 種：作業種別(送:送信 受:受信 削:削除 物:物理削除)" & _
                            "   結：結果(○:成功  Er:失敗  －:更新なし)"

    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   Form End 
    '   機能:   Form END
    '   引数:   
    '           sender                                 : in
    '           e                                      : in       
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub Frm一覧選択ODBC_Log_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        '********************************************************************************
        StartupModule.Sync.SaveFormSettings(Me, AppName, cstrテーブル名)
        '-------- 個別部 --------
        StartupModule.Ini.Settings.LogDisplayPeriod = CInt(Val(PeriodComboBox.Text))
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   画面位置 
    '   機能:   Form Location 
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub 画面位置()
        ' Places the form according to PositionMode through CenterForm, then applies the size
        ' stored by ShowLog.
        Call m一覧表示_エクセル_Output.CenterForm(Me, PositionMode)
        Me.Width = FormWidth
        Me.Height = FormHeight

    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   期間変化
    '   機能:   期間変更時に一覧を再表示する
    '   引数:   
    '           sender                                 : In         
    '           e                                      : In
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub cmb期間_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PeriodComboBox.SelectedIndexChanged
        '************************************************************************************************************************
        If mブーブー = True Then Return           ' 初期化中は非表示 
        ' Reached only after Load has finished, so the initial load is not repeated by the combo's
        ' own change event.
        Dim int表示結果 As Integer = 0
        PeriodComboBox.Refresh()

        ' The period is re-read from the combo text with Val, so typed text behaves the same as a
        ' chosen item.
        int表示結果 = 期間表示(CInt(Val(PeriodComboBox.Text)))

        ' The period goes to settings only when the query did not report failure (a negative
        ' value). FormClosing still saves the combo text on exit.
        If int表示結果 >= 0 Then
            StartupModule.Ini.Settings.LogDisplayPeriod = CInt(Val(PeriodComboBox.Text))
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   期間表示 
    '   機能:   過去n日以降のデータを一覧表示する  
    '   呼出:   
    '           inti      : IN   過去n日以降
    '           
    '------------------------------------------------------------------------------------------------------------------------
    Private Function 期間表示(ByVal inti As Integer) As Integer
        ' Rebuilds the log view for the last inti days. It returns DBデータセット取得's result, or 0 when
        ' there is no connection, and callers treat a negative value as failure.
        Dim dtb1 As DataTable = Nothing  'データテーブル
        Dim int結果 As Integer = 0
        '************************************************************************************************************************
        StatusLabel.Text = "データ表示中"
        ' Repaints the status before the query, which runs on the UI thread and blocks painting
        ' until it returns.
        StatusLabel.Refresh()

        ' If the combo was on the summary, this change raises cmbDispType_SelectedIndexChanged.
        ' That handler runs 期間表示 once more before this call continues and queries again.
        Me.DisplayTypeComboBox.SelectedIndex = ModeIdle
        ' Old columns are dropped so that a switch from the summary does not leave the summary's
        ' columns behind.
        LogGrid.Columns.Clear()

        If IsNothing(Connection) = False Then
            ' Layout is suspended while properties and data change, and resumed after the columns
            ' have been sized.
            Me.LogGrid.SuspendLayout()
            Me.LogGrid.AllowUserToAddRows = False           ' The Add row invalid 
            Me.LogGrid.RowHeadersVisible = True
            Me.LogGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Me.LogGrid.MultiSelect = False
            '== 背景色の設定 ==========================================================================================
            Me.LogGrid.AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue

            ' Automatic sizing stays off here; AutoResizeColumns below sizes the columns to their
            ' content once, after binding.
            Me.LogGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None ' 指定なしにしておきます
            ' The SQL given to ShowLog is replaced here by the plain period query, so the shown
            ' rows always follow inti.
            SqlText = TransferLogQueries.BuildLogSelectQueryPlain(inti)

            ' dtb1 is filled by reference. Only a non-negative result binds it to the grid, and
            ' the same value is returned to the caller.
            int結果 = m一覧表示_DataSet_Select.DBデータセット取得(Connection, SqlText, dtb1)
            '== データセット ==========================================================================================
            If int結果 >= 0 Then
                LogGrid.DataSource = dtb1
            End If
        End If
        '== データセット ==========================================================================================

        Me.LogGrid.ReadOnly = True
        Me.LogGrid.AllowUserToDeleteRows = False
        ' The font is read from the saved settings on every reload, so a change there appears on
        ' the next display. The size is converted to Single for the Font constructor.
        Me.LogGrid.Font = New Drawing.Font(StartupModule.Ini.Settings.FontType, CSng(StartupModule.Ini.Settings.FontSize))
        LogGrid.AutoResizeColumns()
        Me.LogGrid.ResumeLayout()
        Me.LogGrid.Refresh()
        StatusLabel.Text = "データ表示完了"
        StatusLabel.Refresh()
        Return int結果
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   表示種別変更 
    '   機能:   ログ表示と集計表示を切り替える 
    '   引数:   
    '           sender         : in
    '           e              : in          
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub cmbDispType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayTypeComboBox.SelectedIndexChanged
        ' Index 0 shows the log for the current period text, and any other index shows the
        ' summary. The returned value is not used further.
        Dim int結果 As Integer = 0
        '----------------------------------------------------------------------------------------
        If DisplayTypeComboBox.SelectedIndex = 0 Then
            Dim i期間 As Integer = CInt(Val(PeriodComboBox.Text))
            int結果 = 期間表示(i期間)    ' ログ情報
        Else
            int結果 = 代替表示() ' 集計表示
        End If
    End Sub


    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   送受信集計サブ 
    '   機能:   種類毎に行数を集計、一覧表示する 
    '------------------------------------------------------------------------------------------------------------------------
    Private Function 代替表示() As Integer
        ' Builds the summary view from the text-formatted summary SELECT. Unlike 期間表示, it unbinds
        ' the grid first and binds dtb1 whatever the query result was, then returns that result.
        Dim dtb1 As DataTable = Nothing    'データテーブル
        Dim Str作成SQL As String = ""
        Dim int結果 As Integer = 0
        '************************************************************************************************************************
        StatusLabel.Text = "データ表示中"
        StatusLabel.Refresh()

        ' The grid is unbound before its columns are cleared, so the summary table is bound to an
        ' empty grid.
        LogGrid.DataSource = Nothing
        LogGrid.Columns.Clear()

        If IsNothing(Connection) = False Then
            Me.LogGrid.SuspendLayout()
            Me.LogGrid.AllowUserToAddRows = False           ' The Add row invalid 
            Me.LogGrid.RowHeadersVisible = True
            Me.LogGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Me.LogGrid.MultiSelect = False
            '== 背景色の設定 =======================================================================================
            Me.LogGrid.AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue

            Me.LogGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None ' 指定なしにしておきます

            ' Display uses the formatted variant, whose numbers arrive as text. The export handler
            ' uses the numeric variant instead.
            Str作成SQL = DAV012TableSearch_送受信ログ集計()

            int結果 = m一覧表示_DataSet_Select.DBデータセット取得(Connection, Str作成SQL, dtb1)
            '== データセット ======================================================================================
            LogGrid.DataSource = dtb1
        End If

        Me.LogGrid.ReadOnly = True
        Me.LogGrid.AllowUserToDeleteRows = False
        Me.LogGrid.Font = New Drawing.Font(StartupModule.Ini.Settings.FontType, CSng(StartupModule.Ini.Settings.FontSize))
        ' Unlike the log view, column and row sizing stay on AllCells here, so the grid keeps
        ' fitting its content.
        LogGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        LogGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

        ' Columns 4 to 7 are 件数, 送信サイズ, ファイルサイズ and 所要時間_ms from the summary SELECT. They hold
        ' formatted text, so they are right-aligned by hand. They are aligned only when the summary
        ' columns are bound, and these indexes need the SELECT column order kept as it is.
        If LogGrid.Columns.Count > 7 Then
            LogGrid.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            LogGrid.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            LogGrid.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            LogGrid.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        LogGrid.AutoResizeColumns()
        Me.LogGrid.ResumeLayout()
        LogGrid.Refresh()
        StatusLabel.Text = "データ表示完了"
        StatusLabel.Refresh()
        Return int結果
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   データ表示設定
    '   機能:   画面表示に必要なデータを設定する Select Command 
    '------------------------------------------------------------------------------------------------------------------------
    Private Function DAV012TableSearch_送受信ログ集計() As String
        ' Groups dav012 rows by lot, server, work type and result, then counts the rows and sums
        ' sendsize, fsize and val(dav012_yo01) for each group. format() turns each number into
        ' text with thousands separators, so 12345 becomes "12,345". The '@' mask copies lot's
        ' characters and inserts slashes, a space and colons, and the newest lot is listed first.
        Dim strSQL As String = ""

        strSQL = ""
        strSQL += "select "
        strSQL += " format(lot,'@@/@@/@@ @@:@@:@@') as _lot, "
        strSQL += " s_name as サーバ, "
        strSQL += " wkdevstr as 作業, "
        strSQL += " results  as 結果, "
        strSQL += " format(count(*),'#,##0') as 件数, "
        strSQL += " format(sum(sendsize),'#,##0') as 送信サイズ, "
        strSQL += " format(sum(fsize),'#,##0') as ファイルサイズ, "
        strSQL += " format(sum( val(dav012_yo01)  ),'#,##0') as 所要時間_ms "
        strSQL += " from dav012 "
        strSQL += " GROUP BY lot, s_name,wkdevstr,results "
        strSQL += " order by lot desc,s_name,wkdevstr,results "

        Return strSQL

    End Function
    ''' <summary>
    ''' Uses the same grouping, columns and order as the formatted summary but keeps the raw
    ''' numbers, so the exported sheet gets numeric cells.
    ''' </summary>
    Private Function DAV012TableSearch_送受信ログ集計_数値() As String
        Dim strSQL As String = ""

        strSQL = ""
        strSQL += "select "
        strSQL += " format(lot,'@@/@@/@@ @@:@@:@@') as _lot, "
        strSQL += " s_name as サーバ, "
        strSQL += " wkdevstr as 作業, "
        strSQL += " results  as 結果, "
        strSQL += " count(*) as 件数, "
        strSQL += " sum(sendsize) as 送信サイズ, "
        strSQL += " sum(fsize) as ファイルサイズ, "
        strSQL += " sum( val(dav012_yo01)) as 所要時間_ms "
        strSQL += " from dav012 "
        strSQL += " GROUP BY lot, s_name,wkdevstr,results "
        strSQL += " order by lot desc,s_name,wkdevstr,results "

        Return strSQL
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   エクセル出力
    '   機能:   表示中のログまたは集計をエクセルに出力する   
    '   呼出:   
    '           sender         : in
    '           e              : in          
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub Btnエクセル出力_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        ' Picks what to export, always into AppGlobals.WorkFolder. A log view with rows writes the
        ' grid contents to 絞込ログ.xls. A log view without rows re-queries the period log into
        ' 送受信ログ.xls. The summary re-runs the numeric summary query into 送受信集計.xls.
        Dim int件数 As Integer
        '---------------
        Dim intOutputCNT As Integer = 0
        Dim IntReturn As Integer = 0
        Dim strLOT As String = ""
        ' Only a default name; each branch below sets the file name it uses.
        Dim strOUT_FILE As String = AppGlobals.WorkFolder & "\送受信ログ.xls"
        '*====================================================================================================
        'エクセル出力
        'エクセル出力フォルダ=作業フォルダ
        '----------------------------------
        int件数 = HelpForm.GetTotalGridRowsCount(LogGrid)
        ' With the summary shown, even a grid full of rows takes the Else branch and is exported
        ' by re-running the query.
        If int件数 > 0 And DisplayTypeComboBox.SelectedIndex = 0 Then
            strOUT_FILE = AppGlobals.WorkFolder & "\絞込ログ.xls"
            StatusLabel.Text = "出力開始  " & strOUT_FILE

            ' 汎用エクセルオープン  
            If Not mエクセル_Input.Excelオープン(strOUT_FILE, 3, True) Then
                MessageBox.Show("出力用エクセルファイルが表示されたままです。" & _
                                vbCrLf & vbCrLf & "ファイル名=" & strOUT_FILE, _
                                "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                StatusLabel.Text = ""
                Return
            End If
            ' 出力
            intOutputCNT = m一覧表示_DataSet_Select.Excel出力_ログ情報_全件(LogGrid, strOUT_FILE, StatusLabel, True, False, True)

            ' When fewer than one row was written, the export ends here, without the detail step
            ' or opening the file.
            If intOutputCNT < 1 Then
                StatusLabel.Text = ""
                Return
            End If
            ' Any exception from the detail step is discarded, so Explorer still opens the file
            ' even if that step failed.
            Try    ' Runtime Error  等の原因の可能性が有る場合
                intOutputCNT = m一覧表示ODBC_エクセル_Output_詳細.Excel出力_詳細(strOUT_FILE, "絞込ログ", "", "", "", "", StatusLabel, False, 14, True, 1, 1)
            Catch ex As Exception

            End Try

            'Exel起動
            System.Diagnostics.Process.Start("EXPLORER.EXE", """" & strOUT_FILE & """")
            ' Stops the grid export from falling through into the query-based export below.
            Return
        ElseIf DisplayTypeComboBox.SelectedIndex = 0 Then
            strOUT_FILE = AppGlobals.WorkFolder & "\送受信ログ.xls"
            ' Uses BuildLogSelectQuery rather than the Plain variant that the display uses, and
            ' passes the result through OrderBy句_得る before the export.
            SqlText = TransferLogQueries.BuildLogSelectQuery(CInt(Val(PeriodComboBox.Text)))
            '-------------------------------------
            '============================================================
            SqlText = m一覧表示_エクセル_Output.OrderBy句_得る(SqlText)
            '-------------------------------------
        Else     ' 代替
            strOUT_FILE = AppGlobals.WorkFolder & "\送受信集計.xls"
            ' The numeric summary is exported, so the sheet holds numbers rather than the
            ' formatted text shown in the grid.
            SqlText = DAV012TableSearch_送受信ログ集計_数値()
        End If
        '============================================================
        StatusLabel.Text = "出力開始  " & strOUT_FILE
        ' 汎用エクセルオープン  
        If Not mエクセル_Input.Excelオープン(strOUT_FILE, 3, True) Then
            MessageBox.Show("出力用エクセルファイルが表示されたままです。" & _
                            vbCrLf & vbCrLf & "ファイル名=" & strOUT_FILE, _
                            "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            StatusLabel.Text = ""
            Return
        End If
        ' Runs on AppGlobals.LogConnection, not on the connection passed to ShowLog.
        IntReturn = m一覧表示_Log_Output_Excel.Excel出力_Log_検索結果(AppGlobals.LogConnection, SqlText, strOUT_FILE, strLOT, Nothing)
        ' The detail step and opening the file happen only for a positive count. Zero or a
        ' negative value ends quietly, with the status still showing the start message.
        If IntReturn > 0 Then
            Try    ' Runtime Error  等の原因の可能性が有る場合
                ' The sheet name passed to Excel出力_詳細 follows the display type selected at the
                ' moment of the click.
                If DisplayTypeComboBox.SelectedIndex = 0 Then
                    intOutputCNT = m一覧表示ODBC_エクセル_Output_詳細.Excel出力_詳細(strOUT_FILE, "送受信ログ", "", "", "", "", StatusLabel, False, 14, True, 1, 1)
                Else
                    intOutputCNT = m一覧表示ODBC_エクセル_Output_詳細.Excel出力_詳細(strOUT_FILE, "送受信集計", "", "", "", "", StatusLabel, False, 14, True, 1, 1)
                End If
            Catch ex As Exception

            End Try
            'Exel起動
            System.Diagnostics.Process.Start("EXPLORER.EXE", """" & strOUT_FILE & """")
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   　
    '   機能:   古いログ　整理処理
    '   呼出:   
    '           sender         : in
    '           e              : in          
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub BtnDAV012整理_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CleanupButton.Click
        ' The age is read from OldAgeComboBox with Val, so "30日" gives 30, and is passed to
        ' PurgeOldLogsInteractive along with the status label. Only a positive result reloads the
        ' log view for the current period.
        Dim int消し対象 As Integer = CInt(Val(OldAgeComboBox.Text))
        Dim intNoTable As Integer = int消し対象
        Dim int結果 As Integer
        int結果 = TransferLogQueries.PurgeOldLogsInteractive(intNoTable, StatusLabel)
        If int結果 > 0 Then
            int結果 = 期間表示(CInt(Val(PeriodComboBox.Text)))
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   脱出処理
    '   機能:   キャンセルで画面を閉じる
    '   引数:   
    '           sender                                 : in
    '           e                                      : in       
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub btn中止_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' ShowLog returns this 0. Close raises FormClosing, which saves the layout and the period
        ' before ShowDialog returns.
        Result = 0
        Me.Close()
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Name:   絞り込み
    '   機能:   グリッドの絞り込みを行い件数を表示する   
    '   呼出:   
    '           sender         : in
    '           e              : in          
    '------------------------------------------------------------------------------------------------------------------------
    Private Sub dgv_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles LogGrid.CellMouseDown
        Dim intRcnt As Integer
        ' Runs the shared grid filter on every mouse-down in a cell. A non-negative return is the
        ' row count after filtering and is shown; a negative one clears the status text.
        intRcnt = HelpForm.clsdataGridView_汎用_フィルタ(LogGrid, e, Nothing, "", True, False)
        If intRcnt >= 0 Then
            StatusLabel.Text = "絞り込み処理終了  件数=" & intRcnt
        Else
            StatusLabel.Text = ""
        End If
        StatusLabel.Refresh()
    End Sub

End Class
