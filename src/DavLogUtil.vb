''' <summary>
''' Builds and runs SQL against the dav012 send/receive log table: two query builders return text
''' for listing recent entries, one function writes a single log record, and two functions delete
''' old entries. Every date cutoff is the current time minus the absolute value of days, formatted
''' as yyMMddHHmmss and compared with send_date as a quoted string. Logging and the non-interactive
''' purge go through AppGlobals.LogStore, while the interactive purge opens its own OdbcTableAccess
''' on AppGlobals.LogConnection. The module-level sqlHelper supplies timestamps and label updates.
''' </summary>
Public Class TransferLogBase

End Class

Public Module TransferLogQueries
    ''' <summary>
    ''' Shared by every function in the module; it is created once when the module is first used.
    ''' </summary>
    Private sqlHelper As New BackupSettings

    '-------------------------------------------------------------------------------
    'dav012送受信ログを表示する。
    '-------------------------------------------------------------------------------
    Public Function BuildLogSelectQuery(ByVal days As Integer) As String
        Dim wh As DateTime
        Dim wrtn As Integer
        Dim sql As String = ""
        wrtn = 0
        wh = DateTime.Now()
        ' Math.Abs means days of 3 or -3 both put the cutoff three days back, and 0 makes it the
        ' current moment.
        wh = wh.AddDays(-1 * Math.Abs(days))
        Dim sso As String
        sso = wh.ToString("yyMMddHHmmss")


        sql = ""
        ' The __S_2, __C and __L endings on the aliases are the only difference from
        ' BuildLogSelectQueryPlain; time_required is divided by 1000 for the seconds column.
        sql = sql & "select s_name as サーバ,wkdevstr as 種__S_2,results as 結__S_2,filename as ファイル名, refwebdate as 送受信日, CInt(time_required/1000) as 秒__L, "
        ' Sizes become KB with 0.499 added before conversion, so 1536 bytes gives 1.999 ahead of
        ' CLng.
        sql = sql & " Clng(fsize/1024 + 0.499) as サイズ__C,Clng(sendsize/1024 + 0.499) as 送受信S__C, "
        ' IIf guards the division when time_required is 0; otherwise 10240 bytes over a
        ' time_required of 2000 gives 10 / 2000 * 1000 = 5.
        sql = sql & " iif(time_required=0 ,0,  Clng(sendsize/1024/time_required*1000)) as 速度__C , "
        sql = sql & " lot,call_program as Proc,fullfname,err_msg as Error ,dav012_yo01 as yo01"
        sql = sql & " from dav012 "
        ' The cutoff text is quoted, so rows are kept by string order, which matches time order
        ' for this fixed-width format.
        sql = sql & " where send_date >= '" & sso & "' "
        sql = sql & " order by send_date desc "

        Return sql
    End Function

    '-------------------------------------------------------------------------------
    'dav012送受信ログを表示する。
    '-------------------------------------------------------------------------------
    Public Function BuildLogSelectQueryPlain(ByVal days As Integer) As String
        Dim wh As DateTime
        Dim wrtn As Integer
        Dim sql As String = ""
        wrtn = 0
        wh = DateTime.Now()
        wh = wh.AddDays(-1 * Math.Abs(days))
        Dim sso As String
        sso = wh.ToString("yyMMddHHmmss")

        sql = ""
        sql = sql & "select s_name as サーバ,wkdevstr as 種,results as 結,filename as ファイル名, refwebdate as 送受信日, CInt(time_required/1000) as 秒, "
        sql = sql & " Clng(fsize/1024 + 0.499) as サイズ,Clng(sendsize/1024 + 0.499) as 送受信S, "
        sql = sql & " iif(time_required=0 ,0,  Clng(sendsize/1024/time_required*1000)) as 速度 , "
        sql = sql & " lot,call_program as Proc,fullfname,err_msg as Error,dav012_yo01 as yo01 "
        sql = sql & " from dav012 "
        sql = sql & " where send_date >= '" & sso & "' "
        sql = sql & " order by send_date desc "

        Return sql
    End Function

    '-------------------------------------------------------------------------------
    'dav012送受信ログへ書き込む。
    '-------------------------------------------------------------------------------
    Public Function InsertTransferLog(ByVal status As Integer, ByVal fullFileName As String, Optional ByVal timeRequired As Integer = 0, Optional ByVal sendSize As Long = 0, Optional ByVal errMsg As String = "", Optional ByVal sfn As String = "") As Integer
        Dim rt As Integer
        Dim wr12 As OdbcTableAccess.StoredRecord

        rt = 9
        ' Clearing first keeps values from earlier use out of fields not set below.
        AppGlobals.LogStore.ClearRecord(wr12)
        wr12.SName = StartupModule.Ini.Settings.ReservedText1
        wr12.PCode = StartupModule.Ini.Settings.ReservedText3
        wr12.FullFileName = fullFileName
        wr12.SendDate = sqlHelper.bmfGetTimeStamp()
        wr12.WkDevStr = ""
        wr12.Results = ""
        ' The direction comes from settings, not from a parameter, so every record written in one
        ' run gets the same WkDevStr.
        wr12.WkDev = StartupModule.Ini.Settings.ReservedNumber1
        wr12.Status = status
        wr12.TimeRequired = timeRequired
        wr12.FileName = System.IO.Path.GetFileName(fullFileName)
        wr12.SendSize = sendSize
        wr12.Lot = StartupModule.Ini.Settings.ReservedText2
        wr12.CallProgram = StartupModule.Ini.Settings.ReservedText4
        wr12.CName = SystemInformation.ComputerName
        wr12.ErrMsg = errMsg
        wr12.RefWebDate = sqlHelper.ToDateText(sqlHelper.bmfGetTimeStamp())
        wr12.Yo01 = sfn
        wr12.Yo02 = ""
        wr12.Yo03 = ""
        wr12.Yo04 = ""
        wr12.Yo05 = ""
        wr12.Yo06 = ""
        wr12.Yo07 = ""

        ' Only 1 to 4 have labels; any other value leaves WkDevStr empty.
        Select Case wr12.WkDev
            Case 1
                wr12.WkDevStr = "送"
            Case 2
                wr12.WkDevStr = "受"
            Case 3
                wr12.WkDevStr = "削"
            Case 4
                wr12.WkDevStr = "物"
            Case Else
                wr12.WkDevStr = ""
        End Select

        ' Only 2 and 1 have their own marks, so 0, negative or unknown statuses are all stored as
        ' Er.
        Select Case wr12.Status
            Case 2
                wr12.Results = "○"
            Case 1
                wr12.Results = "－"
            Case Else
                wr12.Results = "Er"
        End Select

        Dim fiTmp As System.IO.FileInfo
        Dim exTmp As Exception
        ' FileInfo.Length throws for a missing file, so the catch also blanks FileUpdate, which
        ' may already be set; the record is still saved either way.
        Try
            fiTmp = New System.IO.FileInfo(fullFileName)
            wr12.FileUpdate = fiTmp.LastWriteTime.ToString("yyMMddHHmmss")
            wr12.FileSize = fiTmp.Length
            wr12.RefUpdate = fiTmp.LastWriteTime.ToString("yy/MM/dd HH:mm:ss")
        Catch ex As Exception
            exTmp = ex
            wr12.FileUpdate = ""
            wr12.FileSize = 0
            wr12.RefUpdate = ""
        End Try

        rt = AppGlobals.LogStore.SaveRecord(wr12)

        Return rt

    End Function

    '-------------------------------------------------------------------------------
    'dav012送受信ログを整理する。
    '-------------------------------------------------------------------------------
    Public Function PurgeLogsOlderThan(ByVal days As Integer) As String
        Dim wh As DateTime
        Dim wrtn As Integer
        Dim sql As String = ""
        wrtn = 0
        wh = DateTime.Now()
        wh = wh.AddDays(-1 * Math.Abs(days))
        Dim sso As String
        sso = wh.ToString("yyMMddHHmmss")

        sql = ""
        sql = sql & "delete from dav012 "
        sql = sql & " where send_date <= '" & sso & "' "
        wrtn = AppGlobals.LogStore.ExecuteSql(sql)


        Return CStr(wrtn)
    End Function

    '-------------------------------------------------------------------------------
    'ログ整理
    '-------------------------------------------------------------------------------
    Public Function PurgeOldLogsInteractive(ByVal days As Integer, Optional ByRef lblMessage As System.Windows.Forms.Label = Nothing) As Integer
        Dim cls12 As New OdbcTableAccess(AppGlobals.LogConnection)
        Dim wr12 As OdbcTableAccess.StoredRecord

        Dim nyu As Integer
        Dim rt As Integer
        Dim sql As String = ""
        rt = 0

        ' Today starts the cutoff at midnight, so days = 30 removes rows up to the start of the
        ' day thirty days back.
        Dim wh As DateTime = DateTime.Today
        wh = wh.AddDays(-1 * Math.Abs(days))
        Dim sso As String = wh.ToString("yyMMddHHmmss")
        ' Button2 makes No the default, so pressing Enter cancels the delete.
        nyu = MessageBox.Show("古い送受信ログを削除。整理します。" & vbCrLf & _
"" & vbCrLf & _
"削除範囲：下記の日付より古いログ" & vbCrLf & _
"" & vbCrLf & _
"削除日付=" & wh.ToString("yyyy/MM/dd"), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If nyu <> vbYes Then
            Return 0
        End If

        sqlHelper.SetLabelText(lblMessage, "ログ整理中。。。暫くお待ち下さい。")

        sql = ""
        sql = sql & "delete from dav012 "
        sql = sql & " where send_date<='" & sso & "' "
        rt = cls12.ExecuteSql(sql)
        ' The connection is released before the result is checked, so both the failure path and
        ' the success path leave it closed.
        cls12.DisposeResources(False)
        If rt < 0 Then
            sqlHelper.SetLabelText(lblMessage, "ログ整理失敗。rt= " & rt)
            Return rt
        End If

        sqlHelper.SetLabelText(lblMessage, "ログ整理完了。")
        MessageBox.Show("完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return rt
    End Function

End Module
