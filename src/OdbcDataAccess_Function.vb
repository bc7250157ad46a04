' Table layer for a five-column table keyed by s_name, p_code and folder, working through the
' shared OdbcCommand Command and the table name CurrentTable. Rows are read one at a time through
' OpenDataReader, ReadNextRecord and CloseDataReader, which keep LoadedRecord (as read) and
' CurrentRecord (the editable copy) in step, or all at once through ReadRecordArray and
' SelectRecord. Writes build SQL with positional ? placeholders: RunTextNonQuery binds the values
' in order, runs the statement and clears them again. Results are integer codes: counts or 1 on
' success, 0 for nothing found, FailureCode on error. Messages go to errText where the method
' takes one, otherwise to a dialog. Transactions are begun on SecondaryConnection and attached to
' Command, and to the reader command only when that command runs on the same connection.
Imports System.Data.Odbc
Imports System.Collections.Generic

Partial Public Class OdbcDataAccess
#Region "_データ数取得"
    ''' <summary>
    ''' Counts rows of CurrentTable under a WHERE clause built by BuildWhere from the folder part of
    ''' condition; SplitCondition also yields a name and a code, but they are not used. Returns the
    ''' count, 0 for a zero or DBNull result, or FailureCode on error.
    ''' </summary>
    Protected Function SelectCount(ByVal condition As String, Optional ByRef errText As String = Nothing) As Integer
        Dim ret As Integer = 0
        Dim rtn As Object = Nothing
        Dim sql As String = ""
        '
        Dim s_name As String = ""
        Dim p_code As String = ""
        Dim Folder As String = ""
        '
        sql = ""
        Try
            SqlHelper.SplitCondition(condition, s_name, p_code, Folder)
            '
            sql = "Select count(*)  from " & CurrentTable & " " & SqlHelper.BuildWhere(Folder)
            Command.CommandText = sql

            rtn = Command.ExecuteScalar()
            If rtn = 0 Then Return 0
            If IsDBNull(rtn) Then Return 0
            ret = rtn

        Catch ex As Exception
            Dim errmes As String = "データ件数の取得に失敗しました。 on  ClsODBC_ProductMaster._SelectCount" & vbCrLf & sql & vbCrLf & ex.ToString
            If errText IsNot Nothing Then
                errText = errmes
            Else
                MessageBox.Show(errmes, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return FailureCode
        End Try

        Return ret
    End Function
#End Region
#Region "_データリーダーオープン"
    ''' <summary>
    ''' Closes any earlier reader first, so only one ReaderCommand/DataReader pair is live. It then
    ''' runs the statement BuildReaderSql makes from sql and CurrentTable on ActiveConnection.
    ''' Returns 1 when rows are waiting, 0 when there are none, FailureCode on error; after a 1 the
    ''' caller pulls rows with ReadNextRecord.
    ''' </summary>
    Protected Function OpenDataReader(ByRef sql As String) As Integer
        Dim iRtn As Integer = 0
        Try
            iRtn = CloseDataReader()
            ReaderSql = SqlHelper.BuildReaderSql(sql, CurrentTable)
            ReaderCommand = New OdbcCommand(ReaderSql, ActiveConnection)
            ' The transaction from BeginTransactionCore lives on SecondaryConnection. An ODBC
            ' command on a connection with a pending transaction must carry that transaction,
            ' while a command on any other connection must not.
            If InTransaction AndAlso ActiveConnection Is SecondaryConnection Then ReaderCommand.Transaction = Transaction
            DataReader = ReaderCommand.ExecuteReader()
        Catch ex As Exception
            iRtn = CloseDataReader()
            MsgBox("データリーダーのオープンに失敗しました on ClsODBC_dav013._drOpen Table=dav013  " & vbCrLf & ReaderSql & vbCrLf & ex.ToString)
            Return FailureCode
        End Try

        ' An empty result is closed here, so a 0 return leaves nothing for the caller to close.
        If DataReader.HasRows = False Then                '0個なら、0.
            iRtn = CloseDataReader()
            Return 0
        End If

        ' No record counts as current until the first ReadNextRecord succeeds.
        HasCurrentRecord = False

        Return 1
    End Function
#End Region
#Region "_データリーダーから、次のレコード読込(イベントドリブン用)"
    ''' <summary>
    ''' Advances the open reader by one row. Returns 1 after filling LoadedRecord from the row and
    ''' copying it into CurrentRecord; 0 at end of data, having closed the reader and cleared both
    ''' records; NotReadyCode when no reader is open; FailureCode on error.
    ''' </summary>
    Protected Function ReadNextRecord() As Integer
        Dim rtn As Integer = 0

        If DataReader Is Nothing OrElse DataReader.IsClosed Then             'close 済みか？
            Return NotReadyCode
        End If

        Try
            If DataReader.Read() Then         '次のレコードを読込
                ' LoadedRecord keeps the row exactly as read, and CurrentRecord is the copy
                ' callers edit. UpdateChangedFields later compares the two and finds the row by
                ' LoadedRecord's key.
                ReadRecordFields(DataReader, LoadedRecord)
                CopyRecord(LoadedRecord, CurrentRecord)
                HasCurrentRecord = True
                ReadNextRecord = 1
            Else
                rtn = CloseDataReader()
                ReadNextRecord = 0
            End If
        Catch ex As Exception
            rtn = CloseDataReader()
            MsgBox("次レコードの取得に失敗しました on ClsODBC_dav013._drNext Table=dav013  " & vbCrLf & ex.ToString)
            Return FailureCode
        End Try
    End Function
