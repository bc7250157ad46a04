Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Data.Odbc

'''************************************************************************************************
'''*  Description : 画像データ Table dav010 用バックエンド処理 ODBC用 固定レイアウト
'''*            : dav010 : 画像情報
'''*  FileName  : ClsODBC_dav010.vb
'''************************************************************************************************
Public Class OdbcRecordStore

#Region "定数"
    ''' <summary>
    ''' Returned unchanged by the Version property; nothing else in this class reads it, so changing
    ''' it affects only what callers display.
    ''' </summary>
    Private Const VersionString As String = "1.1.0.4, 2015/07/08 20:00"

    ''' <summary>
    ''' FormatValue compares the requested field length against this limit. Below it, the value is
    ''' shortened to that length before quote handling; at or above it, the value only gets quote
    ''' handling. Every length this class passes (50 up to 2000) is below the limit, so every key
    ''' and insert value is shortened.
    ''' </summary>
    Protected MaxFieldLength As Integer = &H270FS

    ''' <summary>
    ''' Chooses the shortening routine inside FormatValue: True routes values through TrimByBytes,
    ''' False (the default) through TrimToLength. Both flags are Protected, so only a subclass can
    ''' change them, and the choice applies to every key, insert and difference-update value that
    ''' goes through FormatValue.
    ''' </summary>
    Protected TruncateByChars As Boolean = False   'SQLコールの際、全角->半角 check
    ''' <summary>
    ''' Passed as the second argument to EscapeQuotes for every value FormatValue produces, both
    ''' shortened and unshortened; the class itself never changes it from False.
    ''' </summary>
    Protected WrapWithQuotes As Boolean = False    'SQLコールの際、ーとマイナス記号の混在対応

    ''' <summary>
    ''' Matches the number of names in ColumnList, the fields of FileRecord and the columns in both
    ''' CREATE TABLE builders. Nothing in this class reads it, so keeping it accurate after adding a
    ''' column is a manual step.
    ''' </summary>
    Public Const ColumnCount As Integer = 27       'Table項目数
    Public Const PlaceholderToken As String = "~!"
    ''' <summary>
    ''' Column order for InsertRecord's VALUES list. The value expressions there must follow exactly
    ''' this order. Adding a column therefore means editing this list, FileRecord,
    ''' ResetRecordFields, CopyRecord, MapReaderToRecord, every update builder, BuildCsvRow and both
    ''' CREATE TABLE builders together.
    ''' </summary>
    Public Const ColumnList As String = "(s_name,p_code,work_no,fullfname,webfname,fupdate," _
                               & "fsize,websize,basefolder,orgfname," _
                               & "wkfg,lot,cname,history,err_msg," _
                               & "refupdate,refwebdate,dav010_yo01,dav010_yo02,dav010_yo03," _
                               & "dav010_yo04,dav010_yo05,dav010_yo06,dav010_yo07,lockfg,enabled,lastupdate)"

    '    ユニークキー（s_name,p_code,fullfname）として、使用する項目。
    Public Const KeyColumns As String = "s_name , p_code , fullfname"

    '   戻り値用:-90000000 : 呼び込み元側が指定するID数値（処理内容側には使用しないこと）
    '   戻り値用:-90000001 : 呼び込み元側が指定するID数値（処理内容側には使用しないこと）
    '   戻り値用:-99000001 :異常終了 : 呼び込み元側が指定するID数値（処理内容側には使用しないこと）
    '   戻り値用:-99999999 :異常終了 : 呼び込み元側が指定するID数値（処理内容側には使用しないこと）
    Public Const ConflictCode As Integer = -90000000
    ''' <summary>
    ''' Returned by the update builders when their WHERE clause, which includes the old lastupdate
    ''' and the lock condition, matched no row. The delete methods also return it when a follow-up
    ''' count over their condition still finds rows.
    ''' </summary>
    Public Const StaleRecordCode As Integer = -90000001
    ''' <summary>
    ''' Returned when an update or delete is asked for without a baseline (UpdateCurrent,
    ''' DeleteCurrent, UpdateFromSnapshot, UpdateDifferences), and by ReadNextRecord when no reader
    ''' is open.
    ''' </summary>
    Public Const NotLoadedCode As Integer = -99000001
    ''' <summary>
    ''' Catch-all failure value for SQL, connection and reader errors. Callers treat any negative
    ''' result as failure, and SaveAll stops at the first one.
    ''' </summary>
    Public Const GeneralErrorCode As Integer = -99999999

    'Structure 呼出し時: AS型 は、Public で宣言しないとエラーになる
    Public CurrentRecord As FileRecord
#End Region

