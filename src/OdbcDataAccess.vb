Imports System.Data.Odbc

Partial Public Class OdbcDataAccess
    '-- property
    Protected LengthLimit As Integer = 9999
    Protected UseEscapedText As Boolean = False
    Protected EscapeOutput As Boolean = False
    Public Const FetchSize As Integer = 5
    Public Const SplitToken As String = "~!"
    ''' <summary>
    ''' The column order matches the five Record fields SName, PCode, Folder, Parent and DelFlag.
    ''' </summary>
    Public Const ColumnList As String = "(s_name,p_code,folder,parent,delfg)"
    ''' <summary>
    ''' These three columns form the row key, the same three that GetRecordByKey puts in its WHERE
    ''' clause and that ExistsKey and DeleteByKey take as arguments.
    ''' </summary>
    Public Const KeyColumnList As String = "s_name , p_code , folder"
    ''' <summary>
    ''' All status codes are far below any row count. Callers test rtn &lt; 0 for failure, while 0
    ''' and positive values are counts or success.
    ''' </summary>
    Public Const NoDataCode As Integer = -90000000
    ''' <summary>
    ''' SaveChanges, DeleteCurrent and UpdatePendingChanges return NotReadyCode when no row has been
    ''' read or saved first. CreateCommand returns FailureCode when building the write command
    ''' throws.
    ''' </summary>
    Public Const NotUpdatedCode As Integer = -90000001
    Public Const NotReadyCode As Integer = -99000001
    Public Const FailureCode As Integer = -99999999
    ''' <summary>
    ''' The editable working copy. InsertCurrent, SaveChanges, Upsert and the parameterless
    ''' BuildValueText act on it. ApplyRecord fills it, RevertRecord copies LoadedRecord back over
    ''' it, and InitializeCommand clears it.
    ''' </summary>
    Public CurrentRecord As Record
    '-- 内部定数
    Protected Const QuoteMark As String = """"
    Protected Const SingleQuoteMark As String = "'"
    Protected Const CommaMark As String = ","

    Protected Const AllowNullKey As Boolean = False
    ''' <summary>
    ''' Record is a value type, so assigning it, as in SavedRecord = rsv, copies its five field
    ''' references. Equals against New Record() is true only when every field is Nothing.
    ''' </summary>
    Public Structure Record
        Public SName As String
        Public PCode As String
        Public Folder As String
        Public Parent As String
        Public DelFlag As String
    End Structure
    ''' <summary>
    ''' These lengths match the column widths in both CREATE TABLE statements and the literal
    ''' lengths passed to LimitText.
    ''' </summary>
    Public MustInherit Class FieldLimits
        ''' <summary>
        ''' GetRecordByKey trims its key arguments and cuts them to 50, 20 and 255 characters, the
        ''' first three limits here.
        ''' </summary>
        Public Const MaxNameLength As Integer = 50
        Public Const MaxCodeLength As Integer = 20
        Public Const MaxFolderLength As Integer = 255
        Public Const MaxParentLength As Integer = 255
        Public Const MaxFlagLength As Integer = 1
    End Class
    '-- DB接続関連
    Protected ActiveConnection As OdbcConnection = Nothing           '共有コネクション
    Protected ReaderCommand As OdbcCommand = Nothing                 '共有リードコマンド
    Protected DataReader As OdbcDataReader = Nothing                 '共有データリーダー
    Protected ConnectionText As String = ""                          '共有パス
    ''' <summary>
    ''' When a connection object is passed in, this field and ActiveConnection refer to the same
    ''' object, so reads and writes share one connection.
    ''' </summary>
    Protected SecondaryConnection As OdbcConnection = Nothing        '専用コネクション
    ''' <summary>
    ''' CreateCommand builds this once on SecondaryConnection and keeps it for every later write.
    ''' </summary>
    Protected Command As OdbcCommand = Nothing                       '専用書込コマンド
    Protected ReaderSql As String = ""                               'OPEN中のコマンド
    Protected IsDisposed As Boolean = False                          'コネクションの dispose を行なったかどうか
    ''' <summary>
    ''' True only when this instance opened its own connections from a string. CloseConnections
    ''' disposes connections only then, so a connection passed in stays open for its owner.
    ''' </summary>
    Protected OwnsConnection As Boolean = False
    Protected Transaction As OdbcTransaction = Nothing               'トランザクションオブジェクト
    ''' <summary>
    ''' ReleaseResources reads this flag to decide whether to commit before closing.
    ''' </summary>
    Protected InTransaction As Boolean = False                       'トランザクション中かどうか？
    '-- 対象データテーブル関係
    Protected CurrentTable As String = "dav013"                      'テーブル名
    ''' <summary>
    ''' Only ReadNextRecord sets this True. Every write, ApplyRecord and closing the reader clear
    ''' it.
    ''' </summary>
    Protected HasCurrentRecord As Boolean
    ''' <summary>
    ''' This is the row exactly as read. Its key is what SaveChanges and DeleteCurrent put in their
    ''' WHERE clauses.
    ''' </summary>
    Protected LoadedRecord As Record = Nothing                       'レコード受け渡し用
    ''' <summary>
    ''' This is the baseline for UpdatePendingChanges and UpsertPending. SelectRecord, InsertRecord
    ''' and successful pending updates set it.
    ''' </summary>
    Protected SavedRecord As Record = Nothing                        'レコード受け渡し用
    Protected EscapeMode As Integer = 1
    Protected OutputMode As Integer = 1
    Protected LastMessageText As String = ""
    '-- コンストラクタ
    Protected SqlHelper As New BackupSettings
    ''' <summary>
    ''' A String argument opens two owned connections. Any other non-Nothing object is cast to
    ''' OdbcConnection. Nothing shows a message and returns before InitializeCommand, so Command
    ''' stays Nothing. A blank table name keeps the default.
    ''' </summary>
    Public Sub New(ByRef pObj As Object, Optional ByVal pttblnm As String = "")
        ' The result of each setup step is assigned to rtn and not inspected, so construction goes
        ' on to InitializeCommand even after a failed open.
        Dim rtn As Integer = 0

        If IsNothing(pObj) Then
            MessageBox.Show("DBI/O ClsODBC_dav013 New Error" & vbCrLf & vbCrLf & _
                            "Newで、指定されている接続情報(pObj)は、Nothing です。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If pttblnm.Trim = "" Then
        Else
            CurrentTable = pttblnm.Trim
        End If

        ' Only a String argument is treated as a connection string. Anything else goes through
        ' CType, which throws InvalidCastException if the object is not an OdbcConnection.
        If Type.GetTypeCode(pObj.GetType) = TypeCode.String Then 'DB接続文字列
            ConnectionText = CStr(pObj)
            rtn = OpenConnection(ActiveConnection, ConnectionText)    '文字列でコールされたら、ここで接続する
            rtn = OpenConnection(SecondaryConnection, ConnectionText)     '専用コネクション
            ' Ownership is set only on the string path. CloseConnections therefore leaves a
            ' connection object supplied by the caller open.
            OwnsConnection = True
        Else
            ' Both fields get the same caller-owned object.
            ActiveConnection = CType(pObj, OdbcConnection)
            SecondaryConnection = CType(pObj, OdbcConnection)
        End If

        'コマンドの生成
        rtn = InitializeCommand()
    End Sub
    ''' <summary>
    ''' The table name stays at its default, and OwnsConnection stays False.
    ''' </summary>
    Public Sub New(ByRef pCnct As OdbcConnection)
        ActiveConnection = pCnct
        SecondaryConnection = pCnct

        Dim rtn As Integer = InitializeCommand()
    End Sub
    Public Sub New(ByRef pCnct As OdbcConnection, ByVal pttblnm As String)
        If pttblnm.Trim = "" Then
        Else
            CurrentTable = pttblnm.Trim
        End If
        ActiveConnection = pCnct
        SecondaryConnection = pCnct
        Dim rtn As Integer = InitializeCommand()
    End Sub

    ''' <summary>
    ''' Two separate connections are opened from the same string, one for reading and one for
    ''' writing. OwnsConnection is set only after InitializeCommand, but nothing in between reads
    ''' it.
    ''' </summary>
    Public Sub New(ByVal pCnpath As String)
        Dim rtn As Integer = 0
        ConnectionText = pCnpath
        rtn = OpenConnection(ActiveConnection, pCnpath)    '文字列でコールされたら、ここで接続する
        rtn = OpenConnection(SecondaryConnection, pCnpath)     '専用コネクション

        rtn = InitializeCommand()
        OwnsConnection = True
    End Sub
    Public Sub New(ByVal pCnpath As String, ByVal pttblnm As String)
        If pttblnm.Trim = "" Then
        Else
            CurrentTable = pttblnm.Trim
        End If
        Dim rtn As Integer = 0
        ConnectionText = pCnpath
        rtn = OpenConnection(ActiveConnection, pCnpath)    '文字列でコールされたら、ここで接続する
        rtn = OpenConnection(SecondaryConnection, pCnpath)     '専用コネクション

        rtn = InitializeCommand()
        OwnsConnection = True
    End Sub
    ''' <summary>
    ''' An open transaction is committed, not rolled back, before closing. An exception skips
    ''' setting IsDisposed, so a later call tries again.
    ''' </summary>
    Public Overridable Sub ReleaseResources(Optional ByVal pTransaction As Boolean = False)
        Try
            If IsDisposed = False Then
                If InTransaction Then TryCommit()
                ' Steps run in a fixed order: commit, then close the reader, then dispose both
                ' commands, then close the connections. Any exception is swallowed by the empty
                ' Catch.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                    DataReader.Close()
                End If
                If ReaderCommand IsNot Nothing Then
                    ReaderCommand.Dispose()
                End If
                If Command IsNot Nothing Then
                    Command.Dispose()
                End If
                CloseConnections()
            End If
            ' This is reached only if every step above succeeded. A second call then skips all the
            ' cleanup.
            IsDisposed = True
        Catch ex As Exception
        End Try
    End Sub
    Public ReadOnly Property ConnectionString() As String
        Get
            Return ConnectionText
        End Get
    End Property
    ''' <summary>
    ''' This is the write-side connection; PrimaryConnection is the reader side.
    ''' </summary>
    Public ReadOnly Property Connection() As OdbcConnection
        Get
            Return SecondaryConnection
        End Get
    End Property
    Public ReadOnly Property PrimaryConnection() As OdbcConnection
        Get
            Return ActiveConnection
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return VersionText
        End Get
    End Property
    ''' <summary>
    ''' A blank value is ignored and the current table name is kept.
    ''' </summary>
    Public Property TableName() As String
        Get
            Return CurrentTable
        End Get
        Set(ByVal value As String)
            If value.Trim = "" Then
            Else
                CurrentTable = value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' No range check is made, so any integer is stored.
    ''' </summary>
    Public Property EscapeModeValue() As Integer
        Get
            Return EscapeMode
        End Get
        Set(ByVal value As Integer)
            EscapeMode = value
        End Set
    End Property
    Public Property OutputModeValue() As Integer
        Get
            Return OutputMode
        End Get
        Set(ByVal value As Integer)
            OutputMode = value
        End Set
    End Property
    Public ReadOnly Property LastMessage() As String
        Get
            Return LastMessageText
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            ' This always reports False, whatever the connection or table.
            Return False
        End Get
    End Property
    ''' <summary>
    ''' This goes through InitializeCommand, so it discards CurrentRecord, LoadedRecord and the read
    ''' flag. An existing Command is kept, not rebuilt.
    ''' </summary>
    Public Sub Reinitialize()
        InitializeCommand()
    End Sub
    '-- DBのクローズ
    Public Sub CloseConnections()
        ' With a caller-supplied connection this does nothing. For owned connections each one is
        ' closed only if it is not already closed, then disposed.
        If OwnsConnection Then
            If ActiveConnection IsNot Nothing AndAlso ActiveConnection.State <> ConnectionState.Closed Then
                ActiveConnection.Close()
            End If
            If ActiveConnection IsNot Nothing Then
                ActiveConnection.Dispose()
            End If
            If SecondaryConnection IsNot Nothing AndAlso SecondaryConnection.State <> ConnectionState.Closed Then
                SecondaryConnection.Close()
            End If
            If SecondaryConnection IsNot Nothing Then
                SecondaryConnection.Dispose()
            End If
        End If
    End Sub
    '-- データリーダーオープン
    Public Function OpenReader(ByRef sql As String) As Integer
        Return OpenDataReader(sql)
    End Function
    '-- データリーダーの次データ(イベントドリブン用)
    Public Function ReadNext() As Integer
        Return ReadNextRecord()
    End Function
    '-- データリーダークローズ
    Public Function CloseReader() As Integer
        Return CloseDataReader()
    End Function
    Public Function CountRecords(ByVal condition As String) As Integer
        Return SelectCount(condition)
    End Function
    Public Function InsertCurrent() As Integer
        ' Unlike InsertRecord, this does not move the SavedRecord baseline.
        Return InsertRow(CurrentRecord)
    End Function
    ''' <summary>
    ''' Returns 0 without a database call when CurrentRecord equals LoadedRecord field for field.
    ''' </summary>
    Public Function SaveChanges() As Integer
        ' HasCurrentRecord is the guard. It is False after construction, after ApplyRecord and
        ' after any write, so an update needs a fresh ReadNext first.
        If Not HasCurrentRecord Then
            MsgBox("読み込み動作の前に、アップデートをしようとしています。 ClsODBC_dav013.Update")
            Return NotReadyCode
        End If
        ' VB string "=" treats Nothing and "" as equal, so a field read as Nothing and edited to
        ' "" does not count as a change. For example, if only Parent differs, the comparison fails
        ' and UpdateChangedFields runs.
        If CurrentRecord.SName = LoadedRecord.SName AndAlso _
           CurrentRecord.PCode = LoadedRecord.PCode AndAlso _
           CurrentRecord.Folder = LoadedRecord.Folder AndAlso _
           CurrentRecord.Parent = LoadedRecord.Parent AndAlso _
           CurrentRecord.DelFlag = LoadedRecord.DelFlag Then
            Return 0
        End If
        Return UpdateChangedFields()
    End Function
    ''' <summary>
    ''' No read check is made here, so this is the write path to use after ApplyRecord.
    ''' </summary>
    Public Function Upsert() As Integer
        Return UpsertRow(CurrentRecord)
    End Function
    Public Function DeleteCurrent() As Integer
        If Not HasCurrentRecord Then
            MsgBox("読込操作を行なっていないので、削除できません。" & vbCrLf & "又は、既に、削除済みです。on ClsODBC_dav013.drDelete")
            Return NotReadyCode
        End If
        Return DeleteByCurrentKey()
    End Function
    '-- トランザクション開始
    Public Function BeginTransaction() As Integer
        Return BeginTransactionCore()
    End Function
    '-- トランザクション終了
    Public Function CommitTransaction() As Integer
        Return TryCommit()
    End Function
    Public Function RollbackTransaction() As Integer
        Return TryRollback()
    End Function

#Region "DBI/O"
    ''' <summary>
    ''' LoadedRecord is cleared, so SaveChanges and DeleteCurrent refuse until the next read. Use
    ''' InsertCurrent or Upsert after this.
    ''' </summary>
    Public Sub ApplyRecord(ByRef rsv As Record)
        ResetRecord(LoadedRecord)
        HasCurrentRecord = False
        CopyRecord(rsv, CurrentRecord)
    End Sub
    ''' <summary>
    ''' This copies LoadedRecord over CurrentRecord, undoing edits made since the last read.
    ''' </summary>
    Public Sub RevertRecord()
        CopyRecord(LoadedRecord, CurrentRecord)
    End Sub
    Public Function ExistsBySql(ByVal sql As String) As Integer
        Return CountBySql(sql)
    End Function
    Public Function ExistsKey(ByVal s_name As String, ByVal p_code As String, ByVal Folder As String) As Integer
        Return CountMatches(s_name, p_code, Folder)
    End Function
    '-- 書込
    Public Function InsertRecord(ByRef rsv As Record) As Integer
        Dim rtn As Integer = InsertRow(rsv)
        ' The baseline moves only when the insert reports a positive count. Zero or a status code
        ' leaves the previous SavedRecord in place.
        If rtn > 0 Then SavedRecord = rsv
        Return rtn
    End Function
    '-- 更新
    Public Function UpdateRecord(ByRef rsv As Record) As Integer
        ' Unlike the pending variants, this leaves SavedRecord untouched.
        Return UpdateRow(rsv)
    End Function
    Public Function UpsertRecord(ByRef rsv As Record) As Integer
        Return UpsertRow(rsv)
    End Function
    ''' <summary>
    ''' Stops at the first negative result, leaving earlier rows already written. On success it
    ''' returns the array length, not the affected rows.
    ''' </summary>
    Public Function UpsertRecord(ByRef rsv() As Record) As Integer
        ' An empty array makes no calls and returns 0. For example, with three records where the
        ' second call returns FailureCode, the first row stays written, FailureCode is returned,
        ' and the third is never tried.
        For i As Integer = 0 To rsv.Length - 1
            Dim rtn As Integer = UpsertRow(rsv(i))
            If rtn < 0 Then
                Return rtn
            End If
        Next
        Return rsv.Length
    End Function
    ''' <summary>
    ''' This overload shows the error text in a message box on a negative result. The overload below
    ''' hands it back through message instead.
    ''' </summary>
    Public Function ExecuteSql(ByVal sql As String) As Integer
        Dim rtn As Integer
        Dim msg As String = ""
        rtn = 0
        rtn = RunNonQuery(sql, msg)
        If rtn < 0 Then
            MsgBox(msg)
        End If
        Return rtn
    End Function
    Public Function ExecuteSql(ByVal sql As String, ByRef message As String) As Integer
        Return RunNonQuery(sql, message)
    End Function
    Public Function GetRecordByKey(ByVal s_name As String, ByVal p_code As String, ByVal Folder As String, ByRef rsv As Record) As Integer
        Dim rtn As Integer
        Dim sql As String = ""
        ' The table name is concatenated into the text, but the key values go in as "?"
        ' parameters. Their order in SetTextParameters must match s_name, p_code, folder.
        sql = "select * from " & CurrentTable & " "
        sql = sql & " where s_name = ?"
        sql = sql & "   and p_code = ?"
        sql = sql & "   and folder = ?"
        SetTextParameters(LimitText(s_name.Trim, 50), LimitText(p_code.Trim, 20), LimitText(Folder.Trim, 255))
        ' The Finally makes ClearTextParameters run whether SelectRecord returns or throws.
        Try
            rtn = SelectRecord(sql, rsv)
        Finally
            ClearTextParameters()
        End Try
        Return rtn
    End Function
    Public Function GetRecordBySql(ByVal sql As String, ByRef rsv As Record) As Integer
        Return SelectRecord(sql, rsv)
    End Function
    '-- 更新
    Public Function UpdatePendingChanges(ByRef rsv As Record) As Integer
        ' An all-Nothing SavedRecord means no baseline. DeleteRecord and DeleteByKey setting it to
        ' Nothing restore that state, because Nothing for a Structure is its default value.
        If SavedRecord.Equals(New Record()) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav013.UpdateSQL", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return NotReadyCode
        End If
        Dim rtn As Integer = UpdateChangedRow(rsv, SavedRecord)
        ' After a positive update, rsv becomes the baseline, so the next call compares against
        ' what was just written.
        If rtn > 0 Then SavedRecord = rsv
        Return rtn
    End Function
    Public Function UpsertPending(ByRef rsv As Record) As Integer
        ' Unlike UpdatePendingChanges, no empty-baseline check is made, and an all-Nothing
        ' SavedRecord is passed through as is.
        Dim rtn As Integer = UpsertChangedRow(rsv, SavedRecord)
        If rtn > 0 Then SavedRecord = rsv
        Return rtn
    End Function
    '-- 削除
    Public Function DeleteRecord(ByRef rsv As Record, Optional ByVal direct As Boolean = True) As Integer
        Dim rtn As Integer = DeleteRow(rsv)
        ' With direct False, the baseline survives a successful delete.
        If rtn > 0 And direct Then SavedRecord = Nothing
        Return rtn
    End Function
    '-- 削除
    Public Function DeleteByKey(ByVal s_name As String, ByVal p_code As String, ByVal Folder As String, Optional ByVal direct As Boolean = True) As Integer
        Dim rtn As Integer = DeleteRowByKey(s_name, p_code, Folder)
        If rtn > 0 And direct Then SavedRecord = Nothing
        Return rtn
    End Function
    '-- 取得
    Public Function GetValue(ByVal sql As String, Optional ByVal mode As Integer = 1, Optional ByRef errText As String = Nothing) As Object
        ' Only a Nothing result is mapped: mode 2 gives 0, mode 1 (the default) gives "", and any
        ' other mode returns Nothing. Any non-Nothing object, including DBNull.Value, is returned
        ' unchanged.
        Dim rVal As Object = SelectValueSql(sql, errText)
        If IsNothing(rVal) Then
            Select Case mode
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return rVal
            End Select
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' This maps a Nothing result in the same way as GetValue. The column name and key are handed
    ''' to SelectValueByKey.
    ''' </summary>
    Public Function GetValueByKey(ByVal column As String, ByVal s_name As String, ByVal p_code As String, ByVal Folder As String, Optional ByVal mode As Integer = 1, Optional ByRef errText As String = Nothing) As Object
        Dim rVal As Object = SelectValueByKey(column, s_name, p_code, Folder, errText)
        If IsNothing(rVal) Then
            Select Case mode
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return rVal
            End Select
        End If
        Return rVal
    End Function

    Public Function BuildValueText() As String
        Return BuildValueTextFor(CurrentRecord)
    End Function
    Public Function BuildValueText(ByRef rsv As Record) As String
        Return BuildValueTextFor(rsv)
    End Function
    '-- 構造体データのクリア
    Public Sub ClearRecord(ByRef rsv As Record)
        ResetRecord(rsv)
    End Sub
    '-- 構造体データのクリア
    Public Sub ClearRecord(ByRef rsv() As Record)
        For i As Integer = 0 To rsv.Length - 1
            ResetRecord(rsv(i))
        Next
    End Sub
    '-- データ読込　リーダー使用
    Public Sub LoadRecord(ByRef reader As OdbcDataReader, ByRef rsv As Record)
        ReadRecordFields(reader, rsv)
    End Sub
    '-- データ読込　リーダー使用
    Public Function GetRecordArray(ByVal sql As String, ByRef rsv() As Record, Optional ByRef errText As String = Nothing) As Integer
        Return ReadRecordArray(sql, rsv, errText)
    End Function
    Public Function CreateTable() As String
        Return RunCreateTable()
    End Function
    Public Function DropTable() As String
        Return RunDropTable()
    End Function
#End Region
#Region "内部関数"
    ''' <summary>
    ''' The record state is cleared before the command is ensured, so Reinitialize and every
    ''' constructor start with no current row.
    ''' </summary>
    Protected Function InitializeCommand() As Integer
        ResetRecord(CurrentRecord)
        ResetRecord(LoadedRecord)
        HasCurrentRecord = False

        Return CreateCommand()
    End Function
    ''' <summary>
    ''' The Command is created once and reused by later calls, always on SecondaryConnection.
    ''' </summary>
    Protected Function CreateCommand() As Integer
        Try
            ' The Is Nothing test makes repeat calls reuse the existing Command instead of
            ' replacing it.
            If Command Is Nothing Then
                Command = New OdbcCommand("", SecondaryConnection)
            End If
        Catch ex As Exception
            If Command IsNot Nothing Then
                Command.Dispose()
            End If
            MsgBox("書き込み用コマンドの生成に失敗しました on ClsODBC_dav013._CmdWt生成  Table=dav013  " & vbCrLf & ex.ToString)
            ' The constructors and Reinitialize ignore this return value, so after a failure
            ' Command may remain Nothing and later writes depend on it.
            Return FailureCode
        End Try
        ' A success result of 1 is returned whether the command was just built or already existed.
        Return 1
    End Function
#End Region
End Class