#End Region
#Region "データリーダークローズ"
    ''' <summary>
    ''' Can be called when nothing is open, since each step checks for Nothing or an already closed
    ''' reader. Both records and HasCurrentRecord are reset on success and on failure alike, so
    ''' afterwards no row is current either way.
    ''' </summary>
    Protected Function CloseDataReader() As Integer
        Try
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            If ReaderCommand IsNot Nothing Then
                ReaderCommand.Dispose()
            End If
            ResetRecord(CurrentRecord)
            ResetRecord(LoadedRecord)
            HasCurrentRecord = False

            Return 1
        Catch ex As Exception
            MsgBox("データリーダーのクローズに失敗しました。 on ClsODBC_dav013._drClose Table=dav013  " & vbCrLf & ex.ToString)
            ResetRecord(CurrentRecord)
            ResetRecord(LoadedRecord)
            HasCurrentRecord = False
            Return FailureCode
        End Try
    End Function
#End Region
#Region "_データの書込"
    ''' <summary>
    ''' Writes back only the columns in which CurrentRecord differs from LoadedRecord, finding the
    ''' row by LoadedRecord's trimmed key so an edited key still reaches the original row. Example:
    ''' with only Parent changed, the SQL is "Update CurrentTable Set parent= ? where s_name = ? and
    ''' p_code = ? and folder = ?;" with the values Parent, SName, PCode and Folder in that order.
    ''' </summary>
    Protected Function UpdateChangedFields() As Integer
        Dim wbuf As String = "Update " & CurrentTable & " Set "
        Dim buf As String = ""
        Dim ret As Integer = 0
        Dim rtn As String = ""
        Dim buf1 As String = ""
        Dim values As New List(Of String)

        buf = ""
        '-データの作成
        If CurrentRecord.SName <> LoadedRecord.SName Then
            ' Each changed column adds its placeholder and its value together, so the values list
            ' lines up with the ? marks by position.
            buf = buf & "s_name= ?,"
            ' The limits 50, 20, 255, 255 and 1 are the column sizes in both CREATE TABLE
            ' statements below.
            values.Add(LimitText(CurrentRecord.SName, 50))
        End If
        If CurrentRecord.PCode <> LoadedRecord.PCode Then
            buf = buf & "p_code= ?,"
            values.Add(LimitText(CurrentRecord.PCode, 20))
        End If
        If CurrentRecord.Folder <> LoadedRecord.Folder Then
            buf = buf & "folder= ?,"
            values.Add(LimitText(CurrentRecord.Folder, 255))
        End If
        If CurrentRecord.Parent <> LoadedRecord.Parent Then
            buf = buf & "parent= ?,"
            values.Add(LimitText(CurrentRecord.Parent, 255))
        End If
        If CurrentRecord.DelFlag <> LoadedRecord.DelFlag Then
            ' delfg is last and takes no comma. When delfg is unchanged, the comma left by an
            ' earlier column is stripped below.
            buf = buf & "delfg= ?"
            values.Add(LimitText(CurrentRecord.DelFlag, 1))
        End If
        buf = buf.Trim
        buf1 = buf.Substring(buf.Length - 1, 1)
        If buf1 = CommaMark Then buf = buf.Substring(0, buf.Length - 1)       '最終尾の「,」をはずす
        If buf = "" Then Return 0
        buf = wbuf & buf

        buf = buf & " where s_name = ?"
        buf = buf & "   and p_code = ?"
        buf = buf & "   and folder = ?"
        buf = buf & ";"
        ' Key values follow the SET values, in the same order as the WHERE placeholders.
        values.Add(LimitText(LoadedRecord.SName.Trim, 50))
        values.Add(LimitText(LoadedRecord.PCode.Trim, 20))
        values.Add(LimitText(LoadedRecord.Folder.Trim, 255))
        '------------------------------------------------------------------------
        ret = RunTextNonQuery(buf, values.ToArray(), rtn)
        If ret < 0 Then
            MsgBox(rtn)
            Return ret
        End If
        ' A successful write leaves no current record; on failure the message is shown and the
        ' flag is left as it was.
        HasCurrentRecord = False
        Return ret
    End Function

    ''' <summary>
    ''' Deletes the row whose trimmed key is LoadedRecord's, the row last read by ReadNextRecord,
    ''' whatever edits were made to CurrentRecord. Returns the affected-row count, or the result
    ''' below 0 after a message box.
    ''' </summary>
    Protected Function DeleteByCurrentKey() As Integer
        Dim buf As String = ""
        Dim ret As Integer = 0
        Dim rtn As String = ""
        '
        buf = ""
        buf = buf & "Delete from " & CurrentTable & " "
        buf = buf & " where s_name = ?"
        buf = buf & "   and p_code = ?"
        buf = buf & "   and folder = ?"
        buf = buf & ";"
        '------------------------------------------------------------------------
        ret = RunTextNonQuery(buf, New String() {LimitText(LoadedRecord.SName.Trim, 50), LimitText(LoadedRecord.PCode.Trim, 20), LimitText(LoadedRecord.Folder.Trim, 255)}, rtn)
        If ret < 0 Then
            MsgBox(rtn)
            Return ret
        End If
        HasCurrentRecord = False

        Return ret
    End Function
