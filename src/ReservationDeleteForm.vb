' Lists the rows of the dav011 table in a grid and deletes the rows the user checks. On load,
' Form_Load_Disp queries the table through GridLoader, adds a checkbox column in front and fills a
' date column from QinTime. The delete button asks for confirmation, then GetRecoedh_Delete
' removes each checked row by matching four of its columns and reloads the grid. Afterwards
' BackMode is written to the ini file and DeleteState is set for the caller to read. Connection
' must be set before the form loads.
Imports System.Data.Odbc


''' <summary>[予約テーブル]画面</summary>
Public Class ReservationDeleteForm

#Region "変数"
    ''' <summary>(p)DB通信</summary>
    Public Connection As OdbcConnection


    ''' <summary>複数機能持ちのため、モード化</summary>
    Public DeleteState As Integer = 0

    ''' <summary>呼び元[RefferID]</summary>
    Public AssemblyName As String = My.Application.Info.AssemblyName

    ''' <summary>
    ''' Key under which this form's window settings are loaded on open and saved on close, together
    ''' with AssemblyName.
    ''' </summary>
    Private Const CON_FORMID As String = "_dav011Delete"


    ' DGV 項目

    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVc削除チェック = 0
    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVc保存場所 = 1
    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVcセット日時 = 2
    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVcファイル名 = 3
    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVc伝票番号 = 4
    ''' <summary>DGV[ カラムインデックス ]</summary>
    Private Const DGVc伝票インデックス = 5

#End Region
#Region "Class"
    ''' <summary>
    ''' Used here only to turn the QinTime text into the displayed set date.
    ''' </summary>
    Protected Formatter As New BackupSettings

    Private QDelete As New DbCommandRunner

    Protected _gridLoader As New GridLoader

#End Region

#Region "画面初期表示時"
    ''' <summary>
    ''' Starts False, so the first click of the check-all button checks every row.
    ''' </summary>
    Private AllCheck As Boolean = False

    ''' <summary>画面初期表示時</summary>
    ''' <param name="sender">呼元オブジェクト</param>
    ''' <param name="e">イベントデータ</param>
    Private Sub Load_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '初期サイズを保持
        Call StartupModule.Sync.LoadFormSettings(Me, AssemblyName, CON_FORMID, 380, 500, 0, 0)

        ' Runs after the saved size is applied, so the grid's auto-sized columns fit the restored
        ' window.
        Call Form_Load_Disp()

        Me.StatusLabel.Text = ""

    End Sub

#Region "Sub Form_Load_動作"

    ''' <summary>表示初期動作</summary>
    Private Sub Form_Load_Disp()

        Dim Sgn As Integer
        Dim Sql As String

        Sgn = 0

        Sql = "select s_name as Storage,"
        ' Empty placeholder column; the loop after the grid is filled writes the formatted QinTime
        ' into it.
        Sql &= "'' as セット日時,"
        Sql &= "fullfname as ファイル名,"
        Sql &= "p_code ,"
        Sql &= "QinTime  "
        Sql &= "from dav011 "
        ' Newest reservations first.
        Sql &= "order by Qintime desc;"

        '行数取得
        Sgn = _gridLoader.callDB(Connection, Sql, ResultGrid, True, Nothing, Nothing, 9, True)


        Dim targetColumn2 = New DataGridViewCheckBoxColumn()
        With targetColumn2
            .HeaderText = "Ck"
        End With
        ' Inserting at index 0 shifts every query column right by one: Storage becomes 1, セット日時 2,
        ' ファイル名 3, p_code 4 and QinTime 5, which is what the DGVc constants assume.
        ResultGrid.Columns.Insert(0, targetColumn2)

        Dim X As Integer


        For X = 0 To ResultGrid.Rows.Count - 1
            ' Column 5 (QinTime) is read as text and its formatted form goes into column 2 of the
            ' same row.
            ResultGrid.Item(DGVcセット日時, X).Value = Formatter.ToDateText(CStr(ResultGrid.Item(DGVc伝票インデックス, X).Value))
        Next

        ResultGrid.Columns(DGVc伝票番号).Visible = False
        ResultGrid.Columns(DGVc伝票インデックス).Visible = False

        ResultGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

    End Sub

#End Region


#End Region
#Region "画面終了処理"

    ''' <summary>画面終了処理</summary>
    ''' <param name="sender">呼元オブジェクト</param>
    ''' <param name="e">イベントデータ</param>
    Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '初期サイズをレジストリー
        Call StartupModule.Sync.SaveFormSettings(Me, AssemblyName, CON_FORMID)
    End Sub