#Region "変数"
    Protected Const DoubleQuote As String = """"        'double quotation
    Protected Const SingleQuote As String = "'"        'single quotation
    Protected Const Comma As String = ","
    Protected Const AutoCommitDefault As Boolean = True

    ''' <summary>
    ''' Connection that OpenDataReader runs its reader command on. When a constructor opens
    ''' connections from a string, this is a separate connection from _secondaryConnection. When a
    ''' connection object is passed in, both fields hold that same object.
    ''' </summary>
    Protected _primaryConnection As OdbcConnection = Nothing   'コネクション
    ''' <summary>
    ''' Created anew by each OpenDataReader call and disposed by CloseDataReader and Dispose; it is
    ''' the command behind _dataReader.
    ''' </summary>
    Protected _readCommand As OdbcCommand = Nothing      'コマンド
    ''' <summary>
    ''' Cursor walked by ReadNext. Only one is open at a time, because OpenDataReader closes the
    ''' previous one before executing a new query.
    ''' </summary>
    Protected _dataReader As OdbcDataReader = Nothing   'データリーダー

    ''' <summary>
    ''' Assigned only by the constructors that receive a string, and exposed read-only through
    ''' ConnectionString. The constructors that take a connection object leave it at its initial
    ''' value.
    ''' </summary>
    Protected _connectionString As String = ""               'DB接続文字列（ローカル）
    ''' <summary>
    ''' Connection bound to _writeCommand and to transactions. All writes, counts, scalar reads,
    ''' GetArray and GetRecord queries run on it, as does the DB-type test in
    ''' CreateTableForDatabase.
    ''' </summary>
    Protected _secondaryConnection As OdbcConnection = Nothing   'コネクション

    ''' <summary>
    ''' Single command object reused by every non-reader operation. Each method overwrites
    ''' CommandText just before executing, so calls on one instance must not overlap. Once a
    ''' transaction begins, this command carries it.
    ''' </summary>
    Protected _writeCommand As OdbcCommand = Nothing      'コマンド
    ''' <summary>
    ''' Last SELECT text built for the reader. It is kept so OpenDataReader's failure message can
    ''' show the statement that was run.
    ''' </summary>
    Protected _readSql As String = ""              'データリーダー用SELECT文（構造体セット用）

    ''' <summary>
    ''' Set after Dispose completes its cleanup, so a repeated Dispose skips the commit and close
    ''' steps. If a cleanup step throws, this line is not reached and the flag stays False.
    ''' </summary>
    Protected _disposed As Boolean = False    'Dispose実行済フラグ（ OK:True/ NG:False / double Dispose(2重処理）の抑止）
    ''' <summary>
    ''' True only when a constructor opened the connections from a string. CloseConnections closes
    ''' and disposes connections only in that case, leaving borrowed connections open for their
    ''' owner.
    ''' </summary>
    Protected _ownsConnections As Boolean = False    'コネクション　新設フラグ（オーナー:True / 借りた側:False ）

    ' トランザクション処理
    Protected _transaction As OdbcTransaction = Nothing      'トランザクション
    ''' <summary>
    ''' Prevents nested transactions in TryBeginTransaction, and lets TryCommit and TryRollback
    ''' return 0 when nothing is open. Dispose commits while it is still set.
    ''' </summary>
    Protected _inTransaction As Boolean = False                  'トランザクション中フラグ True:トランザクション中

    ' Optional パラメタ用
    Protected _tableName As String = "dav010"
    ''' <summary>
    ''' True only between a successful ReadNext and the next write, reader close, SetCurrent or
    ''' Initialize. UpdateCurrent and DeleteCurrent refuse to act while it is False, because
    ''' _originalRecord would not then hold a row read from the database.
    ''' </summary>
    Protected _isLoaded As Boolean
#End Region

    ''' <summary>
    ''' Values of the row most recently read through ReadNext. UpdateCurrent compares against it,
    ''' UpdateChangedFields and DeleteLoaded take their key and old lastupdate from it, and
    ''' RevertCurrent copies it back into CurrentRecord.
    ''' </summary>
    Protected _originalRecord As FileRecord = Nothing
    ''' <summary>
    ''' Separate baseline for the API that passes records as arguments. FetchRecordSql fills it;
    ''' Insert, UpdateFromSnapshot and Upsert replace it with the written record on success; the
    ''' delete-by-record and delete-by-key calls clear it. It is independent of _originalRecord and
    ''' of the ReadNext path.
    ''' </summary>
    Protected _snapshotRecord As FileRecord = Nothing    '取得時のデータ（更新比較用）
    ''' <summary>
    ''' Passed unchanged to FormatOutputText for every text field in BuildCsvRow; it has no effect
    ''' on SQL building.
    ''' </summary>
    Protected _escapeMode As Integer = 1        'SQL文字列型区分変換
    ''' <summary>
    ''' BuildCsvRow checks only for exactly 0 and exactly 3. Any other value, including the default
    ''' 1, quotes text fields and leaves numbers bare.
    ''' </summary>
    Protected _quoteMode As Integer = 1        'CSV出力の引用符区分: 0=引用符なし, 3=数値項目も二重引用符で囲む
    ''' <summary>
    ''' Identifier written into and compared against lockfg. Initialize sets it from either bqf() or
    ''' the machine name, depending on a stored setting. Every lock condition in the generated SQL
    ''' uses it.
    ''' </summary>
    Protected _lockOwnerId As String = ""

    ''' <summary>
    ''' Helper that supplies value shortening, quote handling, WHERE splitting, CSV text formatting,
    ''' DB-type detection and connection-string handling. Every SQL literal this class builds passes
    ''' through one of its methods.
    ''' </summary>
    Protected _sqlFormatter As New BackupSettings     'テーブル共通処理クラス

    ''' <summary>
    ''' Section under which GetMacAddressMode reads, and ReadSetting writes, the mode that decides
    ''' how _lockOwnerId is built.
    ''' </summary>
    Protected Const SettingsSectionName As String = "DBIO_ODBC"
    Protected Const MaxMacAddressKey As String = "MaxMacAddress"

#Region "コンストラクタ"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="pConnection">OdbcConnection か 接続文字列</param>
    ''' <param name="pTableName">テーブル名</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef pConnection As Object, Optional ByVal pTableName As String = "")
        '引数 pConnection は、OdbcConnection か String かの判断

        Dim iRtn As Integer = 0
        ' A Nothing argument shows an error box and returns before Initialize. Neither connection
        ' nor the write command is set up, and CurrentRecord is not reset.
        If IsNothing(pConnection) Then
            MessageBox.Show("DBI/O ClsODBC_dav010 New Error" & vbCrLf & vbCrLf & "Newで、指定されている接続情報(pObj)は、Nothing です。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' A blank or whitespace name keeps the default table name. Otherwise the trimmed name is
        ' used in every generated statement, including CREATE and DROP.
        If pTableName.Trim <> "" Then
            _tableName = pTableName.Trim
        End If

        ' The runtime type decides ownership. A String opens two separate connections from it and
        ' marks them owned. Anything else is cast to OdbcConnection and shared by both fields;
        ' CType throws if the object is some other type.
        If System.Type.GetTypeCode(pConnection.GetType()) = TypeCode.String Then
            _connectionString = CStr(pConnection)
            ' Each open result is overwritten by the next call. A failure is reported only through
            ' OpenConnection's own message box, and it leaves that connection field Nothing.
            iRtn = OpenConnection(_primaryConnection, _connectionString)                'odbc　コネクション
            iRtn = OpenConnection(_secondaryConnection, _connectionString)                'コマンド
            _ownsConnections = True
        Else
            _primaryConnection = CType(pConnection, OdbcConnection)
            _secondaryConnection = CType(pConnection, OdbcConnection)
        End If

        ' Runs after both connection fields are assigned, because EnsureWriteCommand binds the new
        ' command to _secondaryConnection.
        iRtn = Initialize()
    End Sub

    Public Sub New(ByRef pConnection As System.Data.Odbc.OdbcConnection)
        Dim iRtn As Integer

        ' Borrowed connection: both fields share it and _ownsConnections stays False, so neither
        ' CloseConnections nor Dispose closes it.
        _primaryConnection = pConnection
        _secondaryConnection = pConnection
        iRtn = Initialize()
    End Sub

    Public Sub New(ByRef pConnection As System.Data.Odbc.OdbcConnection, ByVal pTableName As String)
        Dim iRtn As Integer

        ' Same as the single-connection overload, except that a non-blank name replaces the
        ' default table name before Initialize runs.
        If pTableName.Trim <> "" Then
            _tableName = pTableName.Trim
        End If

        _primaryConnection = pConnection
        _secondaryConnection = pConnection
        iRtn = Initialize()
    End Sub

    Public Sub New(pConnectionString As String)
        Dim iRtn As Integer = 0

        ' Two connections are opened from the same string, one for reading and one for writing.
        ' _ownsConnections is set after Initialize, which does not depend on it.
        _connectionString = pConnectionString
        iRtn = OpenConnection(_primaryConnection, pConnectionString)                'odbc　コネクション
        iRtn = OpenConnection(_secondaryConnection, pConnectionString)                'コマンド
        iRtn = Initialize()

        _ownsConnections = True
    End Sub

    Public Sub New(pConnectionString As String, ByVal pTableName As String)
        Dim iRtn As Integer

        ' The table name is applied before the connections open and before Initialize. Ownership
        ' then follows as in the one-argument string overload.
        If pTableName.Trim <> "" Then
            _tableName = pTableName.Trim
        End If

        iRtn = 0
        _connectionString = pConnectionString
        iRtn = OpenConnection(_primaryConnection, pConnectionString)                'odbc　コネクション
        iRtn = OpenConnection(_secondaryConnection, pConnectionString)                'コマンド
        iRtn = Initialize()

        _ownsConnections = True
    End Sub
#End Region

#Region "デストラクタ"
    ''' <summary>
    ''' デストラクタ処理
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Public Overridable Sub Dispose(Optional ByVal disposing As Boolean = False)

        ' Cleanup runs in this order: commit any open transaction, close the reader, dispose both
        ' commands, then close the connections if owned. Exceptions are caught and ignored, so a
        ' failing step skips the steps after it without reporting anything.
        Try
            If _disposed = False Then
                ' A pending transaction is committed, not rolled back, when the object is
                ' disposed. Call RollbackTransaction first to discard uncommitted work.
                If _inTransaction Then
                    TryCommit()
                End If

                If (_dataReader IsNot Nothing) AndAlso (_dataReader.IsClosed = False) Then
                    _dataReader.Close()
                End If
                If (_readCommand IsNot Nothing) Then
                    _readCommand.Dispose()
                End If
                If (_writeCommand IsNot Nothing) Then
                    _writeCommand.Dispose()
                End If
                ' Closes and disposes only connections this instance opened from a string;
                ' borrowed connections remain open.
                CloseConnections()
                ' MDB も ODBC でコネクトされている
            End If
            _disposed = True
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' DB接続文字列（ローカル用　Get専用）
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    ''' <summary>
    ''' コネクション（共用　Get専用）
    ''' </summary>
    Public ReadOnly Property SecondaryConnection() As OdbcConnection
        Get
            ' Connection used for writes and transactions. With a borrowed connection, it is the
            ' same object that PrimaryConnection returns.
            Return _secondaryConnection
        End Get
    End Property

    ''' <summary>
    ''' コネクション（共用　Get専用）
    ''' </summary>
    Public ReadOnly Property PrimaryConnection() As OdbcConnection
        Get
            Return _primaryConnection
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return VersionString
        End Get
    End Property

    ''' <summary>
    ''' デフォルトテーブル名の書き換え
    ''' </summary>
    Public Property TableName() As String
        Get
            Return _tableName
        End Get
        Set(ByVal value As String)
            ' The setter ignores blank values, so the table name can never become empty. It
            ' reopens nothing; the next generated statement simply uses the new name.
            If value.Trim <> "" Then
                _tableName = value.Trim
            End If
        End Set
    End Property

    Public Property EscapeMode() As Integer
        Get
            Return _escapeMode
        End Get
        Set(ByVal value As Integer)
            _escapeMode = value
        End Set
    End Property

    Public Property QuoteMode() As Integer
        Get
            Return _quoteMode
        End Get
        Set(ByVal value As Integer)
            _quoteMode = value
        End Set
    End Property

    ''' <summary>
    '''  ロックコード（占有情報）を渡す。get ＯＮＬＹ
    ''' </summary>
    Public ReadOnly Property LockOwner() As String
        Get
            Return _lockOwnerId
        End Get
    End Property

    ''' <summary>
    ''' ロック行為（更新系同時実行制御)をするか。get ＯＮＬＹ
    ''' </summary>
    Public ReadOnly Property IsAvailable As Boolean
        Get
            ' Constant True regardless of connection or lock state.
            Return True
        End Get
    End Property
#End Region

#Region "パブリックメソッド"
    ''' <summary>
    ''' myclass の再ロードをする
    ''' </summary>
    Public Sub Reinitialize()
        ' Clears CurrentRecord and _originalRecord and recomputes _lockOwnerId from the current
        ' setting. It creates _writeCommand only if it is Nothing. Connections, any open reader
        ' and any transaction are left as they are.
        Initialize()
    End Sub

    ''' <summary>
    ''' 自身で生成したコネクションを閉じる（DB Close）
    ''' </summary>
    Public Sub CloseConnections()
        ' Does nothing for borrowed connections. For owned ones, each connection is closed if not
        ' already closed and then disposed. The fields keep their references afterwards.
        If _ownsConnections = True Then
            'コネクション　新設時のみで閉じる
            If (_primaryConnection IsNot Nothing) AndAlso (_primaryConnection.State <> ConnectionState.Closed) Then
                _primaryConnection.Close()
            End If
            If _primaryConnection IsNot Nothing Then
                _primaryConnection.Dispose()
            End If
            If (_secondaryConnection IsNot Nothing) AndAlso (_secondaryConnection.State <> ConnectionState.Closed) Then
                _secondaryConnection.Close()
            End If
            If _secondaryConnection IsNot Nothing Then
                _secondaryConnection.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Table をopen して、Reader を生成する
    ''' </summary>
    ''' <param name="pSQLstring"></param>
    ''' <returns>０なら、データなし</returns>
    Public Function OpenReader(ByRef pSQLstring As String) As Integer
        ' Returns 1 when rows exist, 0 when the query returned none (the reader is already closed
        ' by then), or GeneralErrorCode. Follow it with ReadNext calls until 0 comes back.
        OpenReader = OpenDataReader(pSQLstring)
    End Function

    Public Function ReadNext() As Integer
        ' Returns 1 per row, 0 at end of data (the reader is closed and both records cleared), or
        ' NotLoadedCode if no reader is open.
        ReadNext = ReadNextRecord()
    End Function

    Public Function CloseReader() As Integer                    'dr_Read後に、データリーダーのクローズ
        ' Also clears CurrentRecord and _originalRecord, so copy any values you still need before
        ' closing.
        CloseReader = CloseDataReader()
    End Function

    Public Function CountRecords(ByVal pSQLstring As String) As Integer
        ' Only the condition extracted from the given SQL is used; the count always runs against
        ' _tableName, whatever table the statement names.
        CountRecords = SelectCount(pSQLstring)
    End Function

    Public Function InsertCurrent() As Integer
        ' InsertRecord changes its ByRef argument, so CurrentRecord's LastUpdate and LockFlag are
        ' overwritten with a new stamp and an empty lock before the SQL runs, whether or not the
        ' insert succeeds.
        Return InsertRecord(CurrentRecord)
    End Function

    ''' <summary>
    ''' 読込時のデータと異なる項目があれば、updateする。
    ''' </summary>
    Public Function UpdateCurrent() As Integer
        ' Requires a row read through ReadNext. Every successful write clears _isLoaded, so a
        ' second UpdateCurrent without rereading is refused with NotLoadedCode.
        If _isLoaded = False Then
            MsgBox("読み込み動作の前に、アップデートをしようとしています。 ClsODBC_dav010.Update")
            Return NotLoadedCode
        End If
        ' All 27 fields are compared with the row as read. The three key fields and a few others
        ' are tested by nesting, the rest by successive Else branches. The first difference jumps
        ' to NeedUpd.
        If CurrentRecord.SiteName = _originalRecord.SiteName Then
            If CurrentRecord.Code = _originalRecord.Code Then
                If CurrentRecord.WorkNo = _originalRecord.WorkNo Then

                    If CurrentRecord.FullFileName = _originalRecord.FullFileName Then
                        If CurrentRecord.WebFileName = _originalRecord.WebFileName Then
                            If CurrentRecord.FileUpdated = _originalRecord.FileUpdated Then
                                If CurrentRecord.FileSize = _originalRecord.FileSize Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.WebSize = _originalRecord.WebSize Then
                                Else
                                    GoTo NeedUpd
                                End If

                                If CurrentRecord.BaseFolder = _originalRecord.BaseFolder Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.OriginalFileName = _originalRecord.OriginalFileName Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.WorkFlag = _originalRecord.WorkFlag Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Lot = _originalRecord.Lot Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.ClientName = _originalRecord.ClientName Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.History = _originalRecord.History Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.ErrorMessage = _originalRecord.ErrorMessage Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.ReferenceUpdated = _originalRecord.ReferenceUpdated Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.ReferenceWebDate = _originalRecord.ReferenceWebDate Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra01 = _originalRecord.Extra01 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra02 = _originalRecord.Extra02 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra03 = _originalRecord.Extra03 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra04 = _originalRecord.Extra04 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra05 = _originalRecord.Extra05 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra06 = _originalRecord.Extra06 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.Extra07 = _originalRecord.Extra07 Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.LockFlag = _originalRecord.LockFlag Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.IsEnabled = _originalRecord.IsEnabled Then
                                Else
                                    GoTo NeedUpd
                                End If
                                If CurrentRecord.LastUpdate = _originalRecord.LastUpdate Then
                                Else
                                    GoTo NeedUpd
                                End If
                                ' No field changed: nothing is written and _isLoaded stays True,
                                ' so a later edit can still be saved with UpdateCurrent.
                                Return 0
                            End If
                        End If
                    End If
                End If
            End If
        End If
' UpdateChangedFields works out the differences itself, so the comparison above only decides
' whether to call it.
NeedUpd:
        Return UpdateChangedFields()
    End Function

    Public Function SaveCurrent() As Integer
        ' Inserts CurrentRecord or rewrites all of its columns, depending on whether its key
        ' exists. The rewrite only succeeds when CurrentRecord.LastUpdate equals the stored value.
        Return SaveRecord(CurrentRecord)
    End Function

    Public Function DeleteCurrent() As Integer                 'データ削除　レコードのロック中、コミットなし
        ' The delete uses _originalRecord's key and lastupdate, not CurrentRecord's. Edits to key
        ' fields in CurrentRecord do not change which row is deleted.
        If _isLoaded = False Then
            '読み込みデータがない時は削除不可
            MsgBox("読込操作を行なっていないので、削除できません。" & vbCrLf & "又は、既に、削除済みです。on ClsODBC_dav010.drDelete")
            Return NotLoadedCode
        End If
        DeleteCurrent = DeleteLoaded()       'データ削除
    End Function

    Public Function BeginTransaction() As Integer            '外部からのトランザクション開始
        ' Returns 1 when a transaction starts, 0 if one is already open (no nesting), or
        ' GeneralErrorCode on failure, without a message. The transaction is attached to the write
        ' command; the reader command joins it only when both connection fields share one
        ' connection.
        Return TryBeginTransaction()
    End Function

    Public Function CommitTransaction() As Integer            ' トランザクションのコミット
        ' Returns 0 when no transaction is open. Otherwise it returns 1, or GeneralErrorCode with
        ' a message box; after a failure the in-transaction flag stays set.
        Return TryCommit()
    End Function

    Public Function RollbackTransaction() As Integer            ' トランザクションのロールバック
        Return TryRollback()
    End Function

    Public Sub SetCurrent(ByRef kxp As FileRecord)           ' 構造体をカレントにセット(設定のみ）
        ' Puts a record in place for insert or save without a database read. _originalRecord is
        ' reset and _isLoaded cleared, so UpdateCurrent and DeleteCurrent refuse until a row is
        ' read again.
        Call ResetRecordFields(_originalRecord)
        _isLoaded = False             '読込済フラグクリア

        CopyRecord(kxp, CurrentRecord)           'kxpをカレントへ全件COPY
    End Sub

    Public Sub RevertCurrent()                'アップデート中の構造体を読み込み時の状態に戻す
        ' Restores CurrentRecord from _originalRecord. After CloseReader, SetCurrent or end of
        ' data that baseline has been reset, so the result is blank strings and zeros.
        CopyRecord(_originalRecord, CurrentRecord)
    End Sub

    ''' <summary>
    ''' レコードがあるかを調べる（入力SQL）
    ''' </summary>
    Public Function ExistsBySql(ByVal pSQLstring As String) As Integer
        ' The SQL must return a single number, such as a count. Values below 1 come back as 0;
        ' larger values are returned as is.
        ExistsBySql = CheckExistsSql(pSQLstring)
    End Function

    Public Function Exists(ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String) As Integer
        ' Returns how many rows match the three key values after they are trimmed and shortened to
        ' 50, 20 and 255, or GeneralErrorCode.
        Return CheckExistsKeys(pStr_Dai1, pStr_Dai2, pStr_Dai3)
    End Function

    Public Function Insert(ByRef pCk As FileRecord) As Integer
        ' After a successful insert, _snapshotRecord receives a copy of the caller's record,
        ' including the LastUpdate stamp InsertRecord set. A following UpdateFromSnapshot
        ' therefore compares against exactly what was written.
        Dim iRtn As Integer = InsertRecord(pCk)
        If iRtn > 0 Then
            _snapshotRecord = pCk
        End If
        Return iRtn
    End Function

    Public Function UpdateRecord(ByRef pCk As FileRecord) As Integer
        ' Full-column update guarded by the caller's LastUpdate. On return, pCk holds the new
        ' stamp even if no row matched, and 0 affected rows becomes StaleRecordCode.
        Return UpdateWithVersion(pCk)
    End Function

    Public Function Save(ByRef pCk As FileRecord) As Integer
        Return SaveRecord(pCk)
    End Function

    ''' <summary>
    ''' Rows go through SaveRecord in array order. The first negative result stops the loop and is
    ''' returned. Rows saved before the failure stay written unless the caller wrapped the call in a
    ''' transaction and rolls it back.
    ''' </summary>
    Public Function SaveAll(ByRef pRows() As FileRecord) As Integer
        Dim iRtn As Integer
        For i As Integer = 0 To pRows.Length - 1
            iRtn = SaveRecord(pRows(i))
            If iRtn < 0 Then
                Return iRtn
            End If
        Next
        ' On success returns the number of rows passed in, not the rows affected. For example,
        ' three rows saved return 3.
        Return pRows.Length
    End Function

    Public Function GetSetting(ByVal pLimit As String) As Integer
        ' Hands pLimit to ReadSetting, which passes it to SaveSetting under the section and key
        ' that GetMacAddressMode reads. The new mode takes effect at the next Initialize or
        ' Reinitialize.
        Return ReadSetting(pLimit)
    End Function

    Public Function ReleaseAllLocks(Optional ByVal pbAll As Boolean = False) As Integer
        ' By default clears lockfg only on rows carrying this instance's identifier. With pbAll
        ' True, it clears lockfg on every row of the table.
        Return ReleaseLocksSql(pbAll)
    End Function

    Public Function ReleaseLocksMatching(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        ' The underlying method writes this instance's identifier into lockfg for rows matching
        ' pWhere. It does so only after checking that no matching row holds another identifier's
        ' lock.
        Return ReleaseLocksMatchingSql(pWhere, pErrMsg)
    End Function

    Public Function CheckLocks(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        ' Returns 1 when no row matching pWhere holds another identifier's lock, the negated count
        ' when some do, or a negative error code.
        Return CheckForeignLocks(pWhere, pErrMsg)
    End Function

    Protected Function UpdateUnlocked(ByVal pWhere As String, ByVal pSet As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        ' pSet must contain the SET keyword and pWhere the WHERE keyword, because both are placed
        ' into the statement verbatim.
        Return UpdateWhereUnlocked(pWhere, pSet, pErrMsg)
    End Function

    Protected Function DeleteUnlocked(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        Return DeleteWhereUnlocked(pWhere, pErrMsg)
    End Function

    ''' <summary>
    ''' SQL文を実行する
    ''' </summary>
    ''' <param name="pSQLstring"></param>
    ''' <returns>   影響を受けた行数 を返す</returns>
    Public Function ExecuteSql(ByVal pSQLstring As String) As Integer
        Dim iRtn As Integer
        Dim errStr As String = ""
        iRtn = 0
        ' On failure, the error text is shown in a message box and GeneralErrorCode is returned. A
        ' driver result between -8 and -1 comes back as 0.
        iRtn = ExecuteNonQuery(pSQLstring, errStr)
        If iRtn < 0 Then
            MsgBox(errStr)
        End If
        Return iRtn
    End Function

    Public Function ExecuteSql(ByVal pSQLstring As String, ByRef pErrMsg As String) As Integer
        ' Variant without a message box: the error text is returned through pErrMsg, which
        ' ExecuteNonQuery clears on every call.
        Return ExecuteNonQuery(pSQLstring, pErrMsg)
    End Function

    Public Function GetRecordByKey(ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String, ByRef pRet As FileRecord) As Integer
        Dim iRtn As Integer
        Dim sqlStr As String = ""
        sqlStr = "select * from " & _tableName & " "
        ' Key values are trimmed and shortened exactly as in the other key lookups. On a hit, both
        ' pRet and _snapshotRecord receive the row, which prepares for UpdateFromSnapshot or
        ' Upsert.
        sqlStr = sqlStr & " where s_name = '" & FormatValue(pStr_Dai1.Trim, 50) & "'"
        sqlStr = sqlStr & "   and p_code = '" & FormatValue(pStr_Dai2.Trim, 20) & "'"
        sqlStr = sqlStr & "   and fullfname = '" & FormatValue(pStr_Dai3.Trim, 255) & "'"
        iRtn = FetchRecordSql(sqlStr, pRet)
        Return iRtn
    End Function

    Public Function GetRecordBySql(ByVal pSQL As String, ByRef pRet As FileRecord) As Integer
        ' When the SQL returns several rows, only the first is mapped; the rest are discarded when
        ' the reader closes.
        Return FetchRecordSql(pSQL, pRet)
    End Function

    Public Function UpdateFromSnapshot(ByRef pCk As FileRecord) As Integer
        If IsNothing(_snapshotRecord) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav010.UpdateSQL", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return NotLoadedCode
        End If
        ' Writes only the columns that differ from _snapshotRecord, conditioned on the snapshot's
        ' key and lastupdate. On success, the snapshot becomes pCk, so repeated calls each send
        ' only the newer changes.
        Dim iRtn As Integer = UpdateDifferences(pCk, _snapshotRecord)
        If iRtn > 0 Then
            _snapshotRecord = pCk
        End If
        Return iRtn
    End Function

    Public Function Upsert(ByRef pCk As FileRecord) As Integer
        ' Inserts when the key is absent. Otherwise it updates only the fields that differ from
        ' _snapshotRecord, which must come from a prior fetch of the same row, or the lastupdate
        ' condition will not match and StaleRecordCode results.
        Dim iRtn As Integer = UpsertRecord(pCk, _snapshotRecord)
        If iRtn > 0 Then
            _snapshotRecord = pCk
        End If
        Return iRtn
    End Function

    Public Function DeleteRecord(ByRef pCk As FileRecord, Optional ByVal pClear As Boolean = True) As Integer
        ' A successful delete clears _snapshotRecord unless pClear is False. A result of 1 can
        ' also mean the row no longer existed.
        Dim iRtn As Integer = DeleteMatching(pCk)
        If iRtn > 0 And pClear Then
            _snapshotRecord = Nothing
        End If
        Return iRtn
    End Function

    Public Function DeleteByKey(ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String, ByVal pi_Dai4 As Integer, Optional ByVal pClear As Boolean = True) As Integer
        ' pi_Dai4 must equal the stored lastupdate, or no row is deleted. The snapshot is cleared
        ' on success unless pClear is False.
        Dim iRtn As Integer = DeleteByKeySql(pStr_Dai1, pStr_Dai2, pStr_Dai3, pi_Dai4)
        If iRtn > 0 And pClear Then
            _snapshotRecord = Nothing
        End If
        Return iRtn
    End Function

    ''' <summary>
    ''' SQL文で1値を取得する。取得できない時は、pType=2:0 / 1:"" を返す
    ''' </summary>
    Public Function GetValue(ByVal pSQL As String, Optional ByVal pType As Integer = 1, Optional ByRef pErrMsg As String = Nothing) As Object
        Dim lw_Return As Object = GetScalarSql(pSQL, pErrMsg)
        ' A Nothing result (no row, or a caught error) maps to 0 for pType 2 and to an empty
        ' string for pType 1. Any other pType returns Nothing. A NULL column comes back as DBNull,
        ' which is not Nothing and is returned as is.
        If IsNothing(lw_Return) Then
            Select Case pType
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return lw_Return
            End Select
        End If
        Return lw_Return
    End Function

    Public Function GetValueByKey(ByVal pField As String, ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String, Optional ByVal pType As Integer = 1, Optional ByRef pErrMsg As String = Nothing) As Object
        ' pField is inserted verbatim into the select list, so it can be any column or expression.
        ' A missing result maps by pType as in GetValue.
        Dim lw_Return As Object = GetValueByKeySql(pField, pStr_Dai1, pStr_Dai2, pStr_Dai3, pErrMsg)
        If IsNothing(lw_Return) Then
            Select Case pType
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return lw_Return
            End Select
        End If
        Return lw_Return
    End Function

    Public Function FormatCurrent() As String
        ' One CSV line of CurrentRecord in column order, shaped by QuoteMode and EscapeMode.
        Return BuildCsvRow(CurrentRecord)
    End Function

    Public Function FormatRecord(ByRef pmk As FileRecord) As String
        Return BuildCsvRow(pmk)
    End Function

    Public Sub ClearRecord(ByRef kxp As FileRecord)
        ResetRecordFields(kxp)
    End Sub

    Public Sub ClearRecords(ByRef pRows() As FileRecord)
        Dim i As Integer = 0
        ' Resets every element in place. Array elements of a structure type are stored in the
        ' array, so the caller's array itself changes.
        For i = 0 To pRows.Length - 1
            ResetRecordFields(pRows(i))
        Next
    End Sub

    Public Sub LoadRecord(ByRef pMar As OdbcDataReader, ByRef pCr As FileRecord)
        ' Maps whatever row the reader is positioned on; the caller must already have called Read
        ' on it.
        MapReaderToRecord(pMar, pCr)
    End Sub

    Public Function GetArray(ByVal pSQL As String, ByRef p_Row() As FileRecord, Optional ByRef p_str As String = Nothing) As Integer
        ' p_Row is replaced. No rows or an error leaves an empty array; otherwise it holds one
        ' element per row, and that count is returned.
        Return ReadArraySql(pSQL, p_Row, p_str)
    End Function

    Public Function CreateTable() As String
        ' Returns an empty string on success or the error text on failure. The SQL dialect follows
        ' the database type _sqlFormatter reports for the write connection.
        Return CreateTableForDatabase()
    End Function

    Public Function DropTable() As String
        ' Returns an empty string on success or the error text from ExecuteNonQuery on failure.
        Return DropTableSql()
    End Function
#End Region


#Region "内部処理プロシージャー"
    ''' <summary>
    ''' Table情報を保持する変数の初期化　と ロックコード生成 & 書き込み用コマンド生成
    ''' </summary>
    Protected Function Initialize() As Integer
        ' Both working records are reset and _isLoaded cleared before the lock identifier is
        ' chosen and the write command created. Returns 1, or GeneralErrorCode if the command
        ' could not be built.
        Dim iRtn As Integer
        Dim uModelC As String

        Call ResetRecordFields(CurrentRecord)
        Call ResetRecordFields(_originalRecord)
        _isLoaded = False
        uModelC = GetMacAddressMode()
        ' A setting of "1" takes the identifier from bqf(). Any other value, including the default
        ' "0", passes the trimmed machine name through bin with length 30, which is the width of
        ' lockfg in both CREATE TABLE statements.
        If uModelC = "1" Then
            _lockOwnerId = _sqlFormatter.bqf()
        Else
            _lockOwnerId = _sqlFormatter.bin(System.Environment.MachineName.Trim, 30, False)
        End If

        iRtn = EnsureWriteCommand()
        Return iRtn

    End Function

    ''' <summary>
    ''' 書き込み用コマンドオブジェクト生成（共通処理）
    ''' </summary>
    Protected Function EnsureWriteCommand() As Integer
        ' Creates the command only once, so later calls such as Reinitialize reuse it. It starts
        ' with empty text because every caller sets CommandText before executing.
        Try
            If _writeCommand Is Nothing Then
                _writeCommand = New OdbcCommand("", _secondaryConnection)
            End If
        Catch ex As Exception
            If _writeCommand IsNot Nothing Then
                _writeCommand.Dispose()
            End If
            MsgBox("書き込み用コマンドの生成に失敗しました on ClsODBC_dav010._CmdWt生成  Table=dav010  " & vbCrLf & ex.ToString)
            Return GeneralErrorCode
        End Try
        Return 1
    End Function

    Protected Function GetMacAddressMode() As String
        Dim uModelC As Object

        ' Reads the mode from SettingsSectionName under the application's assembly name, falling
        ' back to "0". The value is converted to a string so Initialize can compare it with "1".
        uModelC = StartupModule.Sync.GetSetting(SettingsSectionName, My.Application.Info.AssemblyName, MaxMacAddressKey, "0")

        Return CStr(uModelC)

    End Function

    Protected Function ReadSetting(ByVal pLimit As String) As Integer
        Dim uModelC As Integer = 0
        ' Passes pLimit to SaveSetting under the same section and key GetMacAddressMode reads, and
        ' returns whatever that call returns.
        uModelC = StartupModule.Sync.SaveSetting(SettingsSectionName, My.Application.Info.AssemblyName, MaxMacAddressKey, pLimit)
        Return uModelC

    End Function

    Protected Function FormatValue(ByVal pValue As String, ByVal piPLen As Integer) As String
        Dim returnStr As String

        ' Example: with the default flags, a value sent with length 255 goes through
        ' TrimToLength(value, 255) and then EscapeQuotes. Only lengths at or above MaxFieldLength
        ' skip the shortening step.
        If piPLen < MaxFieldLength Then
            If TruncateByChars Then
                returnStr = _sqlFormatter.EscapeQuotes(_sqlFormatter.TrimByBytes(pValue, piPLen, Nothing), WrapWithQuotes)
            Else
                returnStr = _sqlFormatter.EscapeQuotes(_sqlFormatter.TrimToLength(pValue, piPLen), WrapWithQuotes)
            End If
        Else
            returnStr = _sqlFormatter.EscapeQuotes(pValue, WrapWithQuotes)
        End If

        FormatValue = returnStr
    End Function

    ''' <summary>
    ''' SELECT文で件数を取得する
    ''' </summary>
    Protected Function SelectCount(ByVal _SQL As String, Optional ByRef p_str As String = Nothing) As Integer
        ' Count helper used by CountRecords, CheckForeignLocks and the delete methods. The
        ' statement is split by SplitCondition, and only the condition it yields is rewrapped by
        ' BuildWhere under _tableName. When p_str is supplied, errors go into it instead of a
        ' message box.
        Dim lw_get As Object
        Dim lw_cntSQL As String
        Dim DBName, Tblname, WhereString As String

        DBName = ""
        Tblname = ""
        WhereString = ""

        lw_cntSQL = ""

        Try

            _sqlFormatter.SplitCondition(_SQL, DBName, Tblname, WhereString)
            lw_cntSQL = "Select count(*) " & " from " & _tableName & " " & _sqlFormatter.BuildWhere(WhereString)

            'Commandオブジェクトの作成
            _writeCommand.CommandText = lw_cntSQL
            lw_get = _writeCommand.ExecuteScalar()

            ' Both a zero count and a DBNull result give 0; any other value is converted with
            ' CInt.
            If lw_get = 0 Then
                Return 0
            Else
                If IsDBNull(lw_get) Then
                    Return 0
                Else
                    Return CInt(lw_get)
                End If
            End If

        Catch ex As Exception
            Dim lw_errMsg As String = "データ件数の取得に失敗しました。 on  ClsODBC_ProductMaster._SelectCount" & vbCrLf _
                        & lw_cntSQL & vbCrLf _
                        & ex.ToString
            If p_str IsNot Nothing Then
                p_str = lw_errMsg
            Else
                MessageBox.Show(lw_errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return GeneralErrorCode

        End Try

    End Function

    ''' <summary>
    ''' ODBCリーダー　を開く
    ''' </summary>
    Protected Function OpenDataReader(ByRef pSQLstring As String) As Integer
        Dim lw_module As Integer = 0

        Try

            ' Closing first also clears CurrentRecord, _originalRecord and _isLoaded, so unsaved
            ' edits in CurrentRecord are lost when a new query opens.
            lw_module = CloseDataReader()    'データオープン前に、一度前のdrをクローズさせておく

            ' BuildReaderSql receives the caller's text and the table name and produces the
            ' statement actually executed and kept in _readSql.
            _readSql = _sqlFormatter.BuildReaderSql(pSQLstring, _tableName)

            _readCommand = New OdbcCommand(_readSql, _primaryConnection)
            ' The transaction belongs to _secondaryConnection, so it can be attached here only
            ' when both fields are the same connection. With two owned connections, reads run
            ' outside the write transaction.
            If _inTransaction AndAlso _primaryConnection Is _secondaryConnection Then _readCommand.Transaction = _transaction
            _dataReader = _readCommand.ExecuteReader()        'データリーダーの生成

        Catch ex As Exception
            lw_module = CloseDataReader()
            MsgBox("データリーダーのオープンに失敗しました on ClsODBC_dav010._drOpen Table=dav010  " & vbCrLf _
                   & _readSql & vbCrLf _
                   & ex.ToString)
            Return GeneralErrorCode
        End Try

        ' An empty result closes the reader at once and returns 0. A ReadNext after that returns
        ' NotLoadedCode rather than 0.
        If _dataReader.HasRows = False Then
            lw_module = CloseDataReader()
            Return 0        'データなし
        End If

        ' Opening a new reader leaves no row loaded until the first successful ReadNext.
        _isLoaded = False
        Return 1

    End Function

    ''' <summary>
    ''' Readerから次のレコードを読み込む。
    ''' </summary>
    ''' <returns>0:EOF 1:正常読込 負:エラー</returns>
    Protected Function ReadNextRecord() As Integer
        Dim bRtn As Integer
        Dim lw_module As Integer = 0

        If _dataReader Is Nothing OrElse _dataReader.IsClosed Then
            Return NotLoadedCode
        End If
        Try
            ' Each row is mapped into _originalRecord first and then copied to CurrentRecord. The
            ' two start equal, so later edits to CurrentRecord show up as differences in
            ' UpdateCurrent.
            If _dataReader.Read() Then
                'レコードから値を抜く（Structureにコピー）
                MapReaderToRecord(_dataReader, _originalRecord)
                CopyRecord(_originalRecord, CurrentRecord)

                _isLoaded = True
                bRtn = 1
            Else

                ' End of data closes the reader and clears both records, so after 0 is returned
                ' CurrentRecord holds no row.
                lw_module = CloseDataReader()
                bRtn = 0
            End If

        Catch ex As Exception
            lw_module = CloseDataReader()
            MsgBox("次レコードの取得に失敗しました on ClsODBC_dav010._drNext Table=dav010  " & vbCrLf & ex.ToString)
            Return GeneralErrorCode
        End Try
        Return bRtn
    End Function

    ''' <summary>
    '''  データリーダークローズ
    ''' </summary>
    Protected Function CloseDataReader() As Integer
        Dim bRtn As Integer

        Try
            ' Called before each new reader, at end of data and on read errors. The reader is
            ' closed only if still open, and the record state is cleared on both the success path
            ' and the failure path.
            If (_dataReader IsNot Nothing) AndAlso _dataReader.IsClosed = False Then
                _dataReader.Close()
            End If
            If _readCommand IsNot Nothing Then
                _readCommand.Dispose()
            End If

            ResetRecordFields(CurrentRecord)
            ResetRecordFields(_originalRecord)
            _isLoaded = False             '読込済フラグクリア
            bRtn = 1
        Catch ex As Exception
            MsgBox("データリーダーのクローズに失敗しました。 on ClsODBC_dav010._drClose Table=dav010  " & vbCrLf & ex.ToString)
            ResetRecordFields(CurrentRecord)
            ResetRecordFields(_originalRecord)
            _isLoaded = False             '読込済フラグクリア
            Return GeneralErrorCode
        End Try
        Return bRtn

    End Function

    ''' <summary>
    ''' ODBCトランザクション開始
    ''' </summary>
    Protected Function TryBeginTransaction() As Integer
        ' A second begin while a transaction is open returns 0 and keeps the existing transaction.
        If _inTransaction = True Then
            Return 0
        End If

        Try
            ' Assigning the transaction to _writeCommand makes every later write, count and scalar
            ' read through that command part of it until commit or rollback.
            _transaction = _secondaryConnection.BeginTransaction()                'トランザクションオブジェクト生成
            _writeCommand.Transaction = _transaction
            _inTransaction = True

            Return 1
        Catch ex As Exception
            Return GeneralErrorCode
        End Try
    End Function

    ''' <summary>
    '''  トランザクションのコミット
    ''' </summary>
    Protected Function TryCommit() As Integer
        If _inTransaction = False Then
            Return 0
        End If

        Try
            ' _inTransaction is cleared only after a successful commit, so a failed commit can
            ' still be followed by TryRollback.
            _transaction.Commit()
            _inTransaction = False
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav010._CommitTransaction" & vbCrLf & ex.ToString)
            Return GeneralErrorCode
        End Try
    End Function

    ''' <summary>
    ''' トランザクションのロールバック
    ''' </summary>
    Protected Function TryRollback() As Integer
        If _inTransaction = False Then
            Return 0
        End If

        Try
            ' Same pattern as TryCommit: the flag is cleared only when the rollback succeeds.
            _transaction.Rollback()
            _inTransaction = False
            Return 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav010._RollbackTransaction" & vbCrLf & ex.ToString)
            Return GeneralErrorCode
        End Try
    End Function

    ''' <summary>
    ''' 構造体変数の初期化
    ''' </summary>
    Protected Sub ResetRecordFields(ByRef kxp As FileRecord)
        ' Strings become empty rather than Nothing, and numbers become zero. The key-building
        ' methods call Trim on these fields and rely on this. A default FileRecord that was never
        ' reset still has Nothing strings.
        kxp.SiteName = ""
        kxp.Code = ""
        kxp.WorkNo = 0
        kxp.FullFileName = ""
        kxp.WebFileName = ""
        kxp.FileUpdated = ""
        ' New Decimal is zero, so both size fields read as 0 after a reset.
        kxp.FileSize = New Decimal
        kxp.WebSize = New Decimal
        kxp.BaseFolder = ""
        kxp.OriginalFileName = ""
        kxp.WorkFlag = 0
        kxp.Lot = ""
        kxp.ClientName = ""
        kxp.History = ""
        kxp.ErrorMessage = ""
        kxp.ReferenceUpdated = ""
        kxp.ReferenceWebDate = ""
        kxp.Extra01 = ""
        kxp.Extra02 = ""
        kxp.Extra03 = ""
        kxp.Extra04 = ""
        kxp.Extra05 = ""
        kxp.Extra06 = ""
        kxp.Extra07 = ""
        kxp.LockFlag = ""
        kxp.IsEnabled = ""
        kxp.LastUpdate = 0
    End Sub

    ''' <summary>
    ''' 構造体pMvarのデータをpCxへコピー
    ''' </summary>
    Protected Sub CopyRecord(ByRef pMvar As FileRecord, ByRef pCx As FileRecord)
        ' Field-by-field copy from pMvar into pCx. Both parameters are ByRef, so the target is the
        ' caller's own variable, such as CurrentRecord or _snapshotRecord.
        pCx.SiteName = pMvar.SiteName
        pCx.Code = pMvar.Code
        pCx.WorkNo = pMvar.WorkNo
        pCx.FullFileName = pMvar.FullFileName
        pCx.WebFileName = pMvar.WebFileName
        pCx.FileUpdated = pMvar.FileUpdated
        pCx.FileSize = pMvar.FileSize
        pCx.WebSize = pMvar.WebSize
        pCx.BaseFolder = pMvar.BaseFolder
        pCx.OriginalFileName = pMvar.OriginalFileName
        pCx.WorkFlag = pMvar.WorkFlag
        pCx.Lot = pMvar.Lot
        pCx.ClientName = pMvar.ClientName
        pCx.History = pMvar.History
        pCx.ErrorMessage = pMvar.ErrorMessage
        pCx.ReferenceUpdated = pMvar.ReferenceUpdated
        pCx.ReferenceWebDate = pMvar.ReferenceWebDate
        pCx.Extra01 = pMvar.Extra01
        pCx.Extra02 = pMvar.Extra02
        pCx.Extra03 = pMvar.Extra03
        pCx.Extra04 = pMvar.Extra04
        pCx.Extra05 = pMvar.Extra05
        pCx.Extra06 = pMvar.Extra06
        pCx.Extra07 = pMvar.Extra07
        pCx.LockFlag = pMvar.LockFlag
        pCx.IsEnabled = pMvar.IsEnabled
        pCx.LastUpdate = pMvar.LastUpdate
    End Sub

    ''' <summary>
    ''' 指定データリーダーから構造体へ取り出し
    ''' </summary>
    Protected Sub MapReaderToRecord(ByRef pMar As OdbcDataReader, ByRef pCr As FileRecord)
        ' Reset first, so a column missing from the result keeps its cleared value instead of
        ' stale data.
        ResetRecordFields(pCr)

        ' Uses unstructured error handling. Error 9, raised when a column name is not in the
        ' result, resumes at the next statement. Any other error shows a message and leaves the
        ' method, so fields after the failing one keep their reset values.
        On Error GoTo ValError

        ' A DBNull column becomes an empty string or zero, matching ResetRecordFields, so NULL and
        ' empty cannot be told apart once a row is loaded.
        If IsDBNull(pMar.Item("s_name")) Then
            pCr.SiteName = ""
        Else
            pCr.SiteName = CType(pMar.Item("s_name"), String)
        End If
        If IsDBNull(pMar.Item("p_code")) Then
            pCr.Code = ""
        Else
            pCr.Code = CType(pMar.Item("p_code"), String)
        End If
        If IsDBNull(pMar.Item("work_no")) Then
            pCr.WorkNo = 0
        Else
            pCr.WorkNo = CType(pMar.Item("work_no"), Integer)
        End If
        If IsDBNull(pMar.Item("fullfname")) Then
            pCr.FullFileName = ""
        Else
            pCr.FullFileName = CType(pMar.Item("fullfname"), String)
        End If
        If IsDBNull(pMar.Item("webfname")) Then
            pCr.WebFileName = ""
        Else
            pCr.WebFileName = CType(pMar.Item("webfname"), String)
        End If
        If IsDBNull(pMar.Item("fupdate")) Then
            pCr.FileUpdated = ""
        Else
            pCr.FileUpdated = CType(pMar.Item("fupdate"), String)
        End If
        If IsDBNull(pMar.Item("fsize")) Then
            pCr.FileSize = 0
        Else
            ' fsize and websize are declared as currency or money in the DDL and read as Decimal
            ' here.
            pCr.FileSize = CType(pMar.Item("fsize"), Decimal)
        End If
        If IsDBNull(pMar.Item("websize")) Then
            pCr.WebSize = 0
        Else
            pCr.WebSize = CType(pMar.Item("websize"), Decimal)
        End If
        If IsDBNull(pMar.Item("basefolder")) Then
            pCr.BaseFolder = ""
        Else
            pCr.BaseFolder = CType(pMar.Item("basefolder"), String)
        End If
        If IsDBNull(pMar.Item("orgfname")) Then
            pCr.OriginalFileName = ""
        Else
            pCr.OriginalFileName = CType(pMar.Item("orgfname"), String)
        End If
        If IsDBNull(pMar.Item("wkfg")) Then
            pCr.WorkFlag = 0
        Else
            pCr.WorkFlag = CType(pMar.Item("wkfg"), Integer)
        End If
        If IsDBNull(pMar.Item("lot")) Then
            pCr.Lot = ""
        Else
            pCr.Lot = CType(pMar.Item("lot"), String)
        End If
        If IsDBNull(pMar.Item("cname")) Then
            pCr.ClientName = ""
        Else
            pCr.ClientName = CType(pMar.Item("cname"), String)
        End If
        If IsDBNull(pMar.Item("history")) Then
            pCr.History = ""
        Else
            pCr.History = CType(pMar.Item("history"), String)
        End If
        If IsDBNull(pMar.Item("err_msg")) Then
            pCr.ErrorMessage = ""
        Else
            pCr.ErrorMessage = CType(pMar.Item("err_msg"), String)
        End If
        If IsDBNull(pMar.Item("refupdate")) Then
            pCr.ReferenceUpdated = ""
        Else
            pCr.ReferenceUpdated = CType(pMar.Item("refupdate"), String)
        End If
        If IsDBNull(pMar.Item("refwebdate")) Then
            pCr.ReferenceWebDate = ""
        Else
            pCr.ReferenceWebDate = CType(pMar.Item("refwebdate"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo01")) Then
            pCr.Extra01 = ""
        Else
            pCr.Extra01 = CType(pMar.Item("dav010_yo01"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo02")) Then
            pCr.Extra02 = ""
        Else
            pCr.Extra02 = CType(pMar.Item("dav010_yo02"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo03")) Then
            pCr.Extra03 = ""
        Else
            pCr.Extra03 = CType(pMar.Item("dav010_yo03"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo04")) Then
            pCr.Extra04 = ""
        Else
            pCr.Extra04 = CType(pMar.Item("dav010_yo04"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo05")) Then
            pCr.Extra05 = ""
        Else
            pCr.Extra05 = CType(pMar.Item("dav010_yo05"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo06")) Then
            pCr.Extra06 = ""
        Else
            pCr.Extra06 = CType(pMar.Item("dav010_yo06"), String)
        End If
        If IsDBNull(pMar.Item("dav010_yo07")) Then
            pCr.Extra07 = ""
        Else
            pCr.Extra07 = CType(pMar.Item("dav010_yo07"), String)
        End If
        If IsDBNull(pMar.Item("lockfg")) Then
            pCr.LockFlag = ""
        Else
            pCr.LockFlag = CType(pMar.Item("lockfg"), String)
        End If
        If IsDBNull(pMar.Item("enabled")) Then
            pCr.IsEnabled = ""
        Else
            pCr.IsEnabled = CType(pMar.Item("enabled"), String)
        End If
        If IsDBNull(pMar.Item("lastupdate")) Then
            pCr.LastUpdate = 0
        Else
            pCr.LastUpdate = CType(pMar.Item("lastupdate"), Integer)
        End If

        Exit Sub


ValError:
        ' Error 9 covers a requested column absent from the result set; the remaining columns are
        ' still read.
        If Err.Number = 9 Then
            'データがない時
            Resume Next
        Else
            MsgBox("構造体セットエラー on ClsODBC_dav010._SetData エラー番号=" & CStr(Err.Number) & "：" & Err.ToString)
        End If
    End Sub

    Protected Function ReadArraySql(ByVal _SQL As String, ByRef p_Row() As FileRecord, Optional ByRef p_str As String = Nothing) As Integer
        Dim i As Integer = 0

        ' The array holds one element while the query runs. It is shrunk to zero elements when no
        ' rows come back or on error.
        ReDim p_Row(0)        '   最初の０ｲﾝﾀﾞｯｸｽだけを残す

        If p_str IsNot Nothing Then
            p_str = ""
        End If

        Dim drRd_ As OdbcDataReader = Nothing  'DataReader
        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = _SQL
            ' Runs on _writeCommand over the write connection, inside any open transaction, and
            ' does not touch _dataReader or _isLoaded.
            drRd_ = _writeCommand.ExecuteReader()  'DataReader

            If drRd_.HasRows = False Then
                ReDim p_Row(-1)
                drRd_.Close()
                Return 0        'データなし
            End If

            i = 0
            While drRd_.Read()
                ' The array grows by one element per row. For example, three rows give indices 0
                ' to 2 and a return value of 3.
                ReDim Preserve p_Row(i)

                MapReaderToRecord(drRd_, p_Row(i))
                i += 1
            End While

            drRd_.Close()
            '実行結果として返す
            Return i

        Catch ex As Exception
            If (drRd_ IsNot Nothing) AndAlso (drRd_.IsClosed = False) Then
                drRd_.Close()
            End If
            If p_str IsNot Nothing Then
                p_str = "データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav010._GetArrSQL" & vbCrLf _
                        & _SQL & vbCrLf _
                        & ex.ToString
            Else
                MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav010._GetArrSQL" & vbCrLf _
                        & _SQL & vbCrLf _
                        & ex.ToString)
            End If
            ReDim p_Row(-1)

            Return GeneralErrorCode
        End Try

    End Function

    ''' <summary>
    ''' キー確認用の読み込み
    '''     s_name,p_code,fullfname項目をkey項目とする
    ''' </summary>
    Protected Function CheckExistsKeys(ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String) As Integer
        Dim lw_cntSQL As String = ""
        Dim returnCount As Integer = 0

        lw_cntSQL = "select count(*)" & " from " & _tableName & " "
        ' Keys are trimmed and shortened like every key condition in the class (50, 20, 255), so a
        ' lookup matches rows written through the same shortening. The raw count is returned, not
        ' 1.
        lw_cntSQL = lw_cntSQL & " where s_name = '" & FormatValue(pStr_Dai1.Trim, 50) & "'"
        lw_cntSQL = lw_cntSQL & "   and p_code = '" & FormatValue(pStr_Dai2.Trim, 20) & "'"
        lw_cntSQL = lw_cntSQL & "   and fullfname = '" & FormatValue(pStr_Dai3.Trim, 255) & "'"
        lw_cntSQL = lw_cntSQL & ";"

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = lw_cntSQL
            returnCount = CInt(_writeCommand.ExecuteScalar())

            If returnCount < 1 Then
                Return 0
            End If

            Return returnCount

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav010._IsExist" & vbCrLf _
                    & lw_cntSQL & vbCrLf _
                    & ex.ToString)
            Return GeneralErrorCode

        End Try

    End Function

    ''' <summary>
    ''' キー確認用の読み込み
    '''     入力SQLで確認する
    ''' </summary>
    Protected Function CheckExistsSql(ByVal pSQLstring As String) As Integer
        Dim icount As Integer = 0

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = pSQLstring
            ' Any scalar convertible by CInt is accepted; values below 1 become 0.
            icount = CInt(_writeCommand.ExecuteScalar)

            If icount < 1 Then
                Return 0
            End If

            Return icount

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav010._IsExistSQL" & vbCrLf _
                    & pSQLstring & vbCrLf _
                    & ex.ToString)
            Return GeneralErrorCode

        End Try

    End Function

    ''' <summary>
    ''' レコードがあるかを調べる
    '''   s_name,p_code,fullfname項目をkey項目とする
    ''' </summary>
    Protected Function CheckExistsRecord(ByRef pCk As FileRecord) As Integer
        Dim _SQL As String = ""
        Dim icount As Integer = 0

        'SQL文の生成（SELECT)
        _SQL = ""
        _SQL &= "select count(*) " & " from " & _tableName & " "
        _SQL &= " where s_name = '" & FormatValue(pCk.SiteName.Trim, 50) & "'"
        _SQL &= "   and p_code = '" & FormatValue(pCk.Code.Trim, 20) & "'"
        _SQL &= "   and fullfname = '" & FormatValue(pCk.FullFileName.Trim, 255) & "'"
        _SQL &= ";"

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = _SQL
            icount = CInt(_writeCommand.ExecuteScalar())

            ' Unlike CheckExistsKeys, any count of one or more becomes 1, which is the exact value
            ' UpsertRecord and SaveRecord test with Case 1.
            If icount < 1 Then
                Return 0
            End If

            Return 1

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav010._IsExist" & vbCrLf _
                    & _SQL & vbCrLf _
                    & ex.ToString)
            Return GeneralErrorCode

        End Try
    End Function


    ''' <summary>
    ''' カレントレコードがあるかを調べる
    '''   s_name,p_code,fullfname項目をkey項目とする
    ''' </summary>
    Protected Function CheckExistsCurrent() As Integer
        Dim _SQL As String = ""
        Dim icount As Integer = 0

        'SQL文の生成（SELECT)
        _SQL = ""
        _SQL &= "select count(*) " & " from " & _tableName & " "
        ' Same test as CheckExistsRecord, using CurrentRecord's key.
        _SQL &= " where s_name = '" & FormatValue(CurrentRecord.SiteName.Trim, 50) & "'"
        _SQL &= "   and p_code = '" & FormatValue(CurrentRecord.Code.Trim, 20) & "'"
        _SQL &= "   and fullfname = '" & FormatValue(CurrentRecord.FullFileName.Trim, 255) & "'"
        _SQL &= ";"

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = _SQL
            icount = CInt(_writeCommand.ExecuteScalar())

            If icount < 1 Then
                Return 0
            End If

            Return 1

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav010._IsExist" & vbCrLf _
                    & _SQL & vbCrLf _
                    & ex.ToString)
            Return GeneralErrorCode

        End Try
    End Function

    ''' <summary>
    ''' カレントレコードの全項目アップデート
    ''' </summary>
    ''' <returns>影響を受けた行数　負:エラー</returns>
    ''' <remarks>whereは、s_name,p_code,fullfname に固定</remarks>
    Protected Function UpdateAllColumns() As Integer

        Dim _SQL As String = ""
        Dim iRtn As Integer = 0
        Dim errStr As String = ""

        _SQL = ""
        _SQL = _SQL & "Update " & _tableName & " Set "
        ' Rewrites all 27 columns of the row whose key equals CurrentRecord's. There is no
        ' lastupdate or lock condition and no new stamp. SET values go through bin, while the
        ' WHERE values go through FormatValue.
        _SQL = _SQL & "s_name= '" & _sqlFormatter.bin(CurrentRecord.SiteName, 50, False) & "',"
        _SQL = _SQL & "p_code= '" & _sqlFormatter.bin(CurrentRecord.Code, 20, False) & "',"
        _SQL = _SQL & "work_no= " & CStr(CurrentRecord.WorkNo) & ","
        _SQL = _SQL & "fullfname= '" & _sqlFormatter.bin(CurrentRecord.FullFileName, 255, False) & "',"
        _SQL = _SQL & "webfname= '" & _sqlFormatter.bin(CurrentRecord.WebFileName, 2000, False) & "',"
        _SQL = _SQL & "fupdate= '" & _sqlFormatter.bin(CurrentRecord.FileUpdated, 15, False) & "',"
        _SQL = _SQL & "fsize= " & CStr(CurrentRecord.FileSize) & ","
        _SQL = _SQL & "websize= " & CStr(CurrentRecord.WebSize) & ","
        _SQL = _SQL & "basefolder= '" & _sqlFormatter.bin(CurrentRecord.BaseFolder, 255, False) & "',"
        _SQL = _SQL & "orgfname= '" & _sqlFormatter.bin(CurrentRecord.OriginalFileName, 255, False) & "',"
        _SQL = _SQL & "wkfg= " & CStr(CurrentRecord.WorkFlag) & ","
        _SQL = _SQL & "lot= '" & _sqlFormatter.bin(CurrentRecord.Lot, 15, False) & "',"
        _SQL = _SQL & "cname= '" & _sqlFormatter.bin(CurrentRecord.ClientName, 50, False) & "',"
        _SQL = _SQL & "history= '" & _sqlFormatter.bin(CurrentRecord.History, 1000, False) & "',"
        _SQL = _SQL & "err_msg= '" & _sqlFormatter.bin(CurrentRecord.ErrorMessage, 255, False) & "',"
        _SQL = _SQL & "refupdate= '" & _sqlFormatter.bin(CurrentRecord.ReferenceUpdated, 20, False) & "',"
        _SQL = _SQL & "refwebdate= '" & _sqlFormatter.bin(CurrentRecord.ReferenceWebDate, 20, False) & "',"
        _SQL = _SQL & "dav010_yo01= '" & _sqlFormatter.bin(CurrentRecord.Extra01, 50, False) & "',"
        _SQL = _SQL & "dav010_yo02= '" & _sqlFormatter.bin(CurrentRecord.Extra02, 100, False) & "',"
        _SQL = _SQL & "dav010_yo03= '" & _sqlFormatter.bin(CurrentRecord.Extra03, 100, False) & "',"
        _SQL = _SQL & "dav010_yo04= '" & _sqlFormatter.bin(CurrentRecord.Extra04, 255, False) & "',"
        _SQL = _SQL & "dav010_yo05= '" & _sqlFormatter.bin(CurrentRecord.Extra05, 255, False) & "',"
        _SQL = _SQL & "dav010_yo06= '" & _sqlFormatter.bin(CurrentRecord.Extra06, 1000, False) & "',"
        _SQL = _SQL & "dav010_yo07= '" & _sqlFormatter.bin(CurrentRecord.Extra07, 1000, False) & "',"
        _SQL = _SQL & "lockfg= '" & _sqlFormatter.bin(CurrentRecord.LockFlag, 30, False) & "',"
        _SQL = _SQL & "enabled= '" & _sqlFormatter.bin(CurrentRecord.IsEnabled, 1, False) & "',"
        _SQL = _SQL & "lastupdate= " & CStr(CurrentRecord.LastUpdate)
        _SQL = _SQL & " where s_name = '" & FormatValue(CurrentRecord.SiteName.Trim, 50) & "'"
        _SQL = _SQL & "   and p_code = '" & FormatValue(CurrentRecord.Code.Trim, 20) & "'"
        _SQL = _SQL & "   and fullfname = '" & FormatValue(CurrentRecord.FullFileName.Trim, 255) & "'"
        _SQL = _SQL & ";"

        'クエリー実行
        iRtn = ExecuteNonQuery(_SQL, errStr)

        If iRtn < 0 Then
            MsgBox(errStr)
            Return iRtn
        End If

        ' _isLoaded is cleared only on success, so a failed update can be retried against the same
        ' baseline.
        _isLoaded = False

        Return iRtn

    End Function

    ''' <summary>
    ''' キー指定で1項目の値を取得する
    ''' </summary>
    ''' <returns>取得値 / エラー時 Nothing</returns>
    Protected Function GetValueByKeySql(ByVal pField As String, ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String, Optional ByRef pErrMsg As String = Nothing) As Object
        ' pErrMsg doubles as a mode switch: Nothing sends errors to a message box, while any
        ' string receives them. It is cleared first so an old message is not mistaken for a new
        ' failure.
        If pErrMsg IsNot Nothing Then
            pErrMsg = ""
        End If

        Dim lw_SQL As String
        lw_SQL = "select " & pField & " from " & _tableName & " "
        lw_SQL = lw_SQL & " where s_name = '" & FormatValue(pStr_Dai1.Trim, 50) & "'"
        lw_SQL = lw_SQL & "   and p_code = '" & FormatValue(pStr_Dai2.Trim, 20) & "'"
        lw_SQL = lw_SQL & "   and fullfname = '" & FormatValue(pStr_Dai3.Trim, 255) & "'"

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = lw_SQL
            ' ExecuteScalar yields Nothing when no row matches and DBNull when the column is NULL.
            ' GetValueByKey maps only the first case by pType.
            Dim lw_Return As Object = _writeCommand.ExecuteScalar()

            Return lw_Return

        Catch ex As Exception
            If pErrMsg IsNot Nothing Then
                pErrMsg = "GetValue の実行に失敗しました。 on ClsODBC_dav010._GetValue" & vbCrLf _
                                & lw_SQL & vbCrLf _
                                & ex.ToString
            Else
                MsgBox("GetValue の実行に失敗しました。 on ClsODBC_dav010._GetValue" & vbCrLf _
                                & lw_SQL & vbCrLf _
                                & ex.ToString)
            End If
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' SQL文で1値を取得する
    ''' </summary>
    ''' <param name="pSQL"></param>
    ''' <returns>取得値 / エラー時 Nothing</returns>
    Protected Function GetScalarSql(ByVal pSQL As String, Optional ByRef pErrMsg As String = Nothing) As Object
        ' Same reporting switch as GetValueByKeySql: a supplied pErrMsg is cleared and receives
        ' any error text.
        If pErrMsg IsNot Nothing Then
            pErrMsg = ""
        End If

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = pSQL

            Dim lw_Return As Object = _writeCommand.ExecuteScalar()

            Return lw_Return

        Catch ex As Exception
            If pErrMsg IsNot Nothing Then
                pErrMsg = "GetValueSQL の実行に失敗しました。 on ClsODBC_dav010._GetValueSQL" & vbCrLf _
                                & pSQL & vbCrLf _
                                & ex.ToString
            Else
                MsgBox("GetValueSQL の実行に失敗しました。 on ClsODBC_dav010._GetValueSQL" & vbCrLf _
                                & pSQL & vbCrLf _
                                & ex.ToString)
            End If
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' lock状態にある自システムのレコードを全解放
    ''' </summary>
    Protected Function ReleaseLocksSql(Optional ByVal pbAll As Boolean = False) As Integer
        Dim _ErrMsg As String = ""
        Dim sRtn As Integer = 0

        ' An empty lockfg is what every lock condition in this class treats as unlocked.
        Dim sSQL As String = "Update " & _tableName & " set lockfg='' "

        Dim sWhere As String = ""
        ' Without pbAll, only rows whose lockfg equals _lockOwnerId are cleared, so other owners'
        ' locks survive. With pbAll, the statement has no WHERE and clears every row.
        If pbAll = False Then 'lockcode付だけ
            sWhere = " where lockfg='" & _lockOwnerId & "'"
        Else
            sWhere = "" 'root User用
        End If

        sRtn = ExecuteNonQuery(sSQL & sWhere & ";", _ErrMsg)

        If sRtn < 0 Then
            MsgBox(_ErrMsg)
        End If

        Return sRtn

    End Function

    ''' <summary>
    ''' 他システムのロックがなければ、自lockcode をセットする
    ''' </summary>
    Protected Function ReleaseLocksMatchingSql(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        Dim _ErrMsg As String = ""
        Dim sRtn As Integer = 0

        ' The UPDATE stamps this instance's identifier into lockfg. pWhere is appended verbatim,
        ' so it must begin with WHERE.
        Dim selectSQL As String = "Update " & _tableName & " set lockfg='" & _lockOwnerId & "'  "

        ' Locks are written only after CheckForeignLocks finds no matching row locked by another
        ' identifier. Its negative result (the negated foreign-lock count or an error) is passed
        ' back unchanged.
        sRtn = CheckForeignLocks(pWhere, pErrMsg)

        If sRtn < 0 Then
            Return sRtn
        End If

        sRtn = ExecuteNonQuery(selectSQL & pWhere & ";", _ErrMsg)

        If sRtn < 0 Then
            If pErrMsg IsNot Nothing Then
                pErrMsg = _ErrMsg
            Else
                MsgBox(_ErrMsg)
            End If
        End If

        Return sRtn

    End Function

    ''' <summary>
    ''' 他システムがロック中のレコードがあるかを確認する。なければ 1、あれば 件数 * -1
    ''' </summary>
    ''' <param name="pWhere"></param>
    Protected Function CheckForeignLocks(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        Dim sRtn As Integer = 0

        ' Only the condition part matters here: SelectCount splits this statement and counts over
        ' _tableName with the condition it extracts.
        Dim selectSQL As String = "select count(*) as  from  "

        selectSQL = selectSQL & _tableName & " "                                   ' Table name
        ' A foreign lock means lockfg is neither empty nor this instance's identifier. Example:
        ' pWhere "where lot = 'A'" with two such rows locked elsewhere gives a count of 2 and a
        ' return of -2.
        selectSQL = selectSQL & pWhere & " and (lockfg <> '' and lockfg <> '" & _lockOwnerId & "') ;"

        sRtn = SelectCount(selectSQL)
        ' 0 foreign locks maps to 1 so that callers can treat any negative value as "do not
        ' proceed".
        If sRtn = 0 Then
            Return 1
        ElseIf sRtn > 0 Then
            If pErrMsg IsNot Nothing Then
                pErrMsg = "ロック中のレコードがある。件数=" & CStr(sRtn)
            End If

            Return sRtn * -1
        Else  'エラー
            Return sRtn
        End If

    End Function

    ''' <summary>
    ''' 他システムのロックがない場合、該当データをアップデートする。
    ''' </summary>
    Protected Function UpdateWhereUnlocked(ByVal pWhere As String, ByVal pSet As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        Dim _ErrMsg As String = ""
        Dim sRtn As Integer = 0

        Dim loSQL As String
        Dim hiSQL As String

        'lockfgで、自システムかどうかを確認してから、アップデート
        loSQL = pWhere & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' );"
        ' The lock condition is also placed in the UPDATE itself, so a row that picked up another
        ' identifier's lock after the check is skipped. Rows with an empty lock or this instance's
        ' lock are updated.
        hiSQL = "Update " & _tableName & " " & pSet & " " & loSQL

        ' If any matching row holds a foreign lock, nothing is updated at all, rather than only
        ' the free rows.
        sRtn = CheckForeignLocks(pWhere, pErrMsg)
        If sRtn < 0 Then
            Return sRtn
        End If

        sRtn = ExecuteNonQuery(hiSQL, _ErrMsg)

        If sRtn < 0 Then
            If pErrMsg IsNot Nothing Then
                pErrMsg = _ErrMsg
            Else
                MsgBox(_ErrMsg)
            End If
        End If

        Return sRtn
    End Function

    ''' <summary>
    ''' 削除。他システムのロックがない場合のみ
    ''' </summary>
    Protected Function DeleteWhereUnlocked(ByVal pWhere As String, Optional ByRef pErrMsg As String = Nothing) As Integer
        Dim _ErrMsg As String = ""
        Dim sRtn As Integer = 0

        Dim loSQL As String
        Dim hiSQL As String

        'lockfgで、自システムかどうかを確認してから、削除
        loSQL = pWhere & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' );"
        ' Same two-step pattern as UpdateWhereUnlocked: check for foreign locks, then delete only
        ' rows that are unlocked or locked by this instance.
        hiSQL = "delete from " & _tableName & "  " & loSQL

        sRtn = CheckForeignLocks(pWhere, pErrMsg)
        If sRtn < 0 Then
            Return sRtn
        End If

        sRtn = ExecuteNonQuery(hiSQL, _ErrMsg)

        If sRtn < 0 Then
            If pErrMsg IsNot Nothing Then
                pErrMsg = _ErrMsg
            Else
                MsgBox(_ErrMsg)
            End If
        End If

        Return sRtn
    End Function


    ''' <summary>
    ''' insert する
    ''' </summary>
    ''' <returns>1:正常終了 負:エラー</returns>
    Protected Function InsertRecord(ByRef pCk As FileRecord) As Integer
        Dim errStr As String = ""
        Dim iRtn As Integer = 0
        Dim lw_msg As String = ""

        ' Stamps lastupdate from bntGetSecondsNo(Now) and clears the lock before the SQL is built.
        ' Both changes reach the caller because pCk is ByRef, which lets Insert store an accurate
        ' snapshot.
        pCk.LastUpdate = CInt(_sqlFormatter.bntGetSecondsNo(Now))         'lastupdate
        pCk.LockFlag = ""                        'lockfg

        'SQL文の生成（INSERT)
        errStr = ""
        ' errStr holds the SQL text here. Values follow ColumnList order: text through FormatValue
        ' with its column width, numbers through CStr.
        errStr &= "Insert Into " & _tableName & " " & ColumnList & " Values ("
        errStr &= "'" & FormatValue(pCk.SiteName, 50) & "',"
        errStr &= "'" & FormatValue(pCk.Code, 20) & "',"
        errStr &= CStr(pCk.WorkNo) & ","
        errStr &= "'" & FormatValue(pCk.FullFileName, 255) & "',"
        errStr &= "'" & FormatValue(pCk.WebFileName, 2000) & "',"
        errStr &= "'" & FormatValue(pCk.FileUpdated, 15) & "',"
        errStr &= CStr(pCk.FileSize) & ","
        errStr &= CStr(pCk.WebSize) & ","
        errStr &= "'" & FormatValue(pCk.BaseFolder, 255) & "',"
        errStr &= "'" & FormatValue(pCk.OriginalFileName, 255) & "',"
        errStr &= CStr(pCk.WorkFlag) & ","
        errStr &= "'" & FormatValue(pCk.Lot, 15) & "',"
        errStr &= "'" & FormatValue(pCk.ClientName, 50) & "',"
        errStr &= "'" & FormatValue(pCk.History, 1000) & "',"
        errStr &= "'" & FormatValue(pCk.ErrorMessage, 255) & "',"
        errStr &= "'" & FormatValue(pCk.ReferenceUpdated, 20) & "',"
        errStr &= "'" & FormatValue(pCk.ReferenceWebDate, 20) & "',"
        errStr &= "'" & FormatValue(pCk.Extra01, 50) & "',"
        errStr &= "'" & FormatValue(pCk.Extra02, 100) & "',"
        errStr &= "'" & FormatValue(pCk.Extra03, 100) & "',"
        errStr &= "'" & FormatValue(pCk.Extra04, 255) & "',"
        errStr &= "'" & FormatValue(pCk.Extra05, 255) & "',"
        errStr &= "'" & FormatValue(pCk.Extra06, 1000) & "',"
        errStr &= "'" & FormatValue(pCk.Extra07, 1000) & "',"
        errStr &= "'" & FormatValue(pCk.LockFlag, 30) & "',"
        errStr &= "'" & FormatValue(pCk.IsEnabled, 1) & "',"
        errStr &= CStr(pCk.LastUpdate)
        errStr &= ");"

        'クエリー実行
        iRtn = ExecuteNonQuery(errStr, lw_msg)

        If iRtn < 0 Then
            MsgBox(lw_msg)
            Return iRtn
        End If

        ' A successful insert clears _isLoaded, so UpdateCurrent and DeleteCurrent need a fresh
        ' read afterwards. Success returns 1 whatever the affected-row count.
        _isLoaded = False

        Return 1

    End Function

    ''' <summary>
    ''' キーが存在すれば、差分のUpdateを行う。しないなら、insert処理
    ''' </summary>
    Protected Function UpsertRecord(ByRef pCk As FileRecord, ByRef pMk As FileRecord) As Integer
        Dim iRtn As Integer = 0

        ' The stamp and empty lock are set before the existence check. UpdateDifferences sets them
        ' again on the update path.
        pCk.LastUpdate = CInt(_sqlFormatter.bntGetSecondsNo(Now))         'lastupdate
        pCk.LockFlag = ""                        'lockfg

        'キー項目の存在チェック処理
        iRtn = CheckExistsRecord(pCk)
        ' 0 inserts, 1 updates the differences against pMk, and any negative existence result
        ' becomes GeneralErrorCode.
        Select Case iRtn
            Case 0
                Return InsertRecord(pCk)
            Case 1
                '前データ　+ キーが一致する時だけ更新する。
                Return UpdateDifferences(pCk, pMk)

            Case Else
                'エラーが発生
                Return GeneralErrorCode
        End Select

    End Function

    ''' <summary>
    ''' キーが存在すれば、Updateを行う。しないなら、insert処理
    ''' </summary>
    Protected Function SaveRecord(ByRef pCk As FileRecord) As Integer
        Dim iRtn As Integer = 0

        'キー項目の存在チェック処理
        iRtn = CheckExistsRecord(pCk)
        ' The update path writes every column and requires pCk.LastUpdate to match the stored
        ' value. For example, a record built from scratch with LastUpdate 0 whose key already
        ' exists with a nonzero stamp gets StaleRecordCode.
        Select Case iRtn
            Case 0
                Return InsertRecord(pCk)

            Case 1          'レコードがある時
                Return UpdateWithVersion(pCk)

            Case Else
                'エラーが発生
                Return GeneralErrorCode
        End Select
    End Function

    ''' <summary>
    '''    アップデート：  前データと異なる項目だけをアップデート
    '''                    前データの lastupdate と一致し、他システムのロックがない時のみ
    ''' </summary>
    ''' <remarks>
    '''　　　　　String項目で、引用符を含むデータは、更新できない</remarks>
    Protected Function UpdateDifferences(ByRef pCk As FileRecord, ByRef pMk As FileRecord) As Integer
        Dim reStr As String = ""
        Dim sqlStr As String = "Update " & _tableName & " Set "
        Dim setStr As String = ""
        Dim iRtn As Integer = 0
        Dim dBackup As String

        ' A baseline that was never filled has Nothing in SiteName, while a reset or fetched one
        ' has a string. This is how a cleared _snapshotRecord is detected.
        If IsNothing(pMk.SiteName) Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav010._UpdateSQL", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return NotLoadedCode
        End If

        'SQL文の生成（UPDATE)
        pCk.LastUpdate = CInt(_sqlFormatter.bntGetSecondsNo(Now))         'lastupdate
        ' The fresh stamp set just above normally differs from the baseline's, so lastupdate is
        ' written on every real update and changes the version other holders compare against.
        pCk.LockFlag = ""                        'lockfg

        ' The baseline lock is replaced by a marker before comparing, so pCk's empty lock always
        ' differs and lockfg is always reset to empty. The original value is restored below
        ' because pMk is the caller's variable, often _snapshotRecord.
        dBackup = pMk.LockFlag
        pMk.LockFlag = "~~^!\"                 'ロックコードに、ないであろう記号をセット（lockfg を必ず更新）
        setStr = ""

        If pCk.SiteName <> pMk.SiteName Then
            setStr &= "s_name= '" & _sqlFormatter.bin(pCk.SiteName, 50, False) & "',"
        End If
        If pCk.Code <> pMk.Code Then
            setStr &= "p_code= '" & _sqlFormatter.bin(pCk.Code, 20, False) & "',"
        End If
        If pCk.WorkNo <> pMk.WorkNo Then
            setStr &= "work_no= " & CStr(pCk.WorkNo) & ","
        End If
        If pCk.FullFileName <> pMk.FullFileName Then
            setStr &= "fullfname= '" & _sqlFormatter.bin(pCk.FullFileName, 255, False) & "',"
        End If
        If pCk.WebFileName <> pMk.WebFileName Then
            setStr &= "webfname= '" & _sqlFormatter.bin(pCk.WebFileName, 2000, False) & "',"
        End If
        If pCk.FileUpdated <> pMk.FileUpdated Then
            setStr &= "fupdate= '" & _sqlFormatter.bin(pCk.FileUpdated, 15, False) & "',"
        End If
        If pCk.FileSize <> pMk.FileSize Then
            setStr &= "fsize= " & CStr(pCk.FileSize) & ","
        End If
        If pCk.WebSize <> pMk.WebSize Then
            setStr &= "websize= " & CStr(pCk.WebSize) & ","
        End If
        If pCk.BaseFolder <> pMk.BaseFolder Then
            setStr &= "basefolder= '" & _sqlFormatter.bin(pCk.BaseFolder, 255, False) & "',"
        End If
        If pCk.OriginalFileName <> pMk.OriginalFileName Then
            setStr &= "orgfname= '" & _sqlFormatter.bin(pCk.OriginalFileName, 255, False) & "',"
        End If
        If pCk.WorkFlag <> pMk.WorkFlag Then
            setStr &= "wkfg= " & CStr(pCk.WorkFlag) & ","
        End If
        If pCk.Lot <> pMk.Lot Then
            setStr &= "lot= '" & _sqlFormatter.bin(pCk.Lot, 15, False) & "',"
        End If
        If pCk.ClientName <> pMk.ClientName Then
            setStr &= "cname= '" & _sqlFormatter.bin(pCk.ClientName, 50, False) & "',"
        End If
        If pCk.History <> pMk.History Then
            setStr &= "history= '" & _sqlFormatter.bin(pCk.History, 1000, False) & "',"
        End If
        If pCk.ErrorMessage <> pMk.ErrorMessage Then
            setStr &= "err_msg= '" & _sqlFormatter.bin(pCk.ErrorMessage, 255, False) & "',"
        End If
        If pCk.ReferenceUpdated <> pMk.ReferenceUpdated Then
            setStr &= "refupdate= '" & _sqlFormatter.bin(pCk.ReferenceUpdated, 20, False) & "',"
        End If
        If pCk.ReferenceWebDate <> pMk.ReferenceWebDate Then
            setStr &= "refwebdate= '" & _sqlFormatter.bin(pCk.ReferenceWebDate, 20, False) & "',"
        End If
        If pCk.Extra01 <> pMk.Extra01 Then
            setStr &= "dav010_yo01= '" & _sqlFormatter.bin(pCk.Extra01, 50, False) & "',"
        End If
        If pCk.Extra02 <> pMk.Extra02 Then
            setStr &= "dav010_yo02= '" & _sqlFormatter.bin(pCk.Extra02, 100, False) & "',"
        End If
        If pCk.Extra03 <> pMk.Extra03 Then
            setStr &= "dav010_yo03= '" & _sqlFormatter.bin(pCk.Extra03, 100, False) & "',"
        End If
        If pCk.Extra04 <> pMk.Extra04 Then
            setStr &= "dav010_yo04= '" & _sqlFormatter.bin(pCk.Extra04, 255, False) & "',"
        End If
        If pCk.Extra05 <> pMk.Extra05 Then
            setStr &= "dav010_yo05= '" & _sqlFormatter.bin(pCk.Extra05, 255, False) & "',"
        End If
        If pCk.Extra06 <> pMk.Extra06 Then
            setStr &= "dav010_yo06= '" & _sqlFormatter.bin(pCk.Extra06, 1000, False) & "',"
        End If
        If pCk.Extra07 <> pMk.Extra07 Then
            setStr &= "dav010_yo07= '" & _sqlFormatter.bin(pCk.Extra07, 1000, False) & "',"
        End If
        If pCk.LockFlag <> pMk.LockFlag Then
            setStr &= "lockfg= '" & _sqlFormatter.bin(pCk.LockFlag, 30, False) & "',"
        End If
        If pCk.IsEnabled <> pMk.IsEnabled Then
            setStr &= "enabled= '" & _sqlFormatter.bin(pCk.IsEnabled, 1, False) & "',"
        End If
        If pCk.LastUpdate <> pMk.LastUpdate Then
            setStr &= "lastupdate= " & CStr(pCk.LastUpdate)
        End If

        pMk.LockFlag = dBackup

        ' RemoveSuffix drops the trailing comma left when lastupdate is not the final item. An
        ' empty list means nothing changed, and 0 is returned without running SQL.
        setStr = _sqlFormatter.RemoveSuffix(setStr, ",")
        '　データに変化なしの時、ここでstop

        If setStr = "" Then
            Return 0
        End If

        setStr = sqlStr & setStr

        '           「lockfg = "" + old key + old lastupdate」のレコードがなければ、エラー
        setStr &= " where s_name = '" & FormatValue(pMk.SiteName.Trim, 50) & "'"
        setStr &= "   and p_code = '" & FormatValue(pMk.Code.Trim, 20) & "'"
        setStr &= "   and fullfname = '" & FormatValue(pMk.FullFileName.Trim, 255) & "'"
        setStr &= " and lastupdate =" & pMk.LastUpdate.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "'   ) "
        setStr &= ";"

        iRtn = ExecuteNonQuery(setStr, reStr)

        If iRtn < 0 Then
            MsgBox(reStr)
            Return iRtn
        End If

        ' Zero rows updated is reported as StaleRecordCode; refetch before retrying.
        If iRtn = 0 Then
            Return StaleRecordCode
        End If

        _isLoaded = False
        Return iRtn

    End Function

    ''' <summary>
    ''' 全項目のupdate処理を行う。(s_name + p_code + fullfname + lastupdate が一致しているものを更新する）
    ''' </summary>
    ''' <remarks>
    '''　　　String項目で、引用符を含むデータは、更新できない</remarks>
    Protected Function UpdateWithVersion(ByRef pCk As FileRecord) As Integer
        Dim sqlStr As String = ""
        Dim iRtn As Integer = 0
        Dim oldLastUpdate As Integer
        Dim reStr As String = ""

        ' The incoming stamp is the version to match. Example: a record fetched with lastupdate
        ' 100 is written WHERE lastupdate = 100 and SET to the new stamp, which pCk then carries
        ' for its next update.
        oldLastUpdate = pCk.LastUpdate
        pCk.LastUpdate = CInt(_sqlFormatter.bntGetSecondsNo(Now))         'lastupdate

        pCk.LockFlag = ""            'lockfg

        'SQL文の生成（UPDATE)
        sqlStr = ""
        sqlStr = sqlStr & "Update " & _tableName & " Set "
        sqlStr = sqlStr & "s_name= '" & _sqlFormatter.bin(pCk.SiteName, 50, False) & "',"
        sqlStr = sqlStr & "p_code= '" & _sqlFormatter.bin(pCk.Code, 20, False) & "',"
        sqlStr = sqlStr & "work_no= " & CStr(pCk.WorkNo) & ","
        sqlStr = sqlStr & "fullfname= '" & _sqlFormatter.bin(pCk.FullFileName, 255, False) & "',"
        sqlStr = sqlStr & "webfname= '" & _sqlFormatter.bin(pCk.WebFileName, 2000, False) & "',"
        sqlStr = sqlStr & "fupdate= '" & _sqlFormatter.bin(pCk.FileUpdated, 15, False) & "',"
        sqlStr = sqlStr & "fsize= " & CStr(pCk.FileSize) & ","
        sqlStr = sqlStr & "websize= " & CStr(pCk.WebSize) & ","
        sqlStr = sqlStr & "basefolder= '" & _sqlFormatter.bin(pCk.BaseFolder, 255, False) & "',"
        sqlStr = sqlStr & "orgfname= '" & _sqlFormatter.bin(pCk.OriginalFileName, 255, False) & "',"
        sqlStr = sqlStr & "wkfg= " & CStr(pCk.WorkFlag) & ","
        sqlStr = sqlStr & "lot= '" & _sqlFormatter.bin(pCk.Lot, 15, False) & "',"
        sqlStr = sqlStr & "cname= '" & _sqlFormatter.bin(pCk.ClientName, 50, False) & "',"
        sqlStr = sqlStr & "history= '" & _sqlFormatter.bin(pCk.History, 1000, False) & "',"
        sqlStr = sqlStr & "err_msg= '" & _sqlFormatter.bin(pCk.ErrorMessage, 255, False) & "',"
        sqlStr = sqlStr & "refupdate= '" & _sqlFormatter.bin(pCk.ReferenceUpdated, 20, False) & "',"
        sqlStr = sqlStr & "refwebdate= '" & _sqlFormatter.bin(pCk.ReferenceWebDate, 20, False) & "',"
        sqlStr = sqlStr & "dav010_yo01= '" & _sqlFormatter.bin(pCk.Extra01, 50, False) & "',"
        sqlStr = sqlStr & "dav010_yo02= '" & _sqlFormatter.bin(pCk.Extra02, 100, False) & "',"
        sqlStr = sqlStr & "dav010_yo03= '" & _sqlFormatter.bin(pCk.Extra03, 100, False) & "',"
        sqlStr = sqlStr & "dav010_yo04= '" & _sqlFormatter.bin(pCk.Extra04, 255, False) & "',"
        sqlStr = sqlStr & "dav010_yo05= '" & _sqlFormatter.bin(pCk.Extra05, 255, False) & "',"
        sqlStr = sqlStr & "dav010_yo06= '" & _sqlFormatter.bin(pCk.Extra06, 1000, False) & "',"
        sqlStr = sqlStr & "dav010_yo07= '" & _sqlFormatter.bin(pCk.Extra07, 1000, False) & "',"
        sqlStr = sqlStr & "lockfg= '" & _sqlFormatter.bin(pCk.LockFlag, 30, False) & "',"
        sqlStr = sqlStr & "enabled= '" & _sqlFormatter.bin(pCk.IsEnabled, 1, False) & "',"
        sqlStr = sqlStr & "lastupdate= " & CStr(pCk.LastUpdate)
        ' The SET rewrites the key with the same values this WHERE matches, so key columns do not
        ' change here. An altered key in pCk finds no row, unless another row already has that key
        ' and stamp.
        sqlStr = sqlStr & " where s_name = '" & FormatValue(pCk.SiteName.Trim, 50) & "'"
        sqlStr = sqlStr & "   and p_code = '" & FormatValue(pCk.Code.Trim, 20) & "'"
        sqlStr = sqlStr & "   and fullfname = '" & FormatValue(pCk.FullFileName.Trim, 255) & "'"
        sqlStr = sqlStr & " and lastupdate =" & oldLastUpdate.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' ) "
        sqlStr = sqlStr & ";"

        iRtn = ExecuteNonQuery(sqlStr, reStr)

        If iRtn < 0 Then
            MsgBox(reStr)
            Return iRtn
        End If
        If iRtn = 0 Then
            Return StaleRecordCode
        End If

        _isLoaded = False
        Return iRtn

    End Function

    ''' <summary>
    '''  カレントデータと読込時データで異なる項目だけアップデート
    ''' </summary>
    ''' <remarks>
    ''' 　読込時の lastupdate と一致し、他システムのロックがない時のみ
    '''　　　　　String項目で、引用符を含むデータは、更新できない</remarks>
    Protected Function UpdateChangedFields() As Integer
        Dim lw_chk As String

        Dim sqlStr As String = "Update " & _tableName & " Set "
        Dim setStr As String = ""
        Dim iRtn As Integer = 0

        Dim lw_lockfg As String = ""
        lw_chk = ""

        ' The stamp and lock on CurrentRecord change before comparing, so lastupdate, and lockfg
        ' when a lock was read, are always included in the SET.
        CurrentRecord.LastUpdate = CInt(_sqlFormatter.bntGetSecondsNo(Now))         'lastupdate
        CurrentRecord.LockFlag = ""                        'lockfg

        'SQL文の生成（UPDATE)
        setStr = ""

        ' SET values here go through FormatValue, whereas UpdateDifferences and UpdateWithVersion
        ' pass SET values through bin.
        If CurrentRecord.SiteName <> _originalRecord.SiteName Then
            setStr &= "s_name= '" & FormatValue(CurrentRecord.SiteName, 50) & "',"
        End If
        If CurrentRecord.Code <> _originalRecord.Code Then
            setStr &= "p_code= '" & FormatValue(CurrentRecord.Code, 20) & "',"
        End If
        If CurrentRecord.WorkNo <> _originalRecord.WorkNo Then
            setStr &= "work_no= " & CStr(CurrentRecord.WorkNo) & ","
        End If
        If CurrentRecord.FullFileName <> _originalRecord.FullFileName Then
            setStr &= "fullfname= '" & FormatValue(CurrentRecord.FullFileName, 255) & "',"
        End If
        If CurrentRecord.WebFileName <> _originalRecord.WebFileName Then
            setStr &= "webfname= '" & FormatValue(CurrentRecord.WebFileName, 2000) & "',"
        End If
        If CurrentRecord.FileUpdated <> _originalRecord.FileUpdated Then
            setStr &= "fupdate= '" & FormatValue(CurrentRecord.FileUpdated, 15) & "',"
        End If
        If CurrentRecord.FileSize <> _originalRecord.FileSize Then
            setStr &= "fsize= " & CStr(CurrentRecord.FileSize) & ","
        End If
        If CurrentRecord.WebSize <> _originalRecord.WebSize Then
            setStr &= "websize= " & CStr(CurrentRecord.WebSize) & ","
        End If
        If CurrentRecord.BaseFolder <> _originalRecord.BaseFolder Then
            setStr &= "basefolder= '" & FormatValue(CurrentRecord.BaseFolder, 255) & "',"
        End If
        If CurrentRecord.OriginalFileName <> _originalRecord.OriginalFileName Then
            setStr &= "orgfname= '" & FormatValue(CurrentRecord.OriginalFileName, 255) & "',"
        End If
        If CurrentRecord.WorkFlag <> _originalRecord.WorkFlag Then
            setStr &= "wkfg= " & CStr(CurrentRecord.WorkFlag) & ","
        End If
        If CurrentRecord.Lot <> _originalRecord.Lot Then
            setStr &= "lot= '" & FormatValue(CurrentRecord.Lot, 15) & "',"
        End If
        If CurrentRecord.ClientName <> _originalRecord.ClientName Then
            setStr &= "cname= '" & FormatValue(CurrentRecord.ClientName, 50) & "',"
        End If
        If CurrentRecord.History <> _originalRecord.History Then
            setStr &= "history= '" & FormatValue(CurrentRecord.History, 1000) & "',"
        End If
        If CurrentRecord.ErrorMessage <> _originalRecord.ErrorMessage Then
            setStr &= "err_msg= '" & FormatValue(CurrentRecord.ErrorMessage, 255) & "',"
        End If
        If CurrentRecord.ReferenceUpdated <> _originalRecord.ReferenceUpdated Then
            setStr &= "refupdate= '" & FormatValue(CurrentRecord.ReferenceUpdated, 20) & "',"
        End If
        If CurrentRecord.ReferenceWebDate <> _originalRecord.ReferenceWebDate Then
            setStr &= "refwebdate= '" & FormatValue(CurrentRecord.ReferenceWebDate, 20) & "',"
        End If
        If CurrentRecord.Extra01 <> _originalRecord.Extra01 Then
            setStr &= "dav010_yo01= '" & FormatValue(CurrentRecord.Extra01, 50) & "',"
        End If
        If CurrentRecord.Extra02 <> _originalRecord.Extra02 Then
            setStr &= "dav010_yo02= '" & FormatValue(CurrentRecord.Extra02, 100) & "',"
        End If
        If CurrentRecord.Extra03 <> _originalRecord.Extra03 Then
            setStr &= "dav010_yo03= '" & FormatValue(CurrentRecord.Extra03, 100) & "',"
        End If
        If CurrentRecord.Extra04 <> _originalRecord.Extra04 Then
            setStr &= "dav010_yo04= '" & FormatValue(CurrentRecord.Extra04, 255) & "',"
        End If
        If CurrentRecord.Extra05 <> _originalRecord.Extra05 Then
            setStr &= "dav010_yo05= '" & FormatValue(CurrentRecord.Extra05, 255) & "',"
        End If
        If CurrentRecord.Extra06 <> _originalRecord.Extra06 Then
            setStr &= "dav010_yo06= '" & FormatValue(CurrentRecord.Extra06, 1000) & "',"
        End If
        If CurrentRecord.Extra07 <> _originalRecord.Extra07 Then
            setStr &= "dav010_yo07= '" & FormatValue(CurrentRecord.Extra07, 1000) & "',"
        End If
        If CurrentRecord.LockFlag <> _originalRecord.LockFlag Then
            setStr &= "lockfg= '" & FormatValue(CurrentRecord.LockFlag, 30) & "',"
        End If
        If CurrentRecord.IsEnabled <> _originalRecord.IsEnabled Then
            setStr &= "enabled= '" & FormatValue(CurrentRecord.IsEnabled, 1) & "',"
        End If
        If CurrentRecord.LastUpdate <> _originalRecord.LastUpdate Then
            setStr &= "lastupdate= " & CStr(CurrentRecord.LastUpdate)
        End If

        ' lastupdate is the only item appended without a comma, so a trailing comma remains only
        ' when lastupdate did not change; the next lines strip it.
        setStr = setStr.Trim

        '末尾のコンマを削除
        lw_chk = setStr.Substring(setStr.Length - 1, 1)
        If lw_chk = "," Then
            setStr = setStr.Substring(0, setStr.Length - 1)
        End If

        If setStr = "" Then
            Return 0
        End If

        setStr = sqlStr & setStr

        '           「lockfg = "" + old key + old lastupdate」のレコードがなければ、データ変更されているので、Update 不可
        setStr &= " where s_name = '" & FormatValue(_originalRecord.SiteName.Trim, 50) & "'"
        setStr &= "   and p_code = '" & FormatValue(_originalRecord.Code.Trim, 20) & "'"
        setStr &= "   and fullfname = '" & FormatValue(_originalRecord.FullFileName.Trim, 255) & "'"
        setStr &= " and lastupdate =" & _originalRecord.LastUpdate.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' ) "
        setStr &= ";"

        iRtn = ExecuteNonQuery(setStr, lw_lockfg)

        If iRtn < 0 Then
            MsgBox(lw_lockfg)
            Return iRtn
        End If

        ' Zero rows means the row's stamp or lock changed since it was read; _isLoaded stays True
        ' so the caller can still inspect both records.
        If iRtn = 0 Then
            Return StaleRecordCode
        End If

        _isLoaded = False
        Return iRtn

    End Function

    ''' <summary>
    '''  削除： キー + lastupdate が一致し、他システムのロックがない時のみ
    ''' </summary>
    ''' <remarks>
    ''' 　　　String項目で、引用符を含むデータは、削除を行えない</remarks>
    Protected Function DeleteMatching(ByRef pCk As FileRecord) As Integer
        Dim sqlStr As String
        Dim iRtn As Integer = 0
        Dim errStr As String = ""

        'SQL文の生成（DELETE)
        sqlStr = ""
        ' Deletes only when the key, pCk.LastUpdate and the lock condition all match, so pCk
        ' should be the record as last fetched or written.
        sqlStr = sqlStr & "Delete from " & _tableName & " "                   ' Table name

        sqlStr = sqlStr & " where s_name = '" & FormatValue(pCk.SiteName.Trim, 50) & "'"
        sqlStr = sqlStr & "   and p_code = '" & FormatValue(pCk.Code.Trim, 20) & "'"
        sqlStr = sqlStr & "   and fullfname = '" & FormatValue(pCk.FullFileName.Trim, 255) & "'"
        sqlStr = sqlStr & " and lastupdate =" & pCk.LastUpdate.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' ) "
        sqlStr = sqlStr & ";"

        iRtn = ExecuteNonQuery(sqlStr, errStr)

        If iRtn < 0 Then
            MsgBox(errStr)
            Return iRtn
        End If

        ' When nothing was deleted, SelectCount reruns the same condition as a count. A positive
        ' count returns StaleRecordCode, zero returns 1 (treated as already gone), and a negative
        ' value is passed on as an error.
        If iRtn = 0 Then
            iRtn = SelectCount(sqlStr)
            If iRtn > 0 Then
                Return StaleRecordCode
            ElseIf iRtn = 0 Then
                Return 1
            Else
                Return iRtn         'エラー
            End If
        End If

        _isLoaded = False
        Return iRtn

    End Function

    ''' <summary>
    ''' データを削除。ユニークキー指定のバージョン
    ''' </summary>
    Protected Function DeleteByKeySql(ByVal pStr_Dai1 As String, ByVal pStr_Dai2 As String, ByVal pStr_Dai3 As String, ByVal pi_Dai4 As Integer) As Integer
        Dim sqlStr As String = ""
        Dim iRtn As Integer = 0
        Dim errStr As String = ""

        'SQL文の生成（DELETE)
        sqlStr = ""
        ' Same as DeleteMatching, with the key and version given as separate arguments, trimmed
        ' and shortened to 50, 20 and 255.
        sqlStr = sqlStr & "Delete from " & _tableName & " "                   ' Table name

        sqlStr = sqlStr & " where s_name = '" & FormatValue(pStr_Dai1.Trim, 50) & "'"
        sqlStr = sqlStr & "   and p_code = '" & FormatValue(pStr_Dai2.Trim, 20) & "'"
        sqlStr = sqlStr & "   and fullfname = '" & FormatValue(pStr_Dai3.Trim, 255) & "'"
        sqlStr = sqlStr & " and lastupdate =" & pi_Dai4.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' ) "
        sqlStr = sqlStr & ";"

        iRtn = ExecuteNonQuery(sqlStr, errStr)

        If iRtn < 0 Then
            MsgBox(errStr)
            Return iRtn
        End If

        If iRtn = 0 Then
            iRtn = SelectCount(sqlStr)
            If iRtn > 0 Then
                Return StaleRecordCode
            ElseIf iRtn = 0 Then
                Return 1
            Else
                Return iRtn
            End If
        End If

        _isLoaded = False
        Return iRtn
    End Function


    ''' <summary>
    '''  読み込んだ 1レコード を削除する
    ''' </summary>
    ''' <remarks>キー + 読込時の lastupdate が一致し、他システムのロックがない時のみ
    '''　　　　　String項目で、引用符を含むデータは、削除できない</remarks>
    Protected Function DeleteLoaded() As Integer
        Dim sqlStr As String = ""
        Dim iRtn As Integer = 0
        Dim errStr As String = ""

        'SQL文の生成（DELETE)
        sqlStr = ""
        ' Uses the key and lastupdate of the row last read through ReadNext. After success,
        ' _isLoaded is cleared, so the same row cannot be deleted twice through DeleteCurrent.
        sqlStr = sqlStr & "Delete from " & _tableName & " "                   ' Table name

        sqlStr = sqlStr & " where s_name = '" & FormatValue(_originalRecord.SiteName.Trim, 50) & "'"
        sqlStr = sqlStr & "   and p_code = '" & FormatValue(_originalRecord.Code.Trim, 20) & "'"
        sqlStr = sqlStr & "   and fullfname = '" & FormatValue(_originalRecord.FullFileName.Trim, 255) & "'"
        sqlStr = sqlStr & " and lastupdate =" & _originalRecord.LastUpdate.ToString & " and (lockfg = '' or lockfg = '" & _lockOwnerId & "' ) "
        sqlStr = sqlStr & ";"

        iRtn = ExecuteNonQuery(sqlStr, errStr)

        If iRtn < 0 Then
            MsgBox(errStr)
            Return iRtn
        End If

        If iRtn = 0 Then
            iRtn = SelectCount(sqlStr)
            If iRtn > 0 Then
                Return StaleRecordCode
            ElseIf iRtn = 0 Then
                Return 1
            Else
                Return iRtn
            End If
        End If

        _isLoaded = False
        Return iRtn

    End Function

    ''' <summary>
    ''' 更新系SQLの実行（insert・update・delete）
    ''' </summary>
    ''' <param name="pSQL">SQL文</param>
    ''' <returns>影響を受けた行数 0:ローなし 負:エラー</returns>
    Protected Function ExecuteNonQuery(ByVal pSQL As String, ByRef pErrMsg As String) As Integer

        Dim iRtn As Integer = 0

        ' Cleared on entry so callers can rely on it describing only this call.
        pErrMsg = ""

        Try
            'Commandオブジェクトの作成
            _writeCommand.CommandText = pSQL
            ' A driver reports -1 for statements without a countable row total. Any result from -8
            ' to -1 is returned as 0, so callers that read a negative value as failure are not
            ' misled.
            iRtn = _writeCommand.ExecuteNonQuery                      'ノンクエリSQLの実行
            '行数に負の値が返ってきた時は 0 とする
            If iRtn >= -8 And iRtn < 0 Then
                iRtn = 0
            End If
            Return iRtn

        Catch ex As Exception
            pErrMsg = "SQLの実行に失敗しました。 on _SQLExe" & vbCrLf _
                & pSQL & vbCrLf _
                & ex.ToString
            Return GeneralErrorCode

        End Try

    End Function

#End Region

#Region "public 継承クラスごと・又はファイル変更対象外の関数 ****"
    ''' <summary>
    ''' SQLで1レコードを取得し、スナップショットにも保持する
    ''' </summary>
    Protected Function FetchRecordSql(ByVal pSQL As String, ByRef pRet As FileRecord) As Integer
        Dim dr As OdbcDataReader = Nothing

        Try
            ' Uses _writeCommand rather than _readCommand, leaving _dataReader, CurrentRecord and
            ' _isLoaded untouched.
            _writeCommand.CommandText = pSQL
            dr = _writeCommand.ExecuteReader()

            If dr.HasRows = False Then
                dr.Close()
                Return 0        'データなし
            End If

            ' Only the first row is mapped. pRet and the snapshot receive the same values, so an
            ' unchanged pRet sent to UpdateFromSnapshot differs only in the stamp and lock that
            ' UpdateDifferences sets.
            If dr.Read() Then         'データがある場合
                MapReaderToRecord(dr, pRet)
                CopyRecord(pRet, _snapshotRecord)           'アップデート比較の前データ
            Else
                ' Rows were reported but none could be read, so both the output record and the
                ' snapshot are reset.
                ResetRecordFields(pRet)
                ResetRecordFields(_snapshotRecord)
            End If

            dr.Close()

            Return 1    'OK

        Catch ex As Exception
            If (dr IsNot Nothing) AndAlso (dr.IsClosed = False) Then dr.Close()
            MsgBox("_GetDataSQL の実行に失敗しました。 on ClsODBC_dav010._GetDataSQL" & vbCrLf _
                    & pSQL & vbCrLf _
                    & ex.ToString)
            Return GeneralErrorCode

        End Try

    End Function

    ''' <summary>
    '''   レコードの全項目を csv文字列にする
    ''' </summary>
    Protected Function BuildCsvRow(ByRef pmk As FileRecord) As String

        Dim lw_Strs As String = ""
        Dim DecorationMark As String      '数値項目の引用符
        Dim FieldMark As String = ""      '文字項目の引用符

        DecorationMark = ""
        ' Example: QuoteMode 0 leaves text and numbers bare, 1 (the default) quotes text only, and
        ' 3 quotes both. Numbers use Str, which puts a leading space before non-negative values,
        ' so WorkNo 5 becomes " 5".
        If QuoteMode = 3 Then
            DecorationMark = """"
        Else
            DecorationMark = ""
        End If
        If QuoteMode = 0 Then
            FieldMark = ""
        Else
            FieldMark = """"
        End If

        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.SiteName, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Code, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & DecorationMark & Str(pmk.WorkNo) & DecorationMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.FullFileName, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.WebFileName, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.FileUpdated, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & DecorationMark & Str(pmk.FileSize) & DecorationMark & ","
        lw_Strs = lw_Strs & DecorationMark & Str(pmk.WebSize) & DecorationMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.BaseFolder, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.OriginalFileName, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & DecorationMark & Str(pmk.WorkFlag) & DecorationMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Lot, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.ClientName, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.History, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.ErrorMessage, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.ReferenceUpdated, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.ReferenceWebDate, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra01, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra02, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra03, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra04, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra05, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra06, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.Extra07, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.LockFlag, _escapeMode) & FieldMark & ","
        lw_Strs = lw_Strs & FieldMark & _sqlFormatter.FormatOutputText(pmk.IsEnabled, _escapeMode) & FieldMark & ","
        ' The line ends without a trailing comma or line break; callers join rows themselves.
        lw_Strs = lw_Strs & DecorationMark & Str(pmk.LastUpdate) & DecorationMark

        Return lw_Strs

    End Function

    Protected Function CreateTableForDatabase() As String
        'Returnは、Error文 / 正常時は、Empty
        Dim iRtn As Integer
        Dim lw_SQLstring As String = ""

        ' GetDbType 1 selects the Access DDL and 2 the SQL Server DDL. Any other value returns an
        ' explanatory message without executing anything.
        If _sqlFormatter.GetDbType(_secondaryConnection.ConnectionString) = 1 Then
            iRtn = ExecuteNonQuery(CreateTableSqlAccess(), lw_SQLstring)
        ElseIf _sqlFormatter.GetDbType(_secondaryConnection.ConnectionString) = 2 Then
            iRtn = ExecuteNonQuery(CreateTableSqlServer(), lw_SQLstring)
        Else
            Return "DB が、SQLServer でも Access でもない。"
        End If

        If iRtn < 0 Then
            Return lw_SQLstring
        End If

        Return ""

    End Function

    Protected Function DropTableSql() As String

        Dim iRtn As Integer
        Dim lw_Error As String = ""
        Dim lw_drop As String

        lw_drop = ""

        ' Returns the error text on failure and an empty string on success, matching
        ' CreateTableForDatabase.
        lw_drop = "DROP Table " & _tableName & ";"

        iRtn = ExecuteNonQuery(lw_drop, lw_Error)

        If iRtn < 0 Then
            Return lw_Error
        End If

        Return ""

    End Function

#End Region


#Region "生成用メソッド"
    ''' <summary>
    ''' CREATE TABLE文の生成（Access）
    ''' </summary>
    Protected Function CreateTableSqlAccess() As String
        Dim _SQL As String = ""

        _SQL = ""

        ' Widths match the lengths passed to FormatValue and bin, for example s_name 50, p_code 20
        ' and fullfname 255. memo is used where the SQL Server version declares 1000 or 2000
        ' characters.
        _SQL = _SQL & "CREATE TABLE " & _tableName & " ("
        _SQL = _SQL & "    s_name        text(50)      Not Null,"
        _SQL = _SQL & "    p_code        text(20)      Not Null,"
        _SQL = _SQL & "    work_no       long              Null,"
        _SQL = _SQL & "    fullfname     text(255)     Not Null,"
        _SQL = _SQL & "    webfname      memo              Null,"
        _SQL = _SQL & "    fupdate       text(15)          Null,"
        _SQL = _SQL & "    fsize         currency          Null,"
        _SQL = _SQL & "    websize       currency          Null,"
        _SQL = _SQL & "    basefolder    text(255)         Null,"
        _SQL = _SQL & "    orgfname      text(255)         Null,"
        _SQL = _SQL & "    wkfg          long              Null,"
        _SQL = _SQL & "    lot           text(15)          Null,"
        _SQL = _SQL & "    cname         text(50)          Null,"
        _SQL = _SQL & "    history       memo              Null,"
        _SQL = _SQL & "    err_msg       text(255)         Null,"
        _SQL = _SQL & "    refupdate     text(20)          Null,"
        _SQL = _SQL & "    refwebdate    text(20)          Null,"
        _SQL = _SQL & "    dav010_yo01   text(50)          Null,"
        _SQL = _SQL & "    dav010_yo02   text(100)         Null,"
        _SQL = _SQL & "    dav010_yo03   text(100)         Null,"
        _SQL = _SQL & "    dav010_yo04   text(255)         Null,"
        _SQL = _SQL & "    dav010_yo05   text(255)         Null,"
        _SQL = _SQL & "    dav010_yo06   memo              Null,"
        _SQL = _SQL & "    dav010_yo07   memo              Null,"
        _SQL = _SQL & "    lockfg        text(30)          Null,"
        _SQL = _SQL & "    enabled       text(1)           Null,"
        _SQL = _SQL & "    lastupdate    long              Null,"

        ' The constraint name is built from the table name, so tables created under different
        ' names get distinct constraint names.
        _SQL = _SQL & "CONSTRAINT  " & _tableName & "Pindex PRIMARY KEY (s_name,p_code,fullfname)"

        _SQL = _SQL & ");"

        Return _SQL
    End Function

    ''' <summary>
    ''' CREATE TABLE文の生成（SQLServer）
    ''' </summary>
    Protected Function CreateTableSqlServer() As String
        Dim _SQL As String = ""

        _SQL = ""
        ' Created in the dbo schema explicitly. The primary key here has no name, unlike the
        ' Access version.
        _SQL = _SQL & "CREATE TABLE dbo." & _tableName & " ("
        _SQL = _SQL & "    s_name        varchar(50)             Not Null,"             '１主キー
        _SQL = _SQL & "    p_code        varchar(20)             Not Null,"             '２主キー
        _SQL = _SQL & "    work_no       int                         Null,"
        _SQL = _SQL & "    fullfname     varchar(255)            Not Null,"             '３主キー
        _SQL = _SQL & "    webfname      varchar(2000)               Null,"
        _SQL = _SQL & "    fupdate       varchar(15)                 Null,"
        _SQL = _SQL & "    fsize         money                       Null,"
        _SQL = _SQL & "    websize       money                       Null,"
        _SQL = _SQL & "    basefolder    varchar(255)                Null,"
        _SQL = _SQL & "    orgfname      varchar(255)                Null,"
        _SQL = _SQL & "    wkfg          int                         Null,"
        _SQL = _SQL & "    lot           varchar(15)                 Null,"
        _SQL = _SQL & "    cname         varchar(50)                 Null,"
        _SQL = _SQL & "    history       varchar(1000)               Null,"
        _SQL = _SQL & "    err_msg       varchar(255)                Null,"
        _SQL = _SQL & "    refupdate     varchar(20)                 Null,"
        _SQL = _SQL & "    refwebdate    varchar(20)                 Null,"
        _SQL = _SQL & "    dav010_yo01   varchar(50)                 Null,"
        _SQL = _SQL & "    dav010_yo02   varchar(100)                Null,"
        _SQL = _SQL & "    dav010_yo03   varchar(100)                Null,"
        _SQL = _SQL & "    dav010_yo04   varchar(255)                Null,"
        _SQL = _SQL & "    dav010_yo05   varchar(255)                Null,"
        _SQL = _SQL & "    dav010_yo06   varchar(1000)               Null,"
        _SQL = _SQL & "    dav010_yo07   varchar(1000)               Null,"
        _SQL = _SQL & "    lockfg        varchar(30)                 Null,"
        _SQL = _SQL & "    enabled       varchar(1)                  Null,"
        _SQL = _SQL & "    lastupdate    int                         Null,"

        _SQL = _SQL & " PRIMARY KEY (s_name, p_code, fullfname)"
        _SQL = _SQL & ");"


        Return _SQL
    End Function

#End Region

#Region " DBオープン"
    ''' <summary>
    ''' DB オープン（接続文字列で OdbcConnection を生成してオープン）
    ''' </summary>
    Protected Function OpenConnection(ByRef padCon As OdbcConnection, ByVal pOdbcCon As String, Optional ByRef p_str As String = Nothing) As Integer
        Dim iRtn As Integer

        ' The string is normalized before use. Error text shows the output of MaskConnectionString
        ' rather than the string itself.
        pOdbcCon = _sqlFormatter.NormalizeConnectionString(pOdbcCon)

        If p_str IsNot Nothing Then
            p_str = ""
        End If

        ' padCon is set to Nothing first, so after a failure the caller's field is Nothing rather
        ' than a half-built connection.
        padCon = Nothing
        Try
            padCon = New OdbcConnection(pOdbcCon)
            padCon.ConnectionString = pOdbcCon

            padCon.Open()
            iRtn = 1
            Return iRtn
        Catch ex As Exception
            If padCon IsNot Nothing Then
                padCon.Dispose()
                padCon = Nothing
            End If
            If p_str IsNot Nothing Then
                p_str = "DBのオープンに失敗しました。on ClsODBC_dav010.DBOpen" & vbCrLf _
                & _sqlFormatter.MaskConnectionString(pOdbcCon) & vbCrLf _
                & ex.Message
            Else
                MsgBox("DBのオープンに失敗しました。on ClsODBC_dav010.DBOpen" & vbCrLf _
                & _sqlFormatter.MaskConnectionString(pOdbcCon) & vbCrLf _
                & ex.Message)
            End If
            Return GeneralErrorCode
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Per-column byte widths in table order, each summary naming its column. The SQL builders in
    ''' this class pass the same widths as literal numbers, so changing a width means editing those
    ''' literals as well as the constant.
    ''' </summary>
    Public MustInherit Class FieldLimits

        ''' <summary>
        ''' 項目 固定長（byte) s_name・50
        ''' </summary>
        Public Const NameLength As Integer = 50

        ''' <summary>
        ''' 項目 固定長（byte) p_code・20
        ''' </summary>
        Public Const CodeLength As Integer = 20

        ''' <summary>
        ''' 項目 固定長（byte)  work_no・4
        ''' </summary>
        Public Const ShortFieldLength As Integer = 4

        ''' <summary>
        ''' 項目 固定長（byte) fullfname・255
        ''' </summary>
        Public Const PathLength As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) webfname・2000
        ''' </summary>
        Public Const WebPathLength As Integer = 2000

        ''' <summary>
        ''' 項目 固定長（byte) fupdate・15
        ''' </summary>
        Public Const StampLength As Integer = 15

        ''' <summary>
        ''' 項目 固定長（byte)  fsize・8
        ''' </summary>
        Public Const LockTokenLength As Integer = 8

        ''' <summary>
        ''' 項目 固定長（byte) websize・8
        ''' </summary>
        Public Const SequenceLength As Integer = 8

        ''' <summary>
        ''' 項目 固定長（byte) basefolder・255
        ''' </summary>
        Public Const OrgPathLength As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) orgfname・255
        ''' </summary>
        Public Const BasePathLength As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) wkfg・4
        ''' </summary>
        Public Const FlagLength As Integer = 4

        ''' <summary>
        ''' 項目 固定長（byte) lot・15
        ''' </summary>
        Public Const UpdateDateLength As Integer = 15

        ''' <summary>
        ''' 項目 固定長（byte) cname・50
        ''' </summary>
        Public Const ItemNameLength As Integer = 50

        ''' <summary>
        ''' 項目 固定長（byte) history・1000
        ''' </summary>
        Public Const HistoryLength As Integer = 1000

        ''' <summary>
        ''' 項目 固定長（byte) err_msg・255
        ''' </summary>
        Public Const ErrorLength As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) refupdate・20
        ''' </summary>
        Public Const RefUpdateLength As Integer = 20

        ''' <summary>
        ''' 項目 固定長（byte) refwebdate・20
        ''' </summary>
        Public Const RefWebLength As Integer = 20

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo01・50
        ''' </summary>
        Public Const Extra01Length As Integer = 50

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo02・100
        ''' </summary>
        Public Const Extra02Length As Integer = 100

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo03・100
        ''' </summary>
        Public Const Extra03Length As Integer = 100

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo04・255
        ''' </summary>
        Public Const Extra04Length As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo05・255
        ''' </summary>
        Public Const Extra05Length As Integer = 255

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo06・1000
        ''' </summary>
        Public Const Extra06Length As Integer = 1000

        ''' <summary>
        ''' 項目 固定長（byte) dav010_yo07・1000
        ''' </summary>
        Public Const Extra07Length As Integer = 1000

        ''' <summary>
        ''' 項目 固定長（byte) lockfg・30
        ''' </summary>
        Public Const LockFlagLength As Integer = 30

        ''' <summary>
        ''' 項目 固定長（byte) enabled・1
        ''' </summary>
        Public Const EnabledLength As Integer = 1

        ''' <summary>
        ''' 項目 固定長（byte) lastupdate・4
        ''' </summary>
        Public Const LastUpdateLength As Integer = 4

    End Class


    ''' <summary>
    ''' One row of the table in column order. Because it is a value type, assignments such as
    ''' _snapshotRecord = pCk copy every field. A default instance has Nothing in its strings until
    ''' ResetRecordFields runs, which UpdateDifferences relies on to detect a missing baseline.
    ''' </summary>
    Public Structure FileRecord
        ''' <summary>
        ''' 項目 s_name
        ''' </summary>
        Public SiteName As String

        ''' <summary>
        ''' 項目 p_code
        ''' </summary>
        Public Code As String

        ''' <summary>
        ''' 項目 work_no
        ''' </summary>
        Public WorkNo As Integer

        ''' <summary>
        ''' 項目 fullfname
        ''' </summary>
        Public FullFileName As String

        ''' <summary>
        ''' 項目 webfname
        ''' </summary>
        Public WebFileName As String

        ''' <summary>
        ''' 項目 fupdate
        ''' </summary>
        Public FileUpdated As String

        ''' <summary>
        ''' 項目 fsize
        ''' </summary>
        Public FileSize As Decimal

        ''' <summary>
        ''' 項目 websize
        ''' </summary>
        Public WebSize As Decimal

        ''' <summary>
        ''' 項目 basefolder
        ''' </summary>
        Public BaseFolder As String

        ''' <summary>
        ''' 項目 orgfname
        ''' </summary>
        Public OriginalFileName As String

        ''' <summary>
        ''' 項目 wkfg
        ''' </summary>
        Public WorkFlag As Integer

        ''' <summary>
        ''' 項目 lot
        ''' </summary>
        Public Lot As String

        ''' <summary>
        ''' 項目 cname
        ''' </summary>
        Public ClientName As String

        ''' <summary>
        ''' 項目 history
        ''' </summary>
        Public History As String

        ''' <summary>
        ''' 項目 err_msg
        ''' </summary>
        Public ErrorMessage As String

        ''' <summary>
        ''' 項目 refupdate
        ''' </summary>
        Public ReferenceUpdated As String

        ''' <summary>
        ''' 項目 refwebdate
        ''' </summary>
        Public ReferenceWebDate As String

        ''' <summary>
        ''' 項目 dav010_yo01
        ''' </summary>
        Public Extra01 As String

        ''' <summary>
        ''' 項目 dav010_yo02
        ''' </summary>
        Public Extra02 As String

        ''' <summary>
        ''' 項目 dav010_yo03
        ''' </summary>
        Public Extra03 As String

        ''' <summary>
        ''' 項目 dav010_yo04
        ''' </summary>
        Public Extra04 As String

        ''' <summary>
        ''' 項目 dav010_yo05
        ''' </summary>
        Public Extra05 As String

        ''' <summary>
        ''' 項目 dav010_yo06
        ''' </summary>
        Public Extra06 As String

        ''' <summary>
        ''' 項目 dav010_yo07
        ''' </summary>
        Public Extra07 As String

        ''' <summary>
        ''' 項目 lockfg
        ''' </summary>
        Public LockFlag As String

        ''' <summary>
        ''' 項目 enabled
        ''' </summary>
        Public IsEnabled As String

        ''' <summary>
        ''' 項目 lastupdate
        ''' </summary>
        Public LastUpdate As Integer

    End Structure

End Class