#End Region

#Region "_トランザクション"
    ''' <summary>
    ''' Returns 0 when a transaction is already open. The transaction is on the write connection.
    ''' </summary>
    Protected Function BeginTransactionCore() As Integer
        ' A second call while a transaction is open returns 0 and keeps the existing transaction.
        ' A failure to begin returns FailureCode with no message.
        If InTransaction = True Then Return 0
        Try
            Transaction = SecondaryConnection.BeginTransaction()
            ' Attached to the shared Command, so every later write and count issued through
            ' Command runs inside the transaction.
            Command.Transaction = Transaction
            InTransaction = True
            Return 1
        Catch ex As Exception
            Return FailureCode
        End Try
    End Function
    ''' <summary>
    ''' TryCommit and TryRollback both return 0 when no transaction is open and 1 once it is
    ''' finished. If the commit or rollback throws, they show a message box, return FailureCode and
    ''' leave InTransaction True.
    ''' </summary>
    Protected Function TryCommit() As Integer
        If InTransaction = False Then Return 0
        Try
            Transaction.Commit()
            InTransaction = False
            '
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav013._CommitTransaction" & vbCrLf & ex.ToString)
            Return FailureCode
        End Try
    End Function
    Protected Function TryRollback() As Integer
        If InTransaction = False Then Return 0
        Try
            Transaction.Rollback()
            InTransaction = False
            '
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav013._RollbackTransaction" & vbCrLf & ex.ToString)
            Return FailureCode
        End Try
    End Function