#End Region
#Region "キャンセルボタンをクリック"

    Private Sub BtnCul_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        Me.Close()

    End Sub


#End Region

    Private Sub Btn_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click

        Dim blnYes As Integer


        blnYes = MessageBox.Show("チェックされたファイルを、" & vbCrLf _
            & vbCrLf _
            & "予約テーブルから取り除きます。" & vbCrLf _
            & vbCrLf _
            & "よろしいですか。？", _
            "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Any answer other than Yes leaves the table untouched.
        If blnYes <> vbYes Then
            Exit Sub
        End If

        Dim iCounter As Integer

        iCounter = GetRecoedh_Delete()

        MessageBox.Show("予約テーブルからデータを削除しました。" & vbCrLf _
        & vbCrLf _
        & "件数=" & iCounter & vbCrLf _
        & vbCrLf _
        , "", MessageBoxButtons.OK, MessageBoxIcon.Information)


        iCounter = StartupModule.Ini.WriteValue(AppGlobals.IniFilePath, "BackMode", "0")

        ' The caller reads this after the form closes to decide whether to redisplay its own data.
        DeleteState = 1                                  '再表示が必要

    End Sub

#Region "予約テーブル削除"

    ''' <summary>チェックされたレコードを削除</summary>
    ''' <returns>削除件数</returns>
    Private Function GetRecoedh_Delete() As Integer

        Dim DeleteSql As String

        Dim Zen001, Zen002, Zen003, Zen004, Zen005 As String
        Zen001 = ""
        Zen002 = ""
        Zen003 = ""
        Zen004 = ""
        Zen005 = ""


        Dim iCountreturn As Integer = 0

        DeleteSql = ""

        Dim sgn As Integer = 0


        For counter = 0 To ResultGrid.Rows.Count - 1

            If CBool(ResultGrid.Item(DGVc削除チェック, counter).Value) = True Then

                ' The cell values are trimmed, so a row is matched only if its stored values equal
                ' the trimmed text.
                Zen001 = ResultGrid.Item(1, counter).Value.Trim

                Zen002 = ResultGrid.Item(3, counter).Value.Trim
                Zen003 = ResultGrid.Item(4, counter).Value.Trim
                Zen004 = ResultGrid.Item(5, counter).Value.Trim

                DeleteSql = ""

                DeleteSql = DeleteSql & "Delete from dav011 "
                ' Single quotes are doubled so that each value stays inside its SQL string
                ' literal.
                DeleteSql = DeleteSql & "Where  s_name    ='" & Replace(Zen001, "'", "''") & "' "
                DeleteSql = DeleteSql & "  and  fullfname ='" & Replace(Zen002, "'", "''") & "' "
                DeleteSql = DeleteSql & "  and  p_code    ='" & Replace(Zen003, "'", "''") & "' "
                DeleteSql = DeleteSql & "  and  QinTime   ='" & Replace(Zen004, "'", "''") & "' "

                Try
                    ' An error is shown for that row and the loop goes on to the next checked row.
                    sgn = QDelete.ExecuteSql(Connection, DeleteSql, Nothing)
                Catch ex As Exception
                    MessageBox.Show("予約テーブル削除 エラー" & vbCrLf _
                                         & vbCrLf _
                                         & ex.Message _
                                         , "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' Counts every checked row for which a delete was attempted, including any whose
                ' delete raised an error.
                iCountreturn += 1

            End If

        Next

        ' Rebuilds the grid from the table once all deletes have run, so rows that were removed no
        ' longer appear.
        Call Form_Load_Disp()

        Return iCountreturn

    End Function
#End Region

    Private Sub Btn_AllCheck(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckAllButton.Click


        ' Each click flips a single form-wide flag and writes it to every row, so rows the user
        ' checked one by one are overwritten.
        If AllCheck Then
            AllCheck = False
        Else
            AllCheck = True
        End If

        For Counter As Integer = 0 To ResultGrid.Rows.Count - 1
            ResultGrid.Item(DGVc削除チェック, Counter).Value = AllCheck
        Next

    End Sub
End Class
