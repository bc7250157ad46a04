' Reads and writes rows of a 13-column table (dav011 unless another name is given) over ODBC,
' keyed on s_name, p_code, QinTime and fullfname, and maps each row to the DataRecord structure.
' Two kinds of state drive the class. The forward reader (OpenReaderSql, ReadNext, CloseReader)
' snapshots each row into OriginalRecord and CurrentRecord, and SaveIfChanged, DeleteCurrent and
' RestoreCurrent work from that snapshot. PendingRecord is filled by keyed loads and inserts so
' that UpdatePending and SavePending send only changed columns. Every statement except the reader
' query is built as literal SQL text and run through the single shared WriteCommand, and failures
' come back as the negative constants below.
Imports System.Data.Odbc

''' <summary>
''' DBI/O ODBC版 dav011テーブルInOut
'''   KEY:s_name(text 50)
'''   KEY:p_code(text 20)
'''   KEY:QinTime(text 15)
'''   KEY:fullfname(text 255)
'''   tmpfname(text 255)
'''   WkFg(long)
'''   FileFolderFG(long)
'''   StartTime(text 15)
'''   dav011_yo01(text 100)
'''   dav011_yo02(text 100)
'''   dav011_yo03(text 255)
'''   dav011_yo04(text 255)
'''   dav011_yo05(text 255)
''' </summary>
''' <remarks></remarks>
Partial Public Class OdbcRecordGateway

    ' Property-Const
    Private Const VersionText As String = "1.1.0.4, 2015/07/08 20:00"

    ' テーブル定義-Const
    Public Const DefaultBufferSize As Integer = 13    ' フィールド数
    Public Const RecordDelimiter As String = "~!" ' データ区切り文字（カンマにしたいが）
    ''' <summary>
    ''' Column order here is the order InsertRecordSql writes its VALUES in, so a column added,
    ''' removed or moved must change in both places. The 13 names also match the 13 fields of
    ''' DataRecord and the DefaultBufferSize count of 13.
    ''' </summary>
    Public Const AllColumnList As String = "(s_name" & _
                                 ",p_code" & _
                                 ",QinTime" & _
                                 ",fullfname" & _
                                 ",tmpfname" & _
                                 ",WkFg" & _
                                 ",FileFolderFG" & _
                                 ",StartTime" & _
                                 ",dav011_yo01" & _
                                 ",dav011_yo02" & _
                                 ",dav011_yo03" & _
                                 ",dav011_yo04" & _
                                 ",dav011_yo05" & _
                                 ")"
    ''' <summary>
    ''' These are the same four columns that form the primary key in both CREATE TABLE builders and
    ''' that every single-row WHERE clause in this class spells out by hand.
    ''' </summary>
    Public Const KeyColumnList As String = "s_name " & _
                                  ", p_code " & _
                                  ", QinTime " & _
                                  ", fullfname"

    ' Instance-Const
    ' 未設定
    Public Const ErrorCodeGeneral As Integer = -90000000
    ' 未設定
    Public Const ErrorCodeSecondary As Integer = -90000001

    ' 明示的に読込をしていない
    Public Const ErrorCodeNotReady As Integer = -99000001
    ' エラー
    Public Const ErrorCodeException As Integer = -99999999

    ' Class-Class
    Public CurrentRecord As DataRecord

    ' Class-Const
    Protected Const DoubleQuote As String = """"
    Protected Const SingleQuote As String = "'"
    Protected Const Comma As String = ","

    ' Class-Const
    Protected Const UseLegacyMode As Boolean = False

    ' Class-Property
    Protected TruncateThreshold As Integer = 9999

    ' Class-Property
    Protected UseAltEscaping As Boolean = False
    ''' <summary>
    ''' Passed unchanged as the second argument of every SqlHelper.EscapeQuotes call.
    ''' UseAltEscaping, above, chooses SqlHelper.TrimByBytes over TrimToLength in EscapeAndTruncate,
    ''' and both flags default to False.
    ''' </summary>
    Protected QuoteEscapeFlag As Boolean = False

    ' Class-Variables
    Protected ReadConnectionHandle As OdbcConnection = Nothing
    ''' <summary>
    ''' OpenReader creates a new command on the read connection for each query, and
    ''' CloseReaderAndClear and Dispose dispose it; every other statement goes through WriteCommand
    ''' instead.
    ''' </summary>
    Protected ReadCommand As OdbcCommand = Nothing
    ''' <summary>
    ''' This is the forward cursor that ReadNextRecord advances; when it is Nothing or closed,
    ''' ReadNext returns ErrorCodeNotReady.
    ''' </summary>
    Protected DataReader As OdbcDataReader = Nothing
    ''' <summary>
    ''' Only the string constructors set this, so ConnectionString returns an empty string when an
    ''' OdbcConnection was passed in.
    ''' </summary>
    Protected ConnectionText As String = ""
    ''' <summary>
    ''' This is either a second connection opened from the same string as the read one, or the very
    ''' same object as ReadConnectionHandle when a connection was handed in. OpenReader tests which
    ''' case holds before joining a transaction.
    ''' </summary>
    Protected WriteConnectionHandle As OdbcConnection = Nothing
    ''' <summary>
    ''' A single reusable command serves every write, count, scalar and non-cursor read. Each method
    ''' overwrites CommandText before executing, and BeginTransactionCore enlists this command, so
    ''' everything routed through it joins an open transaction.
    ''' </summary>
    Protected WriteCommand As OdbcCommand = Nothing
    ''' <summary>
    ''' Holds the text of the last reader query so that OpenReader can include it in its failure
    ''' message.
    ''' </summary>
    Protected LastSql As String = ""
    Protected IsDisposed As Boolean = False
    ''' <summary>
    ''' True only when this object opened the connections from a string. CloseConnections closes and
    ''' disposes them only then, and a caller-supplied connection is left open.
    ''' </summary>
    Protected OwnsConnections As Boolean = False
    ''' <summary>
    ''' Set together with InTransaction by BeginTransactionCore; commit or rollback clears
    ''' InTransaction, and Dispose commits anything still open.
    ''' </summary>
    Protected Transaction As OdbcTransaction = Nothing
    Protected InTransaction As Boolean = False
    ''' <summary>
    ''' The constructors and the TableName setter replace this only with a name that is non-blank
    ''' after trimming, and all SQL reads it at build time.
    ''' </summary>
    Protected Table As String = "dav011"
    ''' <summary>
    ''' True only between a successful ReadNextRecord and the next write, reader open or close,
    ''' LoadRecord or ResetState. SaveIfChanged and DeleteCurrent refuse to run while it is False.
    ''' </summary>
    Protected IsLoaded As Boolean ' 読込後、データが変更せず

    ''' <summary>
    ''' Holds the row last fetched by ReadNextRecord. Its key fields form the WHERE clause of
    ''' UpdateChangedFields and DeleteLoadedRecord, and RestoreCurrent copies it back over
    ''' CurrentRecord.
    ''' </summary>
    Protected OriginalRecord As DataRecord = New DataRecord
    ''' <summary>
    ''' This is the last row known to be in the table for the keyed path. ReadSingleRecord fills it,
    ''' successful InsertRecord, UpdatePending and SavePending replace it, and deletes with blnClear
    ''' empty it. Its strings start as Nothing, which UpdatePending treats as "nothing loaded yet".
    ''' </summary>
    Protected PendingRecord As DataRecord = New DataRecord
    ''' <summary>
    ''' Passed to SqlHelper.FormatOutputText for every text field in FormatRecordCsv, and exposed as
    ''' EscapeMode.
    ''' </summary>
    Protected EscapeLevel As Integer = 1
    ''' <summary>
    ''' FormatRecordCsv reads this through QuoteMode: 0 leaves text unquoted, 3 also quotes the two
    ''' numeric fields, and any other value quotes text only.
    ''' </summary>
    Protected QuoteLevel As Integer = 1

    Protected LastError As String = ""
    ''' <summary>
    ''' Every escaping, trimming, WHERE-building, database-type and connection-string step in this
    ''' class is delegated to this one instance.
    ''' </summary>
    Protected SqlHelper As BackupSettings = New BackupSettings

    ''' <summary>
    ''' ReadMacAddressLimit and WriteMacAddressLimit store their value under this section and the
    ''' key below, further scoped by the running assembly's name.
    ''' </summary>
    Protected Const SettingSection As String = "DBIO_ODBC"
    Protected Const MacAddressKey As String = "MaxMacAddress"

    ''' <summary>
    '''   フォーマット済み最終エラーメッセージ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastErrorMessage() As String
        Get
            Return LastError
        End Get
    End Property

    ''' <summary>
    '''   常に False
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsBatch() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Accepts either a connection string or an OdbcConnection. A string opens two separate
    ''' connections from it and marks them owned. Any other object is cast to OdbcConnection and
    ''' used for both reads and writes, so an object of another type throws InvalidCastException at
    ''' the cast. A blank or omitted table name keeps dav011.
    ''' </summary>
    Public Sub New(ByRef as_capiObj As Object,
                   Optional ByVal by_newTblName As String = "")
        ' エラーパラメタ用
        Dim result As Integer = 0

        ' チェック
        If IsNothing(as_capiObj) Then
            ' Returning here skips ResetState, so WriteCommand is never created and
            ' CurrentRecord's strings stay Nothing for this instance.
            MessageBox.Show("DBI/O ClsODBC_dav011 New Error" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                    "Newで、指定されている接続情報(pObj)は、Nothing です。", "",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' テーブルを書き換え
        If by_newTblName.Trim <> "" Then
            Table = by_newTblName.Trim
        End If

        ' Type.GetTypeCode separates a String argument from everything else, and a string is taken
        ' as an ODBC connection string.
        If Type.GetTypeCode(as_capiObj.GetType) = TypeCode.String Then
            ' Connection-String モード
            ConnectionText = CStr(as_capiObj)

            ' Both results are discarded. A failed open shows its own message box and leaves that
            ' handle as Nothing, and construction carries on regardless.
            result = OpenConnection(Me.ReadConnectionHandle, ConnectionText, Nothing)
            result = OpenConnection(Me.WriteConnectionHandle, ConnectionText, Nothing)

            ' Set only on this path, so CloseConnections closes what was opened here but never a
            ' connection handed in by the caller.
            OwnsConnections = True
        Else
            ' OdbcConnection has Read and Write Consection
            ReadConnectionHandle = CType(as_capiObj, OdbcConnection)
            WriteConnectionHandle = CType(as_capiObj, OdbcConnection)
        End If

        ' Clears CurrentRecord and OriginalRecord and creates WriteCommand. It must run after the
        ' handles are assigned, because the command binds to whatever write connection exists at
        ' that moment.
        result = ResetState()

    End Sub

    ''' <summary>
    ''' Shares one caller-owned connection for reads and writes. OwnsConnections stays False, so
    ''' CloseConnections and Dispose leave that connection open.
    ''' </summary>
    Public Sub New(ByRef capiCn As OdbcConnection)
        ' エラーパラメタ用
        Dim result As Integer

        Me.ReadConnectionHandle = capiCn
        Me.WriteConnectionHandle = capiCn
        result = ResetState()
        Return
    End Sub

    ''' <summary>
    ''' Works like the single-connection constructor, but first replaces the table name when the
    ''' given name is not blank after trimming.
    ''' </summary>
    Public Sub New(ByRef capiCn As OdbcConnection, ByVal by_newTblName As String)
        ' エラーパラメタ用
        Dim result As Integer

        ' テーブルを書き換え
        If by_newTblName.Trim <> "" Then
            Table = by_newTblName.Trim
        End If

        Me.ReadConnectionHandle = capiCn
        Me.WriteConnectionHandle = capiCn
        result = ResetState()
        Return
    End Sub

    ''' <summary>
    ''' Opens two connections from the string, one for the reader and one for WriteCommand, and owns
    ''' both. An open failure is reported by message box and is not returned to the caller.
    ''' </summary>
    Public Sub New(ByVal as_connSt As String)
        ' エラーパラメタ用
        Dim result As Integer = 0

        ConnectionText = as_connSt

        result = OpenConnection(Me.ReadConnectionHandle, as_connSt, Nothing)
        result = OpenConnection(Me.WriteConnectionHandle, as_connSt, Nothing)

        result = ResetState()

        OwnsConnections = True
        Return
    End Sub

    ''' <summary>
    ''' Works like the string constructor, but applies the table name when it is not blank after
    ''' trimming.
    ''' </summary>
    Public Sub New(ByVal as_connSt As String, ByVal by_newTblName As String)
        ' テーブルを書き換え
        If by_newTblName.Trim <> "" Then
            Table = by_newTblName.Trim
        End If

        ' エラーパラメタ用
        Dim result As Integer = 0

        ConnectionText = as_connSt

        result = OpenConnection(Me.ReadConnectionHandle, as_connSt, Nothing)
        result = OpenConnection(Me.WriteConnectionHandle, as_connSt, Nothing)

        result = ResetState()

        OwnsConnections = True
        Return
    End Sub

    ''' <summary>
    ''' Commits, rather than rolls back, a transaction that is still open, then closes the reader,
    ''' disposes both commands and closes owned connections. Every exception is swallowed.
    ''' IsDisposed is set only at the end of the Try, so a repeat call skips the work only when an
    ''' earlier one got that far.
    ''' </summary>
    Public Overridable Sub Dispose(Optional ByVal abln As Boolean = False)
        Try
            If Not Me.IsDisposed Then
                If Me.InTransaction Then
                    ' The commit comes first, while the write connection is still open. Closing
                    ' the connection with the transaction pending would lose the uncommitted work.
                    CommitTransactionCore()
                End If
                If Not Me.DataReader Is Nothing Then
                    If Not Me.DataReader.IsClosed Then
                        Me.DataReader.Close()
                    End If
                End If
                If Not Me.ReadCommand Is Nothing Then
                    Me.ReadCommand.Dispose()
                End If
                If Not Me.WriteCommand Is Nothing Then
                    Me.WriteCommand.Dispose()
                End If
                ' This does nothing for connections passed in by the caller, because
                ' OwnsConnections is False for them.
                CloseConnections()
            End If
            Me.IsDisposed = True
        Catch ex As Exception
            ' エラーでも実行されてしまった時にも大丈夫
        End Try
    End Sub

    ''' <summary>
    ''' Returns the string given to a string constructor, or an empty string when a connection
    ''' object was supplied.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Return ConnectionText
        End Get
    End Property
    ''' <summary>
    ''' Returns the same object as ReadConnection when a single connection was handed to the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property WriteConnection() As OdbcConnection
        Get
            Return Me.WriteConnectionHandle
        End Get
    End Property
    Public ReadOnly Property ReadConnection() As OdbcConnection
        Get
            Return Me.ReadConnectionHandle
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return VersionText
        End Get
    End Property
    ''' <summary>
    ''' Blank or whitespace-only values are ignored, so the name never becomes empty. A change
    ''' affects only SQL built afterwards, including the reader query on the next OpenReaderSql.
    ''' </summary>
    Public Property TableName() As String
        Get
            Return Me.Table
        End Get
        Set(ByVal Value As String)
            If Value.Trim <> "" Then
                Me.Table = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' There is no range check; the value goes straight to SqlHelper.FormatOutputText for each text
    ''' field.
    ''' </summary>
    Public Property EscapeMode() As Integer
        Get
            Return EscapeLevel
        End Get
        Set(ByVal Value As Integer)
            EscapeLevel = Value
        End Set
    End Property
    ''' <summary>
    ''' The values 0, 3 and anything else select the three quoting styles applied in
    ''' FormatRecordCsv.
    ''' </summary>
    Public Property QuoteMode() As Integer
        Get
            Return QuoteLevel
        End Get
        Set(ByVal Value As Integer)
            QuoteLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears CurrentRecord and OriginalRecord and drops the loaded flag, but leaves an open
    ''' DataReader and any transaction alone. WriteCommand is created only if it does not yet exist.
    ''' </summary>
    Public Sub Reinitialize()
        ResetState()
    End Sub

    ''' <summary>
    ''' オープンしたコネクションをクローズする
    ''' </summary>
    ''' <remarks>アプリケーション終了時に呼び出す</remarks>
    Public Sub CloseConnections()
        ' Owned connections are closed only when not already closed, then disposed. The fields
        ' keep their references afterwards, so the handles must not be reused after this call.
        If Me.OwnsConnections Then
            If Not Me.ReadConnectionHandle Is Nothing Then
                If Me.ReadConnectionHandle.State <> ConnectionState.Closed Then
                    Me.ReadConnectionHandle.Close()
                End If
            End If
            If Not Me.ReadConnectionHandle Is Nothing Then
                Me.ReadConnectionHandle.Dispose()
            End If
            If Not Me.WriteConnectionHandle Is Nothing Then
                If Me.WriteConnectionHandle.State <> ConnectionState.Closed Then
                    Me.WriteConnectionHandle.Close()
                End If
            End If
            If Not Me.WriteConnectionHandle Is Nothing Then
                Me.WriteConnectionHandle.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the forward cursor. It returns 1 when rows exist, 0 when there are none (the reader is
    ''' then already closed) and ErrorCodeException after a message box on failure.
    ''' </summary>
    Public Function OpenReaderSql(ByRef as_Where As String) As Integer
        Dim result As Integer

        result = OpenReader(as_Where)
        Return result
    End Function

    ''' <summary>
    ''' Fetches the next row into OriginalRecord and CurrentRecord and returns 1. At the end it
    ''' returns 0 after closing the reader, and it returns ErrorCodeNotReady when no reader is open.
    ''' A typical loop is: If OpenReaderSql(w) = 1 Then Do While ReadNext() = 1 ... Loop.
    ''' </summary>
    Public Function ReadNext() As Integer
        Dim result As Integer

        result = ReadNextRecord()
        Return result
    End Function

    ''' <summary>
    ''' This also clears CurrentRecord and OriginalRecord and the loaded flag, so copy out anything
    ''' needed before closing.
    ''' </summary>
    Public Function CloseReader() As Integer
        Dim result As Integer

        result = CloseReaderAndClear()
        Return result
    End Function

    ''' <summary>
    ''' No error string is passed, so a failure shows a dialog and returns ErrorCodeException; a
    ''' zero or NULL count returns 0.
    ''' </summary>
    Public Function CountMatching(ByVal as_Where As String) As Integer
        Return CountWhere(as_Where, Nothing)
    End Function

    ''' <summary>
    ''' Inserts CurrentRecord as a new row and returns 1 on success. Unlike InsertRecord, it leaves
    ''' PendingRecord unchanged.
    ''' </summary>
    Public Function InsertCurrent() As Integer
        Return InsertRecordSql(Me.CurrentRecord)
    End Function

    ''' <summary>
    ''' Writes back edits made to CurrentRecord after ReadNext. It compares all thirteen fields with
    ''' the OriginalRecord snapshot and returns 0 without touching the database when every one
    ''' matches. Otherwise UpdateChangedFields sends only the differing columns and returns the
    ''' affected-row count.
    ''' </summary>
    Public Function SaveIfChanged() As Integer
        ' 対象レコード選択済み == 先読み後変更されていない
        If Not Me.IsLoaded Then
            ' Without a fetched row, OriginalRecord holds empty keys and would not identify the
            ' intended row, so the call is refused with ErrorCodeNotReady.
            MsgBox("読み込み動作の前に、アップデートをしようとしています。 " & _
                          "ClsODBC_dav011.Update")
            Return ErrorCodeNotReady
        End If
        ' 変更が無いならば、アップデートは不要
        If Me.CurrentRecord.Name = Me.OriginalRecord.Name AndAlso _
           Me.CurrentRecord.Code = Me.OriginalRecord.Code AndAlso _
           Me.CurrentRecord.QinTime = Me.OriginalRecord.QinTime AndAlso _
           Me.CurrentRecord.FullFileName = Me.OriginalRecord.FullFileName AndAlso _
           Me.CurrentRecord.TmpFileName = Me.OriginalRecord.TmpFileName AndAlso _
           Me.CurrentRecord.WkFlag = Me.OriginalRecord.WkFlag AndAlso _
           Me.CurrentRecord.FileFolderFlag = Me.OriginalRecord.FileFolderFlag AndAlso _
           Me.CurrentRecord.StartTime = Me.OriginalRecord.StartTime AndAlso _
           Me.CurrentRecord.Extra01 = Me.OriginalRecord.Extra01 AndAlso _
           Me.CurrentRecord.Extra02 = Me.OriginalRecord.Extra02 AndAlso _
           Me.CurrentRecord.Extra03 = Me.OriginalRecord.Extra03 AndAlso _
           Me.CurrentRecord.Extra04 = Me.OriginalRecord.Extra04 AndAlso _
           Me.CurrentRecord.Extra05 = Me.OriginalRecord.Extra05 Then
            Return 0
        End If
        ' update
        Return UpdateChangedFields()

    End Function
    ''' <summary>
    ''' Upserts CurrentRecord by its four keys: it inserts when no such row exists and rewrites
    ''' every column otherwise. No prior read is needed.
    ''' </summary>
    Public Function SaveCurrent() As Integer
        Dim result As Integer
        result = SaveRecordSql(Me.CurrentRecord)
        Return result
    End Function
    ''' <summary>
    ''' Deletes the row last fetched by ReadNext, found by OriginalRecord's keys. A successful
    ''' delete clears IsLoaded, so a second call in a row returns ErrorCodeNotReady.
    ''' </summary>
    Public Function DeleteCurrent() As Integer
        ' 対象レコード選択済み == データリーダーで取り出し済み ?
        If Not Me.IsLoaded Then
            MsgBox("読込操作を行なっていないので、削除できません。" & Chr(13) & Chr(10) & "又は、既に、削除済みです。" & _
                         "on ClsODBC_dav011.drDelete")
            Return ErrorCodeNotReady
        End If

        Return DeleteLoadedRecord()

    End Function

    ''' <summary>
    ''' Returns 1 when a transaction starts, 0 when one is already open (there is no nesting) and
    ''' ErrorCodeException when the driver refuses.
    ''' </summary>
    Public Function BeginTransaction() As Integer
        Dim result As Integer

        result = BeginTransactionCore()
        Return result

    End Function

    ''' <summary>
    ''' Returns 1 after committing and 0 when no transaction is open. A failed commit returns
    ''' ErrorCodeException after a dialog and leaves InTransaction True.
    ''' </summary>
    Public Function CommitTransaction() As Integer
        Dim result As Integer

        result = CommitTransactionCore()
        Return result

    End Function

    ''' <summary>
    ''' Returns 1 after rolling back and 0 when no transaction is open. A failed rollback returns
    ''' ErrorCodeException and leaves InTransaction True.
    ''' </summary>
    Public Function RollbackTransaction() As Integer
        Dim result As Integer

        result = RollbackTransactionCore()
        Return result

    End Function

    ''' <summary>
    ''' Places a caller-supplied record in CurrentRecord for InsertCurrent or SaveCurrent.
    ''' OriginalRecord is cleared and IsLoaded dropped, so SaveIfChanged and DeleteCurrent refuse
    ''' this record until a row is fetched through ReadNext.
    ''' </summary>
    Public Sub LoadRecord(ByRef capiKey As DataRecord)
        ResetRecord(Me.OriginalRecord)
        IsLoaded = False
        CopyRecord(capiKey, Me.CurrentRecord)
        Return
    End Sub
    ''' <summary>
    ''' Undoes edits to CurrentRecord by copying back the snapshot taken by ReadNextRecord. After a
    ''' reader close both records are empty, so the result is empty too.
    ''' </summary>
    Public Sub RestoreCurrent()
        CopyRecord(Me.OriginalRecord, Me.CurrentRecord)
        Return
    End Sub
    ''' <summary>
    ''' as_sql must be a complete statement whose first column is numeric, such as select count(*).
    ''' The call returns that number when it is at least 1, 0 otherwise, and ErrorCodeException
    ''' after a dialog on failure.
    ''' </summary>
    Public Function ExistsBySql(ByVal as_sql As String) As Integer
        Dim result As Integer

        result = ExistsSql(as_sql)

        Return result
    End Function

    ''' <summary>
    ''' Returns the number of rows matching the four keys, each trimmed and passed through
    ''' EscapeAndTruncate with width 50, 20, 15 or 255. With the primary key in place the result is
    ''' 0 or 1.
    ''' </summary>
    Public Function ExistsByKeys(ByVal as_s_name As String, _
                         ByVal as_p_code As String, _
                         ByVal as_QinTime As String, _
                         ByVal as_fullfname As String) As Integer
        Dim result As Integer

        result = CheckExistsKeyed(as_s_name, as_p_code, as_QinTime, as_fullfname)

        Return result
    End Function

    ''' <summary>
    ''' On success, PendingRecord receives a copy of the inserted record (DataRecord is a
    ''' structure), so UpdatePending can follow with a diff against it.
    ''' </summary>
    Public Function InsertRecord(ByRef cl_WkRec As DataRecord) As Integer
        Dim result As Integer

        result = InsertRecordSql(cl_WkRec)
        ' 更新OKならば、UpdateDataのクリア
        If result > 0 Then
            PendingRecord = cl_WkRec
        End If

        Return result

    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose keys equal the record's own trimmed keys. The key
    ''' columns are set to values that already match, so this call cannot move a row to new keys.
    ''' </summary>
    Public Function UpdateRecord(ByRef capiField As DataRecord) As Integer
        Return UpdateRecordSql(capiField)
    End Function

    ''' <summary>
    ''' Inserts when CheckExists finds no row with the record's keys and rewrites every column
    ''' otherwise. A negative existence result is passed straight back.
    ''' </summary>
    Public Function SaveRecord(ByRef capiField As DataRecord) As Integer
        Return SaveRecordSql(capiField)
    End Function

    ''' <summary>
    ''' Saves each element in order and stops at the first negative result, returning it. Rows saved
    ''' before that failure stay written unless an enclosing transaction is rolled back. On success
    ''' it returns the element count, not affected rows, so an empty array gives 0.
    ''' </summary>
    Public Function SaveRecords(ByRef capiField() As DataRecord) As Integer
        Dim i As Integer
        Dim result As Integer

        For i = 0 To capiField.Length - 1
            result = SaveRecordSql(capiField(i))
            If result < 0 Then
                Return result
            End If
        Next

        Return capiField.Length

    End Function

    ''' <summary>
    ''' Runs a statement and returns its affected-row count, with small negative driver results
    ''' turned into 0. On failure it shows the full error text and returns ErrorCodeException.
    ''' </summary>
    Public Function ExecuteSql(ByVal as_sql As String) As Integer
        Dim result As Integer
        Dim errMsg As String

        errMsg = ""
        result = 0
        result = ExecuteNonQuerySql(as_sql, errMsg)

        If result < 0 Then
            MsgBox(errMsg)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Works the same, but the error text comes back in as_retMsg, which is set to empty on
    ''' success, instead of being shown.
    ''' </summary>
    Public Function ExecuteSql(ByVal as_sql As String,
                           ByRef as_retMsg As String) As Integer
        Return ExecuteNonQuerySql(as_sql, as_retMsg)
    End Function

    ''' <summary>
    ''' Reads one row by its four keys into capiField and also copies it into PendingRecord. It
    ''' returns 1 when found, 0 when absent (capiField is then left as it was) and
    ''' ErrorCodeException on error.
    ''' </summary>
    Public Function LoadByKeys(ByVal as_s_name As String, _
                           ByVal as_p_code As String, _
                           ByVal as_QinTime As String, _
                           ByVal as_fullfname As String, _
                           ByRef capiField As DataRecord) As Integer
        Dim result As Integer
        Dim sql As String = ""

        ' Each key is trimmed and passed through EscapeAndTruncate with the same width
        ' InsertRecordSql uses for that column, so a key is looked up the way it was written.
        sql = "select * from " & Table & " "
        sql = sql & " where s_name" & " = '" & EscapeAndTruncate(as_s_name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & EscapeAndTruncate(as_p_code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & EscapeAndTruncate(as_QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & EscapeAndTruncate(as_fullfname.Trim, 255) & "'"
        result = ReadSingleRecord(sql, capiField)

        Return result
    End Function

    ''' <summary>
    ''' as_where must be a full SELECT, and only its first row is mapped. Columns the query does not
    ''' return keep the empty values ResetRecord gave them.
    ''' </summary>
    Public Function LoadBySql(ByVal as_where As String, ByRef capiField As DataRecord) As Integer
        Return ReadSingleRecord(as_where, capiField)
    End Function

    ''' <summary>
    ''' Sends only the columns where capiField differs from PendingRecord and finds the row by
    ''' PendingRecord's keys, so key columns can be changed this way. For example, with
    ''' PendingRecord.WkFlag = 0 and capiField.WkFlag = 2 and everything else equal, the statement
    ''' is Update dav011 Set WkFg= 2 where s_name = ... and the call returns 1.
    ''' </summary>
    Public Function UpdatePending(ByRef capiField As DataRecord) As Integer
        Dim result As Integer

        ' PendingRecord's strings are Nothing until a keyed load or an insert fills them, and
        ' until then there is no row to diff against.
        If IsNothing(PendingRecord.Name) OrElse IsNothing(PendingRecord.Code) OrElse _
           IsNothing(PendingRecord.QinTime) OrElse IsNothing(PendingRecord.FullFileName) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 " & _
                 "on dav011.UpdateSQL", "", _
                 MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ErrorCodeNotReady
        End If

        ' Only when at least one row changed does PendingRecord become capiField, so an immediate
        ' identical call finds no difference and returns 0.
        result = UpdateDiffRecord(capiField, PendingRecord)
        If result > 0 Then
            PendingRecord = capiField
        End If

        Return result
    End Function

    ''' <summary>
    ''' Inserts capiField when its keys are absent and otherwise diffs it against PendingRecord. The
    ''' diff only makes sense when PendingRecord holds that same row, for example after LoadByKeys
    ''' with those keys.
    ''' </summary>
    Public Function SavePending(ByRef capiField As DataRecord) As Integer
        Dim result As Integer

        result = SaveAgainstPending(capiField, PendingRecord)
        If result > 0 Then
            PendingRecord = capiField
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes by the record's trimmed keys and returns the number of rows removed. When that
    ''' number is above 0 and blnClear is True, PendingRecord is replaced by an emptied record.
    ''' </summary>
    Public Function DeleteRecord(ByRef capiField As DataRecord, _
                           Optional ByVal blnClear As Boolean = True) As Integer
        Dim result As Integer

        result = DeleteRecordSql(capiField)

        If result > 0 And blnClear Then
            PendingRecord = New DataRecord
            ResetRecord(PendingRecord)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Works like DeleteRecord but takes the four key values directly. A delete that matches
    ''' nothing returns 0 and leaves PendingRecord as it was.
    ''' </summary>
    Public Function DeleteByKeys(ByVal as_s_name As String, _
                           ByVal as_p_code As String, _
                           ByVal as_QinTime As String, _
                           ByVal as_fullfname As String, _
                           Optional ByVal blnClear As Boolean = True) As Integer
        Dim result As Integer

        result = DeleteByKeysSql(as_s_name, as_p_code, as_QinTime, as_fullfname)

        If result > 0 And blnClear Then
            PendingRecord = New DataRecord
            ResetRecord(PendingRecord)
        End If

        Return result

    End Function

    ''' <summary>
    ''' SQLの結果の先頭値を取り出し
    ''' </summary>
    ''' <param name="as_Where"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueOrDefault(ByVal as_Where As String, _
                            Optional ByVal by_valType As Integer = 1, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Object
        Dim value As Object

        ' as_Where is run as a complete statement. When the scalar comes back as Nothing (no row,
        ' or an error), by_valType picks the substitute: 2 gives 0, 1 (the default) gives "", and
        ' anything else returns Nothing. A SQL NULL arrives as DBNull.Value, which IsNothing does
        ' not count as Nothing, so it is returned unchanged.
        value = ExecuteScalarSql(as_Where, by_ErrMsg)

        If IsNothing(value) Then
            Select Case by_valType
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return value
            End Select
        Else
            Return value
        End If

    End Function

    Public Function GetValueByKeys(ByVal as_vnm As String, _
                            ByVal as_s_name As String, _
                            ByVal as_p_code As String, _
                            ByVal as_QinTime As String, _
                            ByVal as_fullfname As String, _
                            Optional ByVal by_valType As Integer = 1, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Object
        Dim value As Object

        ' as_vnm is placed verbatim in the SELECT list and may be any column or expression. The
        ' row is found by the four trimmed keys, and the Nothing substitution works as in
        ' GetValueOrDefault.
        value = GetColumnValue(as_vnm, as_s_name, as_p_code, as_QinTime, as_fullfname, by_ErrMsg)

        If IsNothing(value) Then
            Select Case by_valType
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return value
            End Select
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Formats CurrentRecord as one comma-separated line, applying QuoteMode and EscapeMode.
    ''' </summary>
    Public Function ToCsv() As String
        Return FormatRecordCsv(Me.CurrentRecord)
    End Function

    Public Function ToCsv(ByRef capiData As DataRecord) As String
        Return FormatRecordCsv(capiData)
    End Function

    ''' <summary>
    ''' Sets every text field to "" and both flags to 0 in the caller's variable.
    ''' </summary>
    Public Sub ClearRecord(ByRef capiData As DataRecord)
        ResetRecord(capiData)
        Return
    End Sub

    ''' <summary>
    ''' Clears every element in place; an empty array is left untouched.
    ''' </summary>
    Public Sub ClearRecord(ByRef capiData() As DataRecord)
        Dim i As Integer = 0
        Dim start As Integer = 0
        For i = start To capiData.Length - 1
            ResetRecord(capiData(i))
        Next
        Return

    End Sub

    ''' <summary>
    ''' Maps the reader's current row into capiField. The caller must already have called Read on
    ''' the reader.
    ''' </summary>
    Public Sub FillRecord(ByRef as_Reader As OdbcDataReader, _
                             ByRef capiField As DataRecord)
        MapRecordFields(as_Reader, capiField)
        Return
    End Sub

    ''' <summary>
    ''' as_where is a complete SELECT. The array is rebuilt with one element per row and the row
    ''' count is returned. No rows gives an empty array and 0; an error gives an empty array and
    ''' ErrorCodeException.
    ''' </summary>
    Public Function LoadRecords(ByVal as_where As String, _
                         ByRef capiField() As DataRecord, _
                         Optional ByRef by_ErrMsg As String = Nothing) As Integer
        Return LoadRecordArray(as_where, capiField, by_ErrMsg)
    End Function

    ''' <summary>
    ''' Returns an empty string on success and otherwise the error text or a message naming the
    ''' unsupported database.
    ''' </summary>
    Public Function CreateTable() As String
        Return CreateTableForDatabase()
    End Function

    Public Function DropTable() As String
        Return DropTableSql()
    End Function

    ''' <summary>
    ''' Called by Reinitialize and by every constructor that gets past its argument check. It
    ''' returns CreateWriteCommand's result, which every caller discards.
    ''' </summary>
    Protected Function ResetState() As Integer
        ResetRecord(CurrentRecord)
        ResetRecord(OriginalRecord)
        IsLoaded = False

        Return CreateWriteCommand()

    End Function

    ''' <summary>
    ''' The command is created only once, so it stays bound to the write connection present at the
    ''' first call. It returns 1, or ErrorCodeException after a dialog.
    ''' </summary>
    Protected Function CreateWriteCommand() As Integer
        ' CmdWt 生成
        Try
            If WriteCommand Is Nothing Then
                WriteCommand = New OdbcCommand("", Me.WriteConnectionHandle)
            End If
        Catch ex As Exception
            If Not WriteCommand Is Nothing Then
                WriteCommand.Dispose()
            End If
            MsgBox("書き込み用コマンドの生成に失敗しました " & _
                         "on ClsODBC_dav011._CmdWt生成  " & _
                "Table=" & "dav011" & "  " & _
                         ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' NoInlining and NoOptimization keep each of these two methods as its own call frame and
    ''' compile it without JIT optimisation.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining _
                                          Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Protected Function ReadMacAddressLimit() As String
        Dim value As String

        ' Reads the value stored under SettingSection, the running assembly's name and
        ' MacAddressKey through StartupModule.Sync.GetSetting, with "0" as the default when
        ' nothing is stored.
        value = CStr(StartupModule.Sync.GetSetting(SettingSection, My.Application.Info.AssemblyName, MacAddressKey, "0"))

        Return value

    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining _
                                          Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Protected Function WriteMacAddressLimit(ByVal as_newVal As String) As Integer
        Dim result As Integer = 0

        ' Stores as_newVal under the same section, assembly name and key that ReadMacAddressLimit
        ' reads, and returns whatever SaveSetting returns.
        result = StartupModule.Sync.SaveSetting(SettingSection, My.Application.Info.AssemblyName, MacAddressKey, as_newVal)

        Return result

    End Function
    ''' <summary>
    ''' Every width used in this class (15 to 255) is below TruncateThreshold (9999), so the width
    ''' branch always runs here. With UseAltEscaping the value goes through SqlHelper.TrimByBytes,
    ''' otherwise through TrimToLength, before EscapeQuotes. Only a width of 9999 or more skips the
    ''' width step.
    ''' </summary>
    Protected Function EscapeAndTruncate(ByVal as_str As String, _
                                ByVal by_strlen As Integer) As String
        If by_strlen < TruncateThreshold Then
            If UseAltEscaping Then
                Return SqlHelper.EscapeQuotes(SqlHelper.TrimByBytes(as_str, by_strlen, Nothing), QuoteEscapeFlag)
            Else
                Return SqlHelper.EscapeQuotes(SqlHelper.TrimToLength(as_str, by_strlen), QuoteEscapeFlag)
            End If
        Else
            Return SqlHelper.EscapeQuotes(as_str, QuoteEscapeFlag)
        End If

    End Function
    ''' <summary>
    ''' SqlHelper.SplitCondition splits as_where, and only its third part, rebuilt by BuildWhere, is
    ''' appended to the count query; the database name and the second part are not used. The result
    ''' is the count, 0 for a zero or NULL scalar, or ErrorCodeException.
    ''' </summary>
    Protected Function CountWhere(ByVal as_where As String, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Integer
        Dim count As Integer
        Dim dbName As String = ""   ' DB名
        Dim scalar As Object
        Dim sql As String
        Dim partSql1 As String = ""   ' 部分SQL
        Dim partSql2 As String = ""   ' 部分SQL
        sql = ""
        Try
            SqlHelper.SplitCondition(as_where, dbName, partSql1, partSql2)

            sql = "Select count(*) " & _
            " from " & Table & " " & _
           SqlHelper.BuildWhere(partSql2)

            ' The count runs on WriteCommand, so it sees rows written in an open transaction.
            Me.WriteCommand.CommandText = sql
            scalar = Me.WriteCommand.ExecuteScalar()
            If scalar = 0 Then
                Return 0
            End If
            If IsDBNull(scalar) Then
                Return 0
            End If
            count = CInt(scalar)

        Catch ex As Exception
            Dim errMsg As String = "データ件数の取得に失敗しました。 " & _
                             "on  ClsODBC_ProductMaster._SelectCount" & _
             Chr(13) & Chr(10) & _
             sql & Chr(13) & Chr(10) & _
             ex.ToString
            ' A caller that passes any string, even an empty one, receives the message. Passing
            ' Nothing, the default, shows it in a dialog instead.
            If Not by_ErrMsg Is Nothing Then
                by_ErrMsg = errMsg
            Else
                MessageBox.Show(errMsg, "", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return ErrorCodeException
        End Try
        Return count
    End Function

    ''' <summary>
    '''   テーブルのレコードをセレクト
    ''' </summary>
    ''' <param name="as_Where"></param>
    ''' <returns>
    '''   0:リーダーがからっぽ / 1:オープン正常
    '''   ErrorCodeException:エラー
    ''' </returns>
    ''' <remarks>
    '''   呼出後 ReadNext() にてレコードを読み込む
    '''   必ず、呼出後 Close する事
    ''' </remarks>
    Protected Function OpenReader(ByRef as_Where As String) As Integer
        ' エラー番号退避用
        Dim closeResult As Integer = 0
        Try
            ' Closing first releases any earlier cursor and also clears CurrentRecord,
            ' OriginalRecord and IsLoaded, so every reader starts from an empty state.
            closeResult = CloseReaderAndClear()
            ' BuildReaderSql receives the condition and the table name, and the resulting text is
            ' kept in LastSql for the error message below.
            LastSql = SqlHelper.BuildReaderSql(as_Where, Table)
            ' データリーダーを生成
            ReadCommand = New OdbcCommand(LastSql, ReadConnectionHandle)
            ' ADO.NET rejects a command on a connection with a pending local transaction unless
            ' the command's Transaction is set. The reader therefore joins only when it shares the
            ' write connection; on a separate read connection it runs outside the transaction.
            If InTransaction AndAlso ReadConnectionHandle Is WriteConnectionHandle Then ReadCommand.Transaction = Transaction
            DataReader = ReadCommand.ExecuteReader
        Catch ex As Exception
            closeResult = CloseReaderAndClear()
            MsgBox("データリーダーのオープンに失敗しました " & _
                         "on ClsODBC_dav011._drOpen " & _
                 "Table=" & "dav011" & "  " & _
                         ControlChars.CrLf & _
                         LastSql & ControlChars.CrLf & _
                         ex.ToString)
            Return ErrorCodeException
        End Try
        ' オープンは成功した
        ' データ件数を確認
        If Me.DataReader.HasRows = False Then
            ' An empty result closes the reader immediately. Callers should treat 0 as done and
            ' not call ReadNext, which would return ErrorCodeNotReady.
            closeResult = CloseReaderAndClear()
            ' データ件数なし
            Return 0
        End If
        Me.IsLoaded = False    ' 次まだ move てない
        Return 1
    End Function

    ''' <summary>
    '''   テーブルのレコードをフェッチする
    ''' </summary>
    ''' <returns>
    '''   ErrorCodeException:DBエラー発生
    '''   ErrorCodeNotReady:リーダーがクローズ済み
    '''   1:正常 and GetDataOK
    '''   0:データなし
    ''' </returns>
    ''' <remarks></remarks>
    Protected Function ReadNextRecord() As Integer
        Dim closeResult As Integer = 0
        ' A reader closed by end of data, by an error or by CloseReader makes this return
        ' ErrorCodeNotReady rather than 0.
        If Me.DataReader Is Nothing OrElse Me.DataReader.IsClosed Then
            Return ErrorCodeNotReady
        End If
        Try
            If Me.DataReader.Read Then
                ' The row goes into OriginalRecord first and is then copied to CurrentRecord, so
                ' later edits to CurrentRecord can be compared with, or reverted to, the fetched
                ' values.
                MapRecordFields(Me.DataReader, Me.OriginalRecord)
                CopyRecord(Me.OriginalRecord, Me.CurrentRecord)
                Me.IsLoaded = True
                Return 1
            Else
                ' Reaching the end closes the reader and clears both records, so CurrentRecord no
                ' longer holds the last row once 0 is returned.
                closeResult = CloseReaderAndClear()
                Return 0
            End If
        Catch ex As Exception
            closeResult = CloseReaderAndClear()
            MsgBox("次レコードの取得に失敗しました " & _
                         "on ClsODBC_dav011._drNext " & _
            "Table=" & "dav011" & "  " & _
                         ControlChars.CrLf & _
                         ex.ToString)
            Return ErrorCodeException
        End Try
    End Function

    ''' <summary>
    ''' データリーダーをクローズし、カレントをクリアする
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CloseReaderAndClear() As Integer
        ' Records are cleared on both the success and the failure path, so the loaded state never
        ' outlives the cursor. The method also returns 1 when there was nothing to close.
        Try
            If Not Me.DataReader Is Nothing Then
                If Not Me.DataReader.IsClosed Then
                    Me.DataReader.Close()
                End If
            End If
            If Not Me.ReadCommand Is Nothing Then
                Me.ReadCommand.Dispose()
            End If
            ResetRecord(Me.CurrentRecord)
            ResetRecord(Me.OriginalRecord)
            Me.IsLoaded = False
            Return 1
        Catch ex As Exception
            MsgBox("データリーダーのクローズに失敗しました。 " & _
                         "on ClsODBC_dav011._drClose " & _
            "Table=" & "dav011" & "  " & _
                         ControlChars.CrLf & _
                         ex.ToString)
            ResetRecord(Me.CurrentRecord)
            ResetRecord(Me.OriginalRecord)
            Me.IsLoaded = False
            Return ErrorCodeException
        End Try
    End Function

    ''' <summary>
    ''' テーブルのレコードをアップデートする
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function UpdateChangedFields() As Integer
        ' コマンドバッファ
        Dim prefix As String = "Update " & Table & " " & "Set "
        ' 文字バッファ件数
        Dim count As Integer = 0
        ' エラーメッセージ
        Dim errMsg As String = ""
        Dim lastChar As String = ""
        Dim sql As String = ""   ' 一時バッファ

        ' Each differing field appends "column= value," with text quoted and escaped and flags as
        ' bare numbers; Extra05, the last column, appends no comma. For example, if only WkFlag
        ' changed from 0 to 3, the list is "WkFg= 3,", which the trailing-comma step turns into
        ' "WkFg= 3".
        If Me.CurrentRecord.Name <> Me.OriginalRecord.Name Then
            sql = sql & "s_name= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Name, 50) & "',"
        End If
        If Me.CurrentRecord.Code <> Me.OriginalRecord.Code Then
            sql = sql & "p_code= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Code, 20) & "',"
        End If
        If Me.CurrentRecord.QinTime <> Me.OriginalRecord.QinTime Then
            sql = sql & "QinTime= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.QinTime, 15) & "',"
        End If
        If Me.CurrentRecord.FullFileName <> Me.OriginalRecord.FullFileName Then
            sql = sql & "fullfname= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.FullFileName, 255) & "',"
        End If
        If Me.CurrentRecord.TmpFileName <> Me.OriginalRecord.TmpFileName Then
            sql = sql & "tmpfname= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.TmpFileName, 255) & "',"
        End If
        If Me.CurrentRecord.WkFlag <> Me.OriginalRecord.WkFlag Then
            sql = sql & "WkFg= " & _
                "" & CStr(Me.CurrentRecord.WkFlag) & ","
        End If
        If Me.CurrentRecord.FileFolderFlag <> Me.OriginalRecord.FileFolderFlag Then
            sql = sql & "FileFolderFG= " & _
                "" & CStr(Me.CurrentRecord.FileFolderFlag) & ","
        End If
        If Me.CurrentRecord.StartTime <> Me.OriginalRecord.StartTime Then
            sql = sql & "StartTime= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.StartTime, 15) & "',"
        End If
        If Me.CurrentRecord.Extra01 <> Me.OriginalRecord.Extra01 Then
            sql = sql & "dav011_yo01= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Extra01, 100) & "',"
        End If
        If Me.CurrentRecord.Extra02 <> Me.OriginalRecord.Extra02 Then
            sql = sql & "dav011_yo02= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Extra02, 100) & "',"
        End If
        If Me.CurrentRecord.Extra03 <> Me.OriginalRecord.Extra03 Then
            sql = sql & "dav011_yo03= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Extra03, 255) & "',"
        End If
        If Me.CurrentRecord.Extra04 <> Me.OriginalRecord.Extra04 Then
            sql = sql & "dav011_yo04= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Extra04, 255) & "',"
        End If
        If Me.CurrentRecord.Extra05 <> Me.OriginalRecord.Extra05 Then
            sql = sql & "dav011_yo05= " & _
                "'" & EscapeAndTruncate(Me.CurrentRecord.Extra05, 255) & "'"
        End If
        sql = sql.Trim
        ' SaveIfChanged calls this only after finding a difference, so sql is never empty when its
        ' last character is taken.
        lastChar = sql.Substring(sql.Length - 1, 1)
        If lastChar = "," Then
            sql = sql.Substring(0, sql.Length - 1)
        End If
        ' 更新項目がなければ、アップデートは発行しない
        If sql = "" Then Return 0
        sql = prefix & sql
        ' where
        sql = sql & " where s_name" & " = '" & _
                EscapeAndTruncate(OriginalRecord.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(OriginalRecord.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(OriginalRecord.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(OriginalRecord.FullFileName.Trim, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"
        ' 実行
        count = ExecuteNonQuerySql(sql, errMsg)

        ' On failure IsLoaded stays True and OriginalRecord keeps the snapshot, so the caller may
        ' adjust CurrentRecord and call SaveIfChanged again.
        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' 次まだ move てない
        Return count
    End Function

    ''' <summary>
    '''   読込済みのレコードを削除する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function DeleteLoadedRecord() As Integer
        ' The row is found by OriginalRecord rather than CurrentRecord, so edits to the current
        ' keys do not change which row is deleted. Returns the number of rows removed.
        Dim sql As String = ""
        Dim count As Integer = 0
        Dim errMsg As String = ""   ' バッファ
        sql = ""
        ' テーブル、カラム、Where
        sql = sql & "Delete " & _
        "from " & Table & " " & _
        " where s_name" & " = '" & _
                EscapeAndTruncate(OriginalRecord.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(OriginalRecord.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(OriginalRecord.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(OriginalRecord.FullFileName.Trim, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"
        count = ExecuteNonQuerySql(sql, errMsg)
        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If
        Me.IsLoaded = False    ' まだ次の DB の read をしてないカレントは不正
        Return count
    End Function
    Protected Function BeginTransactionCore() As Integer
        ' Returns 0 when a transaction is already open. WriteCommand joins it here, and OpenReader's
        ' command joins it when it shares the write connection.
        If InTransaction Then
            Return 0
        End If
        Try
            ' The transaction is started on the write connection only. The failure path returns
            ' ErrorCodeException without showing a message.
            Me.Transaction = Me.WriteConnectionHandle.BeginTransaction()
            WriteCommand.Transaction = Me.Transaction
            InTransaction = True
            Return 1
        Catch ex As Exception
            Return ErrorCodeException
        End Try

    End Function
    Protected Function CommitTransactionCore() As Integer
        If Not InTransaction Then
            Return 0
        End If
        Try
            ' InTransaction is cleared only after a successful commit, so after a failure it stays
            ' True and RollbackTransaction can still be attempted.
            Me.Transaction.Commit()
            InTransaction = False
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 " & _
                         "on ClsODBC_dav011._CommitTransaction" & _
                         ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try

    End Function
    Protected Function RollbackTransactionCore() As Integer
        If Not InTransaction Then
            Return 0
        End If
        Try
            Me.Transaction.Rollback()
            InTransaction = False
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 " & _
                         "on ClsODBC_dav011._RollbackTransaction" & _
                         ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try

    End Function


#Region "構造体関連メソッド"
    ''' <summary>
    ''' Puts every field into the empty state used throughout the class: "" for text and 0 for the
    ''' two flags. Key-building code calls Trim on these strings, which needs them to be
    ''' non-Nothing.
    ''' </summary>
    Protected Sub ResetRecord(ByRef clField As DataRecord)
        With clField
            .Name = ""
            .Code = ""
            .QinTime = ""
            .FullFileName = ""
            .TmpFileName = ""
            .WkFlag = 0
            .FileFolderFlag = 0
            .StartTime = ""
            .Extra01 = ""
            .Extra02 = ""
            .Extra03 = ""
            .Extra04 = ""
            .Extra05 = ""
        End With
    End Sub
    ''' <summary>
    ''' Copies every one of the thirteen fields from the first argument into the second, so both
    ''' hold equal values afterwards.
    ''' </summary>
    Protected Sub CopyRecord(ByRef capiFld As DataRecord, ByRef capiRet As DataRecord)
        capiRet.Name = capiFld.Name
        capiRet.Code = capiFld.Code
        capiRet.QinTime = capiFld.QinTime
        capiRet.FullFileName = capiFld.FullFileName
        capiRet.TmpFileName = capiFld.TmpFileName
        capiRet.WkFlag = capiFld.WkFlag
        capiRet.FileFolderFlag = capiFld.FileFolderFlag
        capiRet.StartTime = capiFld.StartTime
        capiRet.Extra01 = capiFld.Extra01
        capiRet.Extra02 = capiFld.Extra02
        capiRet.Extra03 = capiFld.Extra03
        capiRet.Extra04 = capiFld.Extra04
        capiRet.Extra05 = capiFld.Extra05
    End Sub
    ''' <summary>
    ''' Resets the target first, then reads each of the 13 columns by name. A NULL becomes "" for
    ''' text or 0 for the flags, and other values go through CStr or CInt.
    ''' </summary>
    Protected Sub MapRecordFields(ByRef as_Reader As OdbcDataReader, ByRef capiField As DataRecord)
        ResetRecord(capiField)
        On Error GoTo L0

        With capiField
            If IsDBNull(as_Reader.Item("s_name")) Then
                .Name = ""
            Else
                .Name = CStr(as_Reader.Item("s_name"))
            End If
            If IsDBNull(as_Reader.Item("p_code")) Then
                .Code = ""
            Else
                .Code = CStr(as_Reader.Item("p_code"))
            End If
            If IsDBNull(as_Reader.Item("QinTime")) Then
                .QinTime = ""
            Else
                .QinTime = CStr(as_Reader.Item("QinTime"))
            End If
            If IsDBNull(as_Reader.Item("fullfname")) Then
                .FullFileName = ""
            Else
                .FullFileName = CStr(as_Reader.Item("fullfname"))
            End If
            If IsDBNull(as_Reader.Item("tmpfname")) Then
                .TmpFileName = ""
            Else
                .TmpFileName = CStr(as_Reader.Item("tmpfname"))
            End If
            If IsDBNull(as_Reader.Item("WkFg")) Then
                .WkFlag = 0
            Else
                .WkFlag = CInt(as_Reader.Item("WkFg"))
            End If
            If IsDBNull(as_Reader.Item("FileFolderFG")) Then
                .FileFolderFlag = 0
            Else
                .FileFolderFlag = CInt(as_Reader.Item("FileFolderFG"))
            End If
            If IsDBNull(as_Reader.Item("StartTime")) Then
                .StartTime = ""
            Else
                .StartTime = CStr(as_Reader.Item("StartTime"))
            End If
            If IsDBNull(as_Reader.Item("dav011_yo01")) Then
                .Extra01 = ""
            Else
                .Extra01 = CStr(as_Reader.Item("dav011_yo01"))
            End If
            If IsDBNull(as_Reader.Item("dav011_yo02")) Then
                .Extra02 = ""
            Else
                .Extra02 = CStr(as_Reader.Item("dav011_yo02"))
            End If
            If IsDBNull(as_Reader.Item("dav011_yo03")) Then
                .Extra03 = ""
            Else
                .Extra03 = CStr(as_Reader.Item("dav011_yo03"))
            End If
            If IsDBNull(as_Reader.Item("dav011_yo04")) Then
                .Extra04 = ""
            Else
                .Extra04 = CStr(as_Reader.Item("dav011_yo04"))
            End If
            If IsDBNull(as_Reader.Item("dav011_yo05")) Then
                .Extra05 = ""
            Else
                .Extra05 = CStr(as_Reader.Item("dav011_yo05"))
            End If
        End With
        Return
L0:
        ' Error 9 is how VB reports an IndexOutOfRangeException, such as a column name the result
        ' does not contain. Execution resumes after the failing statement so the remaining columns
        ' are still mapped. Any other error shows a dialog and leaves the record only partly
        ' filled.
        If Err.Number = 9 Then
            Resume Next
        End If
        MsgBox("構造体セットエラー" & " " & _
                     "on ClsODBC_dav011._SetData" & " " & _
                     "エラー番号=" & CStr(Err.Number) & "：" & Err.ToString)
    End Sub
    ''' <summary>
    ''' by_Rslt is first resized to one element. It is then resized to an empty array (upper bound
    ''' -1) when there are no rows or on error, or grown by one element per row. For example, three
    ''' rows leave indices 0 to 2 and return 3.
    ''' </summary>
    Protected Function LoadRecordArray(ByVal as_where As String, _
                            ByRef by_Rslt() As DataRecord, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Integer
        Dim count As Integer = 0

        ReDim by_Rslt(0)
        ' The message argument is cleared only when the caller supplied one; Nothing means errors
        ' are shown in a dialog.
        If Not by_ErrMsg Is Nothing Then by_ErrMsg = ""

        Dim reader As OdbcDataReader = Nothing
        Try
            ' as_where runs verbatim on WriteCommand, so the read joins an open transaction and
            ' reuses that command's CommandText slot.
            Me.WriteCommand.CommandText = as_where
            reader = Me.WriteCommand.ExecuteReader
            If Not reader.HasRows Then
                ReDim by_Rslt(-1)
                reader.Close()
                Return 0
            End If
            ' データあり
            count = 0
            While reader.Read
                ReDim Preserve by_Rslt(count)
                MapRecordFields(reader, by_Rslt(count))
                count = count + 1
            End While
            reader.Close()
            Return count
        Catch ex As Exception
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If Not by_ErrMsg Is Nothing Then
                by_ErrMsg = "データを構造体配列に読み込むのに失敗しました。 " & _
                             "on ClsODBC_dav011._GetArrSQL" & _
                             ControlChars.CrLf & _
                             as_where & ControlChars.CrLf & _
                             ex.ToString()
            Else
                MsgBox("データを構造体配列に読み込むのに失敗しました。 " & _
                             "on ClsODBC_dav011._GetArrSQL" & _
                             ControlChars.CrLf & _
                             as_where & ControlChars.CrLf & _
                             ex.ToString())
            End If
            ReDim by_Rslt(-1)
            Return ErrorCodeException
        End Try
    End Function
#End Region
#Region "Where-Key関連メソッド"
    ''' <summary>
    ''' Unlike CheckExists, this returns the actual count, which can exceed 1 only when the table
    ''' lacks the four-column primary key.
    ''' </summary>
    Protected Function CheckExistsKeyed(ByVal as_s_name As String, _
                            ByVal as_p_code As String, _
                            ByVal as_QinTime As String, _
                            ByVal as_fullfname As String) As Integer
        Dim result As Integer   ' バッファ
        Dim sql As String = ""   ' SQL文字
        Dim count As Integer = 0    ' 件数
        sql = "select count(*) from " & Table & " " _
             & " where s_name" & " = '" & EscapeAndTruncate(as_s_name.Trim, 50) & "'" _
             & "   and p_code" & " = '" & EscapeAndTruncate(as_p_code.Trim, 20) & "'" _
             & "   and QinTime" & " = '" & EscapeAndTruncate(as_QinTime.Trim, 15) & "'" _
             & "   and fullfname" & " = '" & EscapeAndTruncate(as_fullfname.Trim, 255) & "'"

        sql = sql & ";"
        Try
            Me.WriteCommand.CommandText = sql
            count = CInt(Me.WriteCommand.ExecuteScalar())
            If count < 1 Then
                Return 0
            End If
            result = count
        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました " & _
                         "on ClsODBC_dav011._IsExist" & _
                         ControlChars.CrLf & _
                         sql & ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try
        Return result

    End Function

    ''' <summary>
    ''' as_where must be a complete statement whose scalar converts with CInt. Counts below 1 become
    ''' 0, and failures show a dialog and return ErrorCodeException.
    ''' </summary>
    Protected Function ExistsSql(ByVal as_where As String) As Integer
        Dim result As Integer      ' バッファ
        Dim count As Integer = 0      ' 件数

        Try
            Me.WriteCommand.CommandText = as_where
            count = CInt(Me.WriteCommand.ExecuteScalar())
            If count < 1 Then
                Return 0
            End If
            result = count
        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました " & _
                         "on ClsODBC_dav011._IsExistSQL" & _
                         ControlChars.CrLf & _
                         as_where & ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Any positive count is reported as 1, the value that SaveRecordSql and SaveAgainstPending
    ''' branch on: 0 means insert, 1 means update, and a negative value means error.
    ''' </summary>
    Protected Function CheckExists(ByRef as_Rec As DataRecord) As Integer
        ' テーブルにデータが存在したら 1
        ' なければ 0 をリターンする
        Dim result As Integer      ' バッファ
        Dim sql As String = ""      ' SQL文字
        Dim count As Integer = 0      ' 件数
        sql = ""
        sql = sql & "select count(*) " & _
        " from " & Table & " " & _
        " where s_name" & " = '" & EscapeAndTruncate(as_Rec.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & EscapeAndTruncate(as_Rec.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & EscapeAndTruncate(as_Rec.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & EscapeAndTruncate(as_Rec.FullFileName.Trim, 255) & "'"
        sql = sql & ";"
        Try
            Me.WriteCommand.CommandText = sql
            count = CInt(Me.WriteCommand.ExecuteScalar())
            If count < 1 Then
                Return 0
            End If
            result = 1
        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました " & _
                         "on ClsODBC_dav011._IsExist" & _
                         ControlChars.CrLf & _
                         sql & ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Performs the same check against CurrentRecord's four trimmed keys, returning 1, 0 or
    ''' ErrorCodeException.
    ''' </summary>
    Protected Function CheckExistsCurrent() As Integer
        ' テーブルにデータが存在したら 1
        ' なければ 0 をリターンする

        Dim sql As String = ""      ' SQL文字
        Dim count As Integer = 0      ' 件数
        sql = ""
        sql = sql & "select count(*) " & _
        " from " & Table & " " & _
        " where s_name" & " = '" & EscapeAndTruncate(CurrentRecord.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & EscapeAndTruncate(CurrentRecord.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & EscapeAndTruncate(CurrentRecord.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & EscapeAndTruncate(CurrentRecord.FullFileName.Trim, 255) & "'"
        sql = sql & ";"

        Try
            Me.WriteCommand.CommandText = sql
            count = CInt(Me.WriteCommand.ExecuteScalar())
            If count < 1 Then
                Return 0
            End If
            Return 1
        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました " & _
                         "on ClsODBC_dav011._IsExist" & _
                         ControlChars.CrLf & _
                         sql & ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try

    End Function
#End Region
#Region "Update 関連メソッド"
    ''' <summary>
    ''' テーブルのレコードをインサートする
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function InsertRecordSql(ByRef cl_wk As DataRecord) As Integer
        ' Builds a single INSERT with values in AllColumnList order. Text fields are quoted after
        ' EscapeAndTruncate with their widths, and WkFlag and FileFolderFlag are bare numbers, so
        ' WkFlag = 2 emits "2,". Success returns 1 whatever count the driver reports; failure
        ' returns the negative code after a dialog.
        Dim sql As String = ""   ' バッファ
        Dim count As Integer = 0
        Dim errMsg As String = ""
        sql = ""
        ' テーブル、カラム、Where
        sql = sql & "Insert Into " & Table & " " & AllColumnList & " Values ("

        sql = sql & "'" & EscapeAndTruncate(cl_wk.Name, 50) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Code, 20) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.QinTime, 15) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.FullFileName, 255) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.TmpFileName, 255) & "',"
        sql = sql & "" & CStr(cl_wk.WkFlag) & ","
        sql = sql & "" & CStr(cl_wk.FileFolderFlag) & ","
        sql = sql & "'" & EscapeAndTruncate(cl_wk.StartTime, 15) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Extra01, 100) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Extra02, 100) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Extra03, 255) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Extra04, 255) & "',"
        sql = sql & "'" & EscapeAndTruncate(cl_wk.Extra05, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ");"
        ' 実行
        count = ExecuteNonQuerySql(sql, errMsg)
        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If
        Me.IsLoaded = False    ' 次まだ move てない
        Return 1

    End Function

    ''' <summary>
    ''' テーブルのレコードをアップデートする
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function UpdateRecordSql(ByRef cl_wk As DataRecord) As Integer
        ' コマンドバッファ
        Dim sql As String
        ' 件数バッファ
        Dim count As Integer = 0
        ' 文字バッファ
        Dim errMsg As String
        Dim buffer As String = ""   ' バッファ
        count = 0
        errMsg = ""
        sql = ""
        ' Update テーブル-カラム=''   Where-句
        sql = sql & "Update " & Table & " " & "Set "

        ' SET values go through SqlHelper.bin with each column width and then EscapeQuotes, while
        ' the WHERE keys are trimmed and pass through EscapeAndTruncate. The key columns are
        ' therefore rewritten from the untrimmed field values.
        sql = sql & "s_name= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Name, 50, False), QuoteEscapeFlag) & "',"
        sql = sql & "p_code= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Code, 20, False), QuoteEscapeFlag) & "',"
        sql = sql & "QinTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.QinTime, 15, False), QuoteEscapeFlag) & "',"
        sql = sql & "fullfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.FullFileName, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "tmpfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.TmpFileName, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "WkFg= " & "" & CStr(cl_wk.WkFlag) & ","
        sql = sql & "FileFolderFG= " & "" & CStr(cl_wk.FileFolderFlag) & ","
        sql = sql & "StartTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.StartTime, 15, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo01= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Extra01, 100, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo02= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Extra02, 100, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo03= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Extra03, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo04= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Extra04, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo05= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_wk.Extra05, 255, False), QuoteEscapeFlag) & "'"

        ' where
        sql = sql & " where s_name" & " = '" & _
                EscapeAndTruncate(cl_wk.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(cl_wk.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(cl_wk.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(cl_wk.FullFileName.Trim, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"
        ' 実行
        count = ExecuteNonQuerySql(sql, errMsg)

        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' 次まだ move てない
        Return count

    End Function

    ''' <summary>
    ''' Compares cl_WkRec with by_DbRec field by field and emits only the differing columns. The row
    ''' is found by by_DbRec's keys, which lets key columns change. When nothing differs, no SQL is
    ''' sent and 0 is returned.
    ''' </summary>
    Protected Function UpdateDiffRecord(ByRef cl_WkRec As DataRecord, _
                            ByRef by_DbRec As DataRecord) As Integer
        ' コマンドバッファ
        Dim prefix As String = "Update " & Table & " " & "Set "
        ' 文字バッファ
        Dim buffer As String = ""
        ' 文字バッファ件数
        Dim count As Integer = 0
        ' エラーメッセージ
        Dim errMsg As String
        Dim sql As String = ""   ' バッファ
        errMsg = ""
        If IsNothing(by_DbRec) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 " & _
                 "on dav011._UpdateSQL", "", _
                 MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ErrorCodeNotReady
        End If

        sql = ""
        If cl_WkRec.Name <> by_DbRec.Name Then
            sql = sql & "s_name= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Name, 50, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Code <> by_DbRec.Code Then
            sql = sql & "p_code= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Code, 20, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.QinTime <> by_DbRec.QinTime Then
            sql = sql & "QinTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.QinTime, 15, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.FullFileName <> by_DbRec.FullFileName Then
            sql = sql & "fullfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.FullFileName, 255, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.TmpFileName <> by_DbRec.TmpFileName Then
            sql = sql & "tmpfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.TmpFileName, 255, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.WkFlag <> by_DbRec.WkFlag Then
            sql = sql & "WkFg= " & "" & CStr(cl_WkRec.WkFlag) & ","
        End If

        If cl_WkRec.FileFolderFlag <> by_DbRec.FileFolderFlag Then
            sql = sql & "FileFolderFG= " & "" & CStr(cl_WkRec.FileFolderFlag) & ","
        End If

        If cl_WkRec.StartTime <> by_DbRec.StartTime Then
            sql = sql & "StartTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.StartTime, 15, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Extra01 <> by_DbRec.Extra01 Then
            sql = sql & "dav011_yo01= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Extra01, 100, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Extra02 <> by_DbRec.Extra02 Then
            sql = sql & "dav011_yo02= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Extra02, 100, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Extra03 <> by_DbRec.Extra03 Then
            sql = sql & "dav011_yo03= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Extra03, 255, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Extra04 <> by_DbRec.Extra04 Then
            sql = sql & "dav011_yo04= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Extra04, 255, False), QuoteEscapeFlag) & "',"
        End If

        If cl_WkRec.Extra05 <> by_DbRec.Extra05 Then
            sql = sql & "dav011_yo05= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(cl_WkRec.Extra05, 255, False), QuoteEscapeFlag) & "'"
        End If

        ' Hands the list to SqlHelper.RemoveSuffix with ","; at this point every differing column
        ' except Extra05 has left a trailing comma.
        sql = SqlHelper.RemoveSuffix(sql, ",")

        If sql = "" Then
            '' update 項目なし
            Return 0
        End If

        sql = prefix & sql
        sql = sql & " where s_name" & " = '" & _
                EscapeAndTruncate(by_DbRec.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(by_DbRec.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(by_DbRec.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(by_DbRec.FullFileName.Trim, 255) & "'"
        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"

        count = ExecuteNonQuerySql(sql, errMsg)
        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' まだ次の DB の read をしてないカレントは不正
        Return count
    End Function

    ''' <summary>
    ''' Updates every column of CurrentRecord, finding the row by CurrentRecord's own trimmed keys,
    ''' and builds the statement the same way UpdateRecordSql does.
    ''' </summary>
    Protected Function UpdateCurrentSql() As Integer
        ' コマンドバッファ
        Dim sql As String
        Dim buffer As String = ""   ' バッファ
        Dim count As Integer = 0    ' 件数
        ' 一時バッファ
        Dim errMsg As String = ""
        sql = ""
        buffer = ""

        ' Update テーブル-カラム=''   Where-句
        sql = sql & "Update " & Table & " " & "Set "

        sql = sql & "s_name= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Name, 50, False), QuoteEscapeFlag) & "',"
        sql = sql & "p_code= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Code, 20, False), QuoteEscapeFlag) & "',"
        sql = sql & "QinTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.QinTime, 15, False), QuoteEscapeFlag) & "',"
        sql = sql & "fullfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.FullFileName, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "tmpfname= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.TmpFileName, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "WkFg= " & "" & CStr(CurrentRecord.WkFlag) & ","
        sql = sql & "FileFolderFG= " & "" & CStr(CurrentRecord.FileFolderFlag) & ","
        sql = sql & "StartTime= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.StartTime, 15, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo01= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Extra01, 100, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo02= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Extra02, 100, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo03= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Extra03, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo04= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Extra04, 255, False), QuoteEscapeFlag) & "',"
        sql = sql & "dav011_yo05= " & "'" & SqlHelper.EscapeQuotes(SqlHelper.bin(CurrentRecord.Extra05, 255, False), QuoteEscapeFlag) & "'"

        ' where
        sql = sql & " where s_name" & " = '" & _
                EscapeAndTruncate(CurrentRecord.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(CurrentRecord.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(CurrentRecord.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(CurrentRecord.FullFileName.Trim, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"

        count = ExecuteNonQuerySql(sql, errMsg)

        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' 次まだ move てない
        Return count

    End Function
    ''' <summary>
    ''' Existence decides the statement: a CheckExists result of 0 inserts, 1 rewrites all columns,
    ''' and a negative error code is returned as is. The check and the write are separate
    ''' statements, so they form one unit only inside a transaction.
    ''' </summary>
    Protected Function SaveRecordSql(ByRef as_Input As DataRecord) As Integer
        Dim result As Integer = 0

        result = CheckExists(as_Input)
        If result = 0 Then
            Return InsertRecordSql(as_Input)
        ElseIf result = 1 Then
            Return UpdateRecordSql(as_Input)
        Else
            Return result
        End If
    End Function
    ''' <summary>
    ''' Follows the same existence branching, but an existing row is updated only in the columns
    ''' where clInput differs from clDBData, located by clDBData's keys.
    ''' </summary>
    Protected Function SaveAgainstPending(ByRef clInput As DataRecord,
                            ByRef clDBData As DataRecord) As Integer
        Dim result As Integer = 0
        result = CheckExists(clInput)

        If result = 0 Then
            Return InsertRecordSql(clInput)
        ElseIf result = 1 Then
            Return UpdateDiffRecord(clInput, clDBData)
        Else
            Return result
        End If
    End Function
#End Region
#Region "Delete関連メソッド"
    ''' <summary>
    ''' Deletes by the record's four keys, trimmed and passed through EscapeAndTruncate. It returns
    ''' the number of rows deleted, which is 0 when none matched.
    ''' </summary>
    Protected Function DeleteRecordSql(ByRef as_Rec As DataRecord) As Integer
        ' 内部定義
        Dim sql As String = ""         ' 一時バッファ
        Dim count As Integer = 0          ' 件数バッファ
        Dim errMsg As String = ""         ' 一時バッファ

        sql = ""
        ' テーブル、カラム、Where
        sql = sql & "Delete " & _
        "from " & Table & " " & _
        " where s_name" & " = '" & _
                EscapeAndTruncate(as_Rec.Name.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
                EscapeAndTruncate(as_Rec.Code.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
                EscapeAndTruncate(as_Rec.QinTime.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
                EscapeAndTruncate(as_Rec.FullFileName.Trim, 255) & "'"

        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"
        ' コマンド実行
        count = ExecuteNonQuerySql(sql, errMsg)

        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' まだ次の DB の read をしてないカレントは不正
        Return count

    End Function

    ''' <summary>
    ''' Deletes by four key values given directly, trimmed and passed through EscapeAndTruncate like
    ''' every other key lookup. It returns the number of rows deleted.
    ''' </summary>
    Protected Function DeleteByKeysSql(ByVal as_s_name As String, _
                            ByVal as_p_code As String, _
                            ByVal as_QinTime As String, _
                            ByVal as_fullfname As String) As Integer
        ' 内部定義
        Dim sql As String = ""         ' 一時バッファ
        Dim count As Integer = 0       ' 件数バッファ
        Dim errMsg As String = ""         ' 一時バッファ

        sql = ""
        ' テーブル、カラム、Where
        sql = sql & "Delete " & _
        "from " & Table & " " & _
        " where s_name" & " = '" & EscapeAndTruncate(as_s_name.Trim, 50) & "'" & _
        "   and p_code" & " = '" & EscapeAndTruncate(as_p_code.Trim, 20) & "'" & _
        "   and QinTime" & " = '" & EscapeAndTruncate(as_QinTime.Trim, 15) & "'" & _
        "   and fullfname" & " = '" & EscapeAndTruncate(as_fullfname.Trim, 255) & "'"
        ' SQL文の文末に";" or ";go" が必要なら、ここにコーディング
        sql = sql & ";"
        count = ExecuteNonQuerySql(sql, errMsg)
        If count < 0 Then
            MsgBox(errMsg)
            Return count
        End If

        Me.IsLoaded = False    ' まだ次の DB の read をしてないカレントは不正
        Return count

    End Function
#End Region

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there is no row or an error
    ''' occurs. The message goes to jcErrMsg when one is supplied and otherwise to a dialog.
    ''' </summary>
    Protected Function GetColumnValue(ByVal as_vnm As String, _
                            ByVal as_v01 As String, _
                            ByVal as_v02 As String, _
                            ByVal as_v03 As String, _
                            ByVal as_v04 As String, _
                            Optional ByRef jcErrMsg As String = Nothing) As Object
        If Not jcErrMsg Is Nothing Then jcErrMsg = ""
        Dim value As Object
        Dim sql As String = "select " & as_vnm & " from " & Table & " "

        sql = sql & " where s_name" & " = '" & _
            EscapeAndTruncate(as_v01.Trim, 50) & "'"
        sql = sql & "   and p_code" & " = '" & _
            EscapeAndTruncate(as_v02.Trim, 20) & "'"
        sql = sql & "   and QinTime" & " = '" & _
            EscapeAndTruncate(as_v03.Trim, 15) & "'"
        sql = sql & "   and fullfname" & " = '" & _
            EscapeAndTruncate(as_v04.Trim, 255) & "'"
        Dim scalar As Object
        Try
            Me.WriteCommand.CommandText = sql
            scalar = Me.WriteCommand.ExecuteScalar
            value = scalar
        Catch exception As Exception
            If Not jcErrMsg Is Nothing Then
                jcErrMsg = ("GetValue の実行に失敗しました。 " & "on ClsODBC_dav011._GetValue" & ControlChars.CrLf & sql & ControlChars.CrLf & exception.ToString)
            Else
                MsgBox(("GetValue の実行に失敗しました。 " & "on ClsODBC_dav011._GetValue" & ControlChars.CrLf & sql & ControlChars.CrLf & exception.ToString))
            End If
            value = Nothing
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Runs as_sql verbatim on WriteCommand and returns its first column of the first row, or
    ''' Nothing on error. by_ErrMsg is cleared first when supplied.
    ''' </summary>
    Protected Function ExecuteScalarSql(ByVal as_sql As String, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Object

        If Not by_ErrMsg Is Nothing Then by_ErrMsg = ""

        Dim value As Object    ' バッファ
        Try
            Me.WriteCommand.CommandText = as_sql
            Dim scalar As Object = Me.WriteCommand.ExecuteScalar
            value = scalar
        Catch ex As Exception
            If Not by_ErrMsg Is Nothing Then
                by_ErrMsg = "GetValueSQL の実行に失敗しました。 " & _
                             "on ClsODBC_dav011._GetValueSQL" & _
                             ControlChars.CrLf & _
                             as_sql & ControlChars.CrLf & _
                             ex.ToString()
            Else
                MsgBox("GetValueSQL の実行に失敗しました。 " & _
                             "on ClsODBC_dav011._GetValueSQL" & _
                             ControlChars.CrLf & _
                             as_sql & ControlChars.CrLf & _
                             ex.ToString())
            End If
            value = Nothing
        End Try

        Return value

    End Function

    ''' <summary>
    ''' by_ErrMsg is always overwritten: empty on success, and the full text including the SQL on
    ''' failure. Driver results from -8 to -1 become 0 (ExecuteNonQuery reports -1 for statements
    ''' without a row count), so only ErrorCodeException (-99999999) signals failure to callers that
    ''' test for negatives.
    ''' </summary>
    Protected Function ExecuteNonQuerySql(ByVal as_sql As String, _
                             ByRef by_ErrMsg As String) As Integer
        Dim result As Integer    ' 処理件数
        Dim count As Integer = 0    ' 件数バッファ
        by_ErrMsg = ""
        Try
            Me.WriteCommand.CommandText = as_sql
            count = Me.WriteCommand.ExecuteNonQuery
            If count >= -8 And count < 0 Then
                count = 0
            End If
            result = count
        Catch ex As Exception
            by_ErrMsg = "SQLの実行に失敗しました。 " & _
                             "on _SQLExe" & _
                             ControlChars.CrLf & _
                             as_sql & ControlChars.CrLf & _
                             ex.ToString
            Return ErrorCodeException
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Maps the first row into capiField and copies it into PendingRecord, ignoring any further
    ''' rows. It returns 1 on success, 0 when the result is empty and ErrorCodeException on error.
    ''' </summary>
    Protected Function ReadSingleRecord(ByVal as_where As String, _
                            ByRef capiField As DataRecord) As Integer
        '' ##→エラー　##0→該当データなし　##1→取得成功
        Dim reader As OdbcDataReader = Nothing
        Try
            Me.WriteCommand.CommandText = as_where
            reader = Me.WriteCommand.ExecuteReader
            If Not reader.HasRows Then
                reader.Close()
                Return 0
            End If
            ' データあり
            If reader.Read Then
                MapRecordFields(reader, capiField)
                CopyRecord(capiField, Me.PendingRecord)
            Else
                ' Reached when HasRows was True but Read found nothing. Both records are cleared
                ' and 1 is still returned.
                ResetRecord(capiField)
                ResetRecord(Me.PendingRecord)
            End If
            reader.Close()
            Return 1
        Catch ex As Exception
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
            MsgBox("_GetDataSQL の実行に失敗しました。 " & _
                         "on ClsODBC_dav011._GetDataSQL" & _
                         ControlChars.CrLf & _
                         as_where & ControlChars.CrLf & _
                         ex.ToString())
            Return ErrorCodeException
        End Try
    End Function
    ''' <summary>
    ''' Fields are always joined by a plain comma. QuoteMode 0 adds no quotes, 3 quotes both text
    ''' and flags, and any other value quotes text only. Str puts a leading space before
    ''' non-negative numbers, so WkFlag 5 under QuoteMode 3 prints as a double-quoted space followed
    ''' by 5.
    ''' </summary>
    Protected Function FormatRecordCsv(ByRef capiData As DataRecord) As String
        Dim result As String = ""
        Dim numQuote As String
        Dim textQuote As String = ""   ' 一時バッファ
        numQuote = ""
        ' 項目間の区切りを・データ区切り文字に・項目を"で囲む
        If Me.QuoteMode = 3 Then
            numQuote = DoubleQuote
        Else
            numQuote = ""
        End If
        ' 本体を"で囲む
        If Me.QuoteMode = 0 Then
            textQuote = ""
        Else
            textQuote = DoubleQuote
        End If
        result = result & textQuote & SqlHelper.FormatOutputText(capiData.Name, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Code, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.QinTime, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.FullFileName, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.TmpFileName, EscapeLevel) & textQuote & "," & _
                        numQuote & Str(capiData.WkFlag) & numQuote & "," & _
                        numQuote & Str(capiData.FileFolderFlag) & numQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.StartTime, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Extra01, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Extra02, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Extra03, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Extra04, EscapeLevel) & textQuote & "," & _
                        textQuote & SqlHelper.FormatOutputText(capiData.Extra05, EscapeLevel) & textQuote

        Return result
    End Function

    Protected Function CreateTableForDatabase() As String
        Dim result As Integer
        Dim errMsg As String = ""    ' バッファ

        ' SqlHelper.GetDbType is asked twice with the write connection's string: 1 selects the
        ' Access DDL, 2 the SQL Server DDL, and anything else returns a message without running
        ' SQL. The result is "" on success and the error text otherwise.
        If SqlHelper.GetDbType(Me.WriteConnectionHandle.ConnectionString) = 1 Then
            result = ExecuteNonQuerySql(BuildAccessCreateSql(), errMsg)
        ElseIf SqlHelper.GetDbType(Me.WriteConnectionHandle.ConnectionString) = 2 Then
            result = ExecuteNonQuerySql(BuildSqlServerCreateSql(), errMsg)
        Else
            Return "DB が、SQLServer でも Access でもない。"
        End If

        If result < 0 Then
            Return errMsg
        Else
            Return ""
        End If
    End Function

    Protected Function DropTableSql() As String
        ' 未定義やエラーになった時に対して、DBの後始末をする為のメソッド
        Dim result As Integer    ' バッファ
        Dim errMsg As String = ""
        Dim sql As String    ' バッファ

        ' テーブルドロップ
        sql = ""
        ' Table is the current table name, so an instance using another name drops that table
        ' rather than dav011. The result is "" on success and the error text otherwise.
        sql = "DROP Table " & Table & ";"

        result = ExecuteNonQuerySql(sql, errMsg)

        If result < 0 Then
            Return errMsg
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' In this Access DDL, the four key columns are NOT NULL and form a primary key constraint
    ''' named after the table plus Pindex. The flags use the Access long type, and every other
    ''' column allows NULL.
    ''' </summary>
    Protected Function BuildAccessCreateSql() As String
        Dim sql As String = ""    ' バッファ
        sql = ""
        sql = sql & "CREATE TABLE " & Table & " ("
        sql = sql & "    s_name" & "         text(50)      Not Null,"
        sql = sql & "    p_code" & "         text(20)      Not Null,"
        sql = sql & "    QinTime" & "        text(15)      Not Null,"
        sql = sql & "    fullfname" & "      text(255)     Not Null,"
        sql = sql & "    tmpfname" & "       text(255)         Null,"
        sql = sql & "    WkFg" & "           long              Null,"
        sql = sql & "    FileFolderFG" & "   long              Null,"
        sql = sql & "    StartTime" & "      text(15)          Null,"
        sql = sql & "    dav011_yo01" & "    text(100)         Null,"
        sql = sql & "    dav011_yo02" & "    text(100)         Null,"
        sql = sql & "    dav011_yo03" & "    text(255)         Null,"
        sql = sql & "    dav011_yo04" & "    text(255)         Null,"
        sql = sql & "    dav011_yo05" & "    text(255)         Null,"
        sql = sql & "CONSTRAINT  " & Table & "Pindex PRIMARY KEY (s_name,p_code,QinTime,fullfname)"
        sql = sql & ");"

        Return sql
    End Function

    ''' <summary>
    ''' Defines the same columns as varchar and int in the dbo schema, with an unnamed primary key
    ''' on the four key columns.
    ''' </summary>
    Protected Function BuildSqlServerCreateSql() As String
        Dim sql As String = ""    ' バッファ
        sql = ""
        sql = sql & "CREATE TABLE dbo." & Table & " ("
        sql = sql & "    s_name" & "         varchar(50)             Not Null,"
        sql = sql & "    p_code" & "         varchar(20)             Not Null,"
        sql = sql & "    QinTime" & "        varchar(15)             Not Null,"
        sql = sql & "    fullfname" & "      varchar(255)            Not Null,"
        sql = sql & "    tmpfname" & "       varchar(255)                Null,"
        sql = sql & "    WkFg" & "           int                         Null,"
        sql = sql & "    FileFolderFG" & "   int                         Null,"
        sql = sql & "    StartTime" & "      varchar(15)                 Null,"
        sql = sql & "    dav011_yo01" & "    varchar(100)                Null,"
        sql = sql & "    dav011_yo02" & "    varchar(100)                Null,"
        sql = sql & "    dav011_yo03" & "    varchar(255)                Null,"
        sql = sql & "    dav011_yo04" & "    varchar(255)                Null,"
        sql = sql & "    dav011_yo05" & "    varchar(255)                Null,"
        sql = sql & " PRIMARY KEY (s_name, p_code, QinTime, fullfname)"
        sql = sql & ");"

        Return sql
    End Function

    Protected Function OpenConnection(ByRef capiCn As OdbcConnection, _
                            ByVal as_cnStr As String, _
                            Optional ByRef by_ErrMsg As String = Nothing) As Integer
        ' The normalised string is used both for the new connection and, masked, in the error
        ' text.
        as_cnStr = SqlHelper.NormalizeConnectionString(as_cnStr)

        If Not by_ErrMsg Is Nothing Then by_ErrMsg = ""

        Dim result As Integer
        ' コード内で完結する為 string Connect-String
        capiCn = Nothing
        ' The handle is set to Nothing before the attempt. On failure the half-built connection is
        ' disposed and the caller's handle is left as Nothing, with ErrorCodeException returned.
        Try
            '接続オブジェクト生成
            capiCn = New OdbcConnection(as_cnStr)
            capiCn.ConnectionString = as_cnStr
            capiCn.Open()
            result = 1
        Catch ex As Exception
            If Not capiCn Is Nothing Then
                capiCn.Dispose()
                capiCn = Nothing
            End If
            If Not by_ErrMsg Is Nothing Then
                by_ErrMsg = "DBのオープンに失敗しました。" & _
                             "on ClsODBC_dav011.DBOpen" & _
                             ControlChars.CrLf & _
                             SqlHelper.MaskConnectionString(as_cnStr) & ControlChars.CrLf & _
                             ex.Message
            Else
                MsgBox("DBのオープンに失敗しました。" & _
                             "on ClsODBC_dav011.DBOpen" & _
                             ControlChars.CrLf & _
                             SqlHelper.MaskConnectionString(as_cnStr) & ControlChars.CrLf & _
                             ex.Message)
            End If
            Return ErrorCodeException
        End Try
        Return result
    End Function

    ''' <summary>
    ''' These widths match the CREATE TABLE text and the widths passed to EscapeAndTruncate, but the
    ''' code above repeats them as literals, so a width change must be made in all three places.
    ''' MustInherit with a protected constructor keeps this class from being instantiated on its
    ''' own.
    ''' </summary>
    Public MustInherit Class FieldLimits
        Public Const NameLength As Integer = 50
        Public Const CodeLength As Integer = 20
        Public Const TimeLength As Integer = 15
        Public Const FileNameLength As Integer = 255
        Public Const TempNameLength As Integer = 255
        Public Const WkFlagLength As Integer = 4
        Public Const FileFolderLength As Integer = 4
        Public Const StartTimeLength As Integer = 15
        Public Const Extra01Length As Integer = 100
        Public Const Extra02Length As Integer = 100
        Public Const Extra03Length As Integer = 255
        Public Const Extra04Length As Integer = 255
        Public Const Extra05Length As Integer = 255

        Protected Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' A value type: assignments such as PendingRecord = capiField copy every field, and methods
    ''' take it ByRef to fill the caller's variable. A new instance holds Nothing strings and 0
    ''' flags until ResetRecord or a fill sets them.
    ''' </summary>
    Public Structure DataRecord
        Public Name As String
        Public Code As String
        Public QinTime As String
        Public FullFileName As String
        Public TmpFileName As String
        Public WkFlag As Integer
        Public FileFolderFlag As Integer
        Public StartTime As String
        Public Extra01 As String
        Public Extra02 As String
        Public Extra03 As String
        Public Extra04 As String
        Public Extra05 As String
    End Structure
End Class