#End Region
#Region "_データセクション"
    ''' <summary>
    ''' Empties all five string fields of the caller's record in place.
    ''' </summary>
    Protected Sub ResetRecord(ByRef rsv As Record)
        With rsv
            .SName = ""
            .PCode = ""
            .Folder = ""
            .Parent = ""
            .DelFlag = ""
        End With
    End Sub

    ''' <summary>
    ''' Copies the five fields from frsv (source) into trsv (target).
    ''' </summary>
    Protected Sub CopyRecord(ByRef frsv As Record, ByRef trsv As Record)
        With trsv
            .SName = frsv.SName
            .PCode = frsv.PCode
            .Folder = frsv.Folder
            .Parent = frsv.Parent
            .DelFlag = frsv.DelFlag
        End With
    End Sub

    ''' <summary>
    ''' Fills rsv from the reader's current row by column name, mapping DBNull to "". Because rsv is
    ''' reset first, a column skipped under error number 9 stays empty. Any other error shows a
    ''' message and keeps the fields read up to that point.
    ''' </summary>
    Protected Sub ReadRecordFields(ByRef reader As OdbcDataReader, ByRef rsv As Record)
        ResetRecord(rsv)

        ' Resume Next in the handler continues with the statement after the failing one, so the
        ' later columns are still read.
        On Error GoTo myERR
        If IsDBNull(reader("s_name")) Then
            rsv.SName = ""
        Else
            rsv.SName = reader("s_name")
        End If
        If IsDBNull(reader("p_code")) Then
            rsv.PCode = ""
        Else
            rsv.PCode = reader("p_code")
        End If
        If IsDBNull(reader("folder")) Then
            rsv.Folder = ""
        Else
            rsv.Folder = reader("folder")
        End If
        If IsDBNull(reader("parent")) Then
            rsv.Parent = ""
        Else
            rsv.Parent = reader("parent")
        End If
        If IsDBNull(reader("delfg")) Then
            rsv.DelFlag = ""
        Else
            rsv.DelFlag = reader("delfg")
        End If
        Exit Sub

myERR:
        If Err.Number = 9 Then
            Resume Next
        Else
            MsgBox("構造体セットエラー on ClsODBC_dav013._SetData エラー番号=" & Err.Number & "：" & Err.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Runs sql on the shared Command and loads every row into rsvary, growing the array by one
    ''' element per row. Example: three rows fill indexes 0 to 2 and return 3. No rows leave an
    ''' empty array (ReDim to -1) and return 0. An error also leaves it empty and returns
    ''' FailureCode.
    ''' </summary>
    Protected Function ReadRecordArray(ByVal sql As String, ByRef rsvary() As Record, Optional ByRef errText As String = Nothing) As Integer
        '
        Dim readrows As Integer = 0
        '
        ReDim rsvary(0)
        '
        If errText IsNot Nothing Then errText = ""

        Dim rdr As OdbcDataReader = Nothing
        Try
            Command.CommandText = sql

            rdr = Command.ExecuteReader()

            If rdr.HasRows = False Then         '0個なら、抜ける
                ReDim rsvary(-1)
                rdr.Close()
                Return 0
            End If

            readrows = 0

            Do While (rdr.Read())
                ReDim Preserve rsvary(readrows)

                ' The array element is passed ByRef, so ReadRecordFields fills that slot directly.
                ReadRecordFields(rdr, rsvary(readrows))

                readrows = readrows + 1
            Loop

            rdr.Close()
            Return readrows

        Catch ex As Exception
            If errText IsNot Nothing Then
                errText = "データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav013._GetArrSQL" & vbCrLf & sql & vbCrLf & ex.ToString
            Else
                MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav013._GetArrSQL" & vbCrLf & sql & vbCrLf & ex.ToString)
            End If

            If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then rdr.Close()
            ReDim rsvary(-1)
            Return FailureCode
        End Try

    End Function
#End Region
#Region "_存在チェック"
    ''' <summary>
    ''' Counts rows whose key equals the trimmed, length-limited arguments, returning that count, 0
    ''' for none, or FailureCode on error. The parameters are cleared in Finally whether or not the
    ''' query ran.
    ''' </summary>
    Protected Function CountMatches(ByVal s_name As String, ByVal p_code As String, ByVal Folder As String) As Integer
        Dim sql As String = ""
        Dim rtn As Integer = 0
        '
        sql = "select count(*) from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        sql = sql & ";"

        Try
            SetTextParameters(LimitText(s_name.Trim, 50), LimitText(p_code.Trim, 20), LimitText(Folder.Trim, 255))
            Command.CommandText = sql

            rtn = Command.ExecuteScalar()
            If rtn < 1 Then             '０件なら
                Return 0
            End If

            Return rtn

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav013._IsExist" & vbCrLf & sql & vbCrLf & ex.ToString)
            Return FailureCode
        Finally
            ClearTextParameters()
        End Try
    End Function

    ''' <summary>
    ''' Runs a caller-written scalar query with no parameters bound. Any value below 1 is reported
    ''' as 0; otherwise the value itself is returned.
    ''' </summary>
    Protected Function CountBySql(ByVal sql As String) As Integer
        '
        Dim rtn As Integer = 0
        '
        Try
            Command.CommandText = sql

            rtn = Command.ExecuteScalar()
            If rtn < 1 Then             '０件なら
                Return 0
            End If

            Return rtn

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav013._IsExistSQL" & vbCrLf & sql & vbCrLf & ex.ToString)
            Return FailureCode
        End Try

    End Function

    ''' <summary>
    ''' Same key lookup using rsv's key, but any match returns 1 instead of the count. UpsertRow and
    ''' UpsertChangedRow branch on this 0 or 1.
    ''' </summary>
    Protected Function CountMatches(ByRef rsv As Record) As Integer
        '
        Dim sql As String = ""
        Dim rtn As Integer = 0
        '
        sql = ""
        sql = sql & "select count(*)  from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        sql = sql & ";"
        '
        Try
            SetTextParameters(LimitText(rsv.SName.Trim, 50), LimitText(rsv.PCode.Trim, 20), LimitText(rsv.Folder.Trim, 255))
            Command.CommandText = sql

            rtn = Command.ExecuteScalar()
            If rtn < 1 Then             '０件なら
                Return 0
            End If

            Return 1

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav013._IsExist" & vbCrLf & sql & vbCrLf & ex.ToString)
            Return FailureCode
        Finally
            ClearTextParameters()
        End Try
    End Function
    ''' <summary>
    ''' Same check using CurrentRecord's key: 1 if a row with that key exists, 0 if not.
    ''' </summary>
    Protected Function CountMatches() As Integer
        '
        Dim sql As String = ""
        Dim rtn As Integer = 0
        '
        sql = ""
        sql = sql & "select count(*)  from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        sql = sql & ";"
        '
        Try
            SetTextParameters(LimitText(CurrentRecord.SName.Trim, 50), LimitText(CurrentRecord.PCode.Trim, 20), LimitText(CurrentRecord.Folder.Trim, 255))
            Command.CommandText = sql

            rtn = Command.ExecuteScalar()
            If rtn < 1 Then             '０件なら
                Return 0
            End If

            Return 1

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav013._IsExist" & vbCrLf & sql & vbCrLf & ex.ToString)
            Return FailureCode
        Finally
            ClearTextParameters()
        End Try
    End Function
#End Region
#Region "_データ書込"
    ''' <summary>
    ''' Inserts all five fields of rsv, length-limited but not trimmed, unlike the key lookups, so a
    ''' key with trailing spaces is stored as given. Returns 1 on success, or the result below 0
    ''' after a message.
    ''' </summary>
    Protected Function InsertRow(ByRef rsv As Record) As Integer
        Dim sql As String = ""
        Dim ret As Integer = 0
        Dim rtn As String = ""
        '
        sql = ""
        sql = sql & "Insert Into " & CurrentTable & " (s_name,p_code,folder,parent,delfg) Values ("
        sql = sql & "?,?,?,?,?"
        sql = sql & ");"
        '
        ret = RunTextNonQuery(sql, New String() {LimitText(rsv.SName, 50), LimitText(rsv.PCode, 20), LimitText(rsv.Folder, 255), LimitText(rsv.Parent, 255), LimitText(rsv.DelFlag, 1)}, rtn)

        If ret < 0 Then
            MsgBox(rtn)
            Return ret
        End If
        HasCurrentRecord = False
        Return 1

    End Function
#End Region
#Region "_キーによる更新(構造体引渡)"
    ''' <summary>
    ''' Rewrites all five columns of the row matched by rsv's own trimmed key. The key columns are
    ''' therefore set to the values they were matched by, apart from trimming. Returns the
    ''' affected-row count.
    ''' </summary>
    Protected Function UpdateRow(ByRef rsv As Record) As Integer
        Dim buf As String
        Dim sql As String = ""
        Dim rtn As Integer = 0
        Dim rrtn As String = ""
        buf = ""
        '
        sql = ""
        sql = sql & "Update " & CurrentTable & " Set "
        sql = sql & "s_name= ?,"
        sql = sql & "p_code= ?,"
        sql = sql & "folder= ?,"
        sql = sql & "parent= ?,"
        sql = sql & "delfg= ?"
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        sql = sql & ";"
        '
        rtn = RunTextNonQuery(sql, New String() {LimitText(rsv.SName, 50), LimitText(rsv.PCode, 20), LimitText(rsv.Folder, 255), LimitText(rsv.Parent, 255), LimitText(rsv.DelFlag, 1), _
                                                 LimitText(rsv.SName.Trim, 50), LimitText(rsv.PCode.Trim, 20), LimitText(rsv.Folder.Trim, 255)}, rrtn)
        If rtn < 0 Then
            MsgBox(rrtn)
            Return rtn
        End If

        HasCurrentRecord = False
        Return rtn
    End Function
#End Region
#Region "～_SQL記述　任意のテーブルに依存 主キーSQL"
    ''' <summary>
    ''' Works like UpdateChangedFields but compares two records from the caller: rsv holds the new
    ''' values, and rsvf holds the values as read, whose trimmed key finds the row. Returns
    ''' NotReadyCode if rsvf is Nothing, 0 when no column differs, otherwise the affected-row count.
    ''' </summary>
    Protected Function UpdateChangedRow(ByRef rsv As Record, ByRef rsvf As Record) As Integer
        '
        Dim wbuf As String = "Update " & CurrentTable & " Set "
        Dim buf As String = ""
        Dim rtn As Integer = 0
        Dim rtnbuf As String = ""
        Dim buf1 As String = ""

        If IsNothing(rsvf) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav013._UpdateSQL", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return NotReadyCode
        End If

        Dim values As New List(Of String)
        buf = ""
        If rsv.SName <> rsvf.SName Then
            buf = buf & "s_name= ?,"
            values.Add(LimitText(rsv.SName, 50))
        End If
        If rsv.PCode <> rsvf.PCode Then
            buf = buf & "p_code= ?,"
            values.Add(LimitText(rsv.PCode, 20))
        End If
        If rsv.Folder <> rsvf.Folder Then
            buf = buf & "folder= ?,"
            values.Add(LimitText(rsv.Folder, 255))
        End If
        If rsv.Parent <> rsvf.Parent Then
            buf = buf & "parent= ?,"
            values.Add(LimitText(rsv.Parent, 255))
        End If
        If rsv.DelFlag <> rsvf.DelFlag Then
            buf = buf & "delfg= ?"
            values.Add(LimitText(rsv.DelFlag, 1))
        End If
        ' The trailing comma after the last changed column must be removed before the WHERE clause
        ' is appended.
        buf = SqlHelper.RemoveSuffix(buf, CommaMark)
        '
        If buf = "" Then Return 0
        '
        buf = wbuf & buf
        '
        buf = buf & " where s_name = ?"
        buf = buf & "   and p_code = ?"
        buf = buf & "   and folder = ?"
        buf = buf & ";"
        values.Add(LimitText(rsvf.SName.Trim, 50))
        values.Add(LimitText(rsvf.PCode.Trim, 20))
        values.Add(LimitText(rsvf.Folder.Trim, 255))
        '
        rtn = RunTextNonQuery(buf, values.ToArray(), rtnbuf)
        If rtn < 0 Then
            MsgBox(rtnbuf)
            Return rtn
        End If
        '
        HasCurrentRecord = False
        Return rtn
    End Function
#End Region
#Region "～_UPDATE文　任意のテーブルに依存"
    ''' <summary>
    ''' Same full-row update as UpdateRow(rsv), but taken from CurrentRecord. The row is matched by
    ''' CurrentRecord's key, not LoadedRecord's as in UpdateChangedFields.
    ''' </summary>
    Protected Function UpdateRow() As Integer
        Dim buf1 As String
        Dim rtn As Integer
        Dim buf As String = ""
        rtn = 0
        Dim rrtn As String = ""
        buf1 = ""

        buf = ""

        buf = buf & "Update " & CurrentTable & " Set "
        buf = buf & "s_name= ?,"
        buf = buf & "p_code= ?,"
        buf = buf & "folder= ?,"
        buf = buf & "parent= ?,"
        buf = buf & "delfg= ?"
        '------------------------------------------------------------------------

        buf = buf & " where s_name = ?"
        buf = buf & "   and p_code = ?"
        buf = buf & "   and folder = ?"
        buf = buf & ";"
        '------------------------------------------------------------------------
        rtn = RunTextNonQuery(buf, New String() {LimitText(CurrentRecord.SName, 50), LimitText(CurrentRecord.PCode, 20), LimitText(CurrentRecord.Folder, 255), LimitText(CurrentRecord.Parent, 255), LimitText(CurrentRecord.DelFlag, 1), _
                                                 LimitText(CurrentRecord.SName.Trim, 50), LimitText(CurrentRecord.PCode.Trim, 20), LimitText(CurrentRecord.Folder.Trim, 255)}, rrtn)
        If rtn < 0 Then
            MsgBox(rrtn)
            Return rtn
        End If
        HasCurrentRecord = False
        Return rtn
    End Function
#End Region
#Region "_追加または更新"
    ''' <summary>
    ''' Inserts rsv when no row has its trimmed key and rewrites that row when one does. If the
    ''' existence check fails, its code is returned and nothing is written.
    ''' </summary>
    Protected Function UpsertRow(ByRef rsv As Record) As Integer
        Dim rtn As Integer = 0
        rtn = CountMatches(rsv)
        Select Case rtn
            Case 0
                Return InsertRow(rsv)
            Case 1
                Return UpdateRow(rsv)
            Case Else
                Return rtn
        End Select
    End Function
    ''' <summary>
    ''' Same branching, but an existing row gets only the columns where rsv differs from rsvf. The
    ''' existence check uses rsv's key, while the update finds the row by rsvf's key.
    ''' </summary>
    Protected Function UpsertChangedRow(ByRef rsv As Record, ByRef rsvf As Record) As Integer
        Dim rtn As Integer = 0
        rtn = CountMatches(rsv)
        Select Case rtn
            Case 0
                Return InsertRow(rsv)
            Case 1
                Return UpdateChangedRow(rsv, rsvf)
            Case Else
                Return rtn
        End Select
    End Function
#End Region
#Region "～_DELETE文　任意のテーブルに依存 主キーSQL"
    ''' <summary>
    ''' Deletes the row matching rsv's trimmed key and returns the affected count, which is 0 when
    ''' nothing matched.
    ''' </summary>
    Protected Function DeleteRow(ByRef rsv As Record) As Integer
        Dim buf As String = ""
        Dim rtn As Integer = 0
        Dim retbuf As String = ""
        '
        buf = ""
        buf = buf & "Delete from " & CurrentTable & " "
        buf = buf & " where s_name = ?"
        buf = buf & "   and p_code = ?"
        buf = buf & "   and folder = ?"
        buf = buf & ";"
        '------------------------------------------------------------------------
        rtn = RunTextNonQuery(buf, New String() {LimitText(rsv.SName.Trim, 50), LimitText(rsv.PCode.Trim, 20), LimitText(rsv.Folder.Trim, 255)}, retbuf)
        If rtn < 0 Then
            MsgBox(retbuf)
            Return rtn
        End If
        '
        HasCurrentRecord = False
        Return rtn
    End Function
#End Region
#Region "～_DELETEコマンド　任意のテーブルに依存"
    ''' <summary>
    ''' Same delete, with the key passed as three separate strings.
    ''' </summary>
    Protected Function DeleteRowByKey(ByVal s_name As String, ByVal p_code As String, ByVal Folder As String) As Integer
        Dim sql As String = ""
        Dim rtn As Integer = 0
        Dim retbuf As String = ""

        sql = ""
        sql = sql & "Delete from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        sql = sql & ";"
        '------------------------------------------------------------------------
        rtn = RunTextNonQuery(sql, New String() {LimitText(s_name.Trim, 50), LimitText(p_code.Trim, 20), LimitText(Folder.Trim, 255)}, retbuf)
        If rtn < 0 Then
            MsgBox(retbuf)
            Return rtn
        End If
        HasCurrentRecord = False
        Return rtn
    End Function
#End Region
#Region "_データ取得"
    ''' <summary>
    ''' Reads one column of the row with the given trimmed key. column is placed into the SQL text
    ''' as written, so it must name something selectable from CurrentTable. Returns ExecuteScalar's
    ''' result: the value, DBNull for a NULL column, or Nothing when no row matches or on error.
    ''' </summary>
    Protected Function SelectValueByKey(ByVal column As String, ByVal s_name As String, ByVal p_code As String, ByVal Folder As String, Optional ByRef errText As String = Nothing) As Object
        If errText IsNot Nothing Then errText = ""

        Dim rtn As Object
        Dim sql As String
        Dim rrtn As Object
        '
        sql = "select " & column & " from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"

        Try
            SetTextParameters(LimitText(s_name.Trim, 50), LimitText(p_code.Trim, 20), LimitText(Folder.Trim, 255))
            Command.CommandText = sql

            rrtn = Command.ExecuteScalar()
            rtn = rrtn
        Catch ex As Exception
            If errText IsNot Nothing Then
                errText = "GetValue の実行に失敗しました。 on ClsODBC_dav013._GetValue" & vbCrLf & sql & vbCrLf & ex.ToString
            Else
                MsgBox("GetValue の実行に失敗しました。 on ClsODBC_dav013._GetValue" & vbCrLf & sql & vbCrLf & ex.ToString)
            End If
            rtn = Nothing
        Finally
            ClearTextParameters()
        End Try

        Return rtn
    End Function
    ''' <summary>
    ''' Runs a caller-written scalar query on the shared Command with no parameters bound. An error
    ''' returns Nothing, with the message in errText or a dialog.
    ''' </summary>
    Protected Function SelectValueSql(ByVal sql As String, Optional ByRef errText As String = Nothing) As Object
        If errText IsNot Nothing Then errText = ""
        '
        Dim rtn As Object
        '
        Try
            Command.CommandText = sql

            Dim rrtn As Object = Command.ExecuteScalar()
            rtn = rrtn
        Catch ex As Exception
            If errText IsNot Nothing Then
                errText = "GetValueSQL の実行に失敗しました。 on ClsODBC_dav013._GetValueSQL" & vbCrLf & sql & vbCrLf & ex.ToString
            Else
                MsgBox("GetValueSQL の実行に失敗しました。 on ClsODBC_dav013._GetValueSQL" & vbCrLf & sql & vbCrLf & ex.ToString)
            End If
            rtn = Nothing
        End Try
        Return rtn
    End Function

#End Region
#Region "_SQL実行　任意のテーブルに依存"
    ''' <summary>
    ''' Executes sql on the shared Command with whatever parameters the caller bound. Returns the
    ''' driver's affected-row count, or FailureCode with the message in SqlText instead of a dialog.
    ''' </summary>
    Protected Function RunNonQuery(ByVal sql As String, ByRef SqlText As String) As Integer

        Dim NonQueryCount As Integer = 0
        SqlText = ""

        Try
            Command.CommandText = sql
            NonQueryCount = Command.ExecuteNonQuery()
            ' Counts from -8 to -1 become 0. For instance, -1 is what ExecuteNonQuery reports for
            ' statements such as CREATE TABLE, so callers testing for a result below 0 see
            ' success. Other values pass through unchanged.
            If NonQueryCount >= -8 And NonQueryCount < 0 Then
                NonQueryCount = 0
            End If
            Return NonQueryCount
        Catch ex As Exception
            SqlText = "SQLの実行に失敗しました。 on _SQLExe" & vbCrLf & sql & vbCrLf & ex.ToString

            Return FailureCode
        End Try

    End Function
    ''' <summary>
    ''' Binds the values, runs sql, and clears the parameters in Finally, so the shared Command
    ''' carries none into the next call even if execution throws.
    ''' </summary>
    Private Function RunTextNonQuery(ByVal sql As String, ByVal values() As String, ByRef SqlText As String) As Integer
        SetTextParameters(values)
        Try
            Return RunNonQuery(sql, SqlText)
        Finally
            ClearTextParameters()
        End Try
    End Function
    ''' <summary>
    ''' Replaces Command's parameters with one VarChar parameter per value. ODBC binds ?
    ''' placeholders by position, so only the order matters and it must match the SQL. Nothing
    ''' becomes "", so no parameter is sent as null. Does nothing when Command is Nothing.
    ''' </summary>
    Private Sub SetTextParameters(ByVal ParamArray values() As String)
        If Command Is Nothing Then Exit Sub
        Command.Parameters.Clear()
        For Each value As String In values
            Dim prm As OdbcParameter = Command.Parameters.Add("?", OdbcType.VarChar)
            If value Is Nothing Then
                prm.Value = ""
            Else
                prm.Value = value
            End If
        Next
    End Sub
    Private Sub ClearTextParameters()
        If Command IsNot Nothing Then Command.Parameters.Clear()
    End Sub
#End Region
#Region "_データ読込　SQLで読み込み"
    ''' <summary>
    ''' Runs sql and loads only its first row into rsv, with a copy in SavedRecord; any further rows
    ''' are ignored. Returns 1 if a row was read, 0 for an empty result (rsv untouched), FailureCode
    ''' on error.
    ''' </summary>
    Protected Function SelectRecord(ByVal sql As String, ByRef rsv As Record) As Integer
        Dim rdr As OdbcDataReader = Nothing
        Try
            Command.CommandText = sql

            rdr = Command.ExecuteReader()

            If rdr.HasRows = False Then         '0個なら、抜ける
                rdr.Close()
                Return 0
            End If

            If rdr.Read() Then
                '
                ReadRecordFields(rdr, rsv)

                CopyRecord(rsv, SavedRecord)
            Else
                ' HasRows was true yet Read found no row. Both records are cleared and 1 is still
                ' returned.
                ResetRecord(rsv)
                ResetRecord(SavedRecord)
            End If

            rdr.Close()

            Return 1

        Catch ex As Exception
            If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then rdr.Close()
            MsgBox("_GetDataSQL の実行に失敗しました。 on ClsODBC_dav013._GetDataSQL" & vbCrLf & sql & vbCrLf & ex.ToString)
            Return FailureCode
        End Try
    End Function
#End Region
#Region "_テキスト作成"
    ''' <summary>
    ''' Renders rsv as one delimited line: the five fields in table order, each passed through
    ''' FormatOutputText with EscapeMode and joined by CommaMark, with none after DelFlag. When
    ''' OutputModeValue is 0 the fields are bare; any other mode wraps each field in QuoteMark.
    ''' </summary>
    Protected Function BuildValueTextFor(ByRef rsv As Record) As String
        Dim rtnText As String = ""
        '
        Dim pk As String
        Dim pengin As String = ""
        pk = ""

        If OutputModeValue = 3 Then
            pk = QuoteMark
        Else
            pk = ""
        End If

        If OutputModeValue = 0 Then
            pengin = ""
        Else
            pengin = QuoteMark
        End If

        With rsv
            rtnText = rtnText & pengin & SqlHelper.FormatOutputText(.SName, EscapeMode) & pengin & CommaMark
            rtnText = rtnText & pengin & SqlHelper.FormatOutputText(.PCode, EscapeMode) & pengin & CommaMark
            rtnText = rtnText & pengin & SqlHelper.FormatOutputText(.Folder, EscapeMode) & pengin & CommaMark
            rtnText = rtnText & pengin & SqlHelper.FormatOutputText(.Parent, EscapeMode) & pengin & CommaMark
            rtnText = rtnText & pengin & SqlHelper.FormatOutputText(.DelFlag, EscapeMode) & pengin
        End With

        Return rtnText
    End Function

#End Region
#Region "_テーブル作成　任意のテーブルに依存"
    ''' <summary>
    ''' Picks the DDL by the type GetDbType reports for SecondaryConnection's connection string: 1
    ''' runs the Access statement, 2 the SQL Server one, and anything else returns a message without
    ''' running SQL. Returns "" on success, otherwise RunNonQuery's error text.
    ''' </summary>
    Protected Function RunCreateTable() As String
        Dim nErrs As Integer
        '
        Dim errmes As String = ""
        '
        If SqlHelper.GetDbType(SecondaryConnection.ConnectionString) = 1 Then
            nErrs = RunNonQuery(BuildCreateTableAccess(), errmes)
        ElseIf SqlHelper.GetDbType(SecondaryConnection.ConnectionString) = 2 Then
            nErrs = RunNonQuery(BuildCreateTableSqlServer(), errmes)
        Else
            'ＤＢの種類が違う。
            Return "DB が、SQLServer でも Access でもない。"
        End If
        '
        If nErrs < 0 Then
            '
            Return errmes
        End If
        '
        Return ""
    End Function
    ''' <summary>
    ''' Drops CurrentTable and returns "" on success or the error text.
    ''' </summary>
    Protected Function RunDropTable() As String
        Dim nErrs As Integer
        '
        Dim DropSql As String
        Dim errmes As String = ""
        '
        DropSql = ""
        DropSql = "DROP Table " & CurrentTable & ";"
        nErrs = RunNonQuery(DropSql, errmes)
        If nErrs < 0 Then
            '
            Return errmes
        End If
        Return ""
    End Function
    ''' <summary>
    ''' The three key columns are NOT NULL and form the composite primary key that the lookups,
    ''' updates and deletes in this file match on. The constraint is named after the table.
    ''' </summary>
    Protected Function BuildCreateTableAccess() As String
        Dim sbuf As String = ""
        '
        sbuf = ""
        sbuf = sbuf & "CREATE TABLE " & CurrentTable & " ("
        sbuf = sbuf & "    s_name   text(50)      Not Null,"
        sbuf = sbuf & "    p_code   text(20)      Not Null,"
        sbuf = sbuf & "    folder   text(255)     Not Null,"
        sbuf = sbuf & "    parent   text(255)         Null,"
        sbuf = sbuf & "    delfg    text(1)           Null,"
        sbuf = sbuf & "CONSTRAINT  " & CurrentTable & "Pindex PRIMARY KEY (s_name,p_code,folder)"
        sbuf = sbuf & ");"
        '
        Return sbuf
    End Function
    ''' <summary>
    ''' SQL Server form of the same table in the dbo schema, with varchar columns of the same sizes
    ''' and an unnamed primary key.
    ''' </summary>
    Protected Function BuildCreateTableSqlServer() As String
        Dim sbuf As String = ""
        '
        sbuf = ""
        sbuf = sbuf & "CREATE TABLE dbo." & CurrentTable & " ("
        sbuf = sbuf & "    s_name   varchar(50)             Not Null,"
        sbuf = sbuf & "    p_code   varchar(20)             Not Null,"
        sbuf = sbuf & "    folder   varchar(255)            Not Null,"
        sbuf = sbuf & "    parent   varchar(255)                Null,"
        sbuf = sbuf & "    delfg    varchar(1)                  Null,"
        sbuf = sbuf & " PRIMARY KEY (s_name, p_code, folder)"
        sbuf = sbuf & ");"
        '
        Return sbuf
    End Function
#End Region
End Class
