' Reads and writes rows of one 26-column table over ODBC, mapping each row to the StoredRecord
' structure. The table is dav012 unless a name is given, and its key is s_name, p_code, fullfname
' and send_date. OpenReader and ReadNext stream rows into Loaded and copy each one into the public
' Current, which the caller edits before Update, Save or Delete. Update sends only the columns
' that differ from Loaded and finds the row by Loaded's key. A second path works on records the
' caller owns: GetRecordByKey, GetRecordBySql and InsertRecord store a baseline in Saved, and
' UpdateChanges and SaveChanges compare against it. Except for the streaming reader, every
' statement runs on the single reusable WriteCommand, so it also runs inside a transaction started
' by BeginTransaction; failures come back as negative return codes, usually with a message box,
' rather than as exceptions.
Option Explicit On
Imports System.Collections.Generic
Imports System.Data.Odbc

''' <summary>
''' Instance state (Current, Loaded, Saved, the open reader and the transaction flag) is shared
''' across calls with no locking, so calls on one instance run one at a time, in the order the
''' caller makes them.
''' </summary>
Public Class OdbcTableAccess
    '======================================================================================================================
    '   Class  ：  DavTranHistory用クラス共通
    '　(NameSpace)    ： App.FileSync
    '　(ClassName)    ： OdbcTableAccess
    '　(作成日)        ：  2014/02/14
    '　(Version)      ：  1.1.0.4
    '　(Update履歴)   ：  2015/06/26  1.1.0.0  Update用  フィールド追加オープン修正
    '                    2015/07/01  1.1.0.1  WriteConnectionインターフェースを追加
    '                    2015/07/08  1.1.0.3  MacAddress取得方法の変更，Proxy_IP,Proxy_port取得部分削除
    '----------------------------------------------------------------------------------------------------------------------


    '=========================================================
    '   変数定義
    '---------------------------------------------------------
    Private Const LibraryVersionText As String = "1.1.0.4, 2015/07/08 20:00"

    '   文字列の切り詰め
    Protected MaxFieldLength As Integer = 9999                   'この値未満の指定サイズの時に文字列を切り詰める
    ''' <summary>
    ''' When True, FitValue and EscapeValue cut text through SqlText.TrimByBytes instead of
    ''' SqlText.TrimToLength. The flag matters only for a width below MaxFieldLength (9999), so
    ''' every width used here, up to 5000, is cut, while a width of 9999 or more passes the text
    ''' through unchanged.
    ''' </summary>
    Protected TruncateWithEllipsis As Boolean = False            '文字列＋"..."の制御  True=文字列＋"..."にする, False=指定サイズで切り取る
    ''' <summary>
    ''' Read only by EscapeValue, as the second argument to SqlText.EscapeQuotes; statements built
    ''' with FitValue and bound parameters never consult it.
    ''' </summary>
    Protected AddQuotes As Boolean = False                       'SQL文字列内の"'"をエスケープする(""にする) True=する, False=しない

    '   SQLデータベース(business)
    Public Const ColumnCount As Integer = 26                     '項目数
    Public Const InternalSeparator As String = "~!"              'パラメータ分割文字
    ''' <summary>
    ''' Holds the same 26 columns in the same order as ExecuteInsert's column list, the StoredRecord
    ''' fields and the CSV from FormatCsvRow; ColumnCount has to stay equal to the length of this
    ''' list.
    ''' </summary>
    Public Const ColumnList As String = "(s_name,p_code,fullfname,send_date,wkdevstr,results,wkdev,status,time_required,filename,fupdate,fsize,sendsize,lot,call_program,cname,err_msg,refupdate,refwebdate,dav012_yo01,dav012_yo02,dav012_yo03,dav012_yo04,dav012_yo05,dav012_yo06,dav012_yo07)"
    ''' <summary>
    ''' The four primary-key columns, in the order KeyWhere binds them and in the order both create
    ''' statements declare the PRIMARY KEY.
    ''' </summary>
    Public Const KeyColumnList As String = "s_name , p_code , fullfname , send_date"
    Public Const ErrorNoDataCode As Integer = -90000000          'ダミーエラー値
    Public Const ErrorNoSessionCode As Integer = -90000001       'ダミーエラー値
    ''' <summary>
    ''' Update, Delete and UpdateChanges return this value when no
    ''' row has been read.
    ''' </summary>
    Public Const ErrorNotReadCode As Integer = -99000001         'Rtn-- 　アップデート前にデータ読込がされていない

    '   SQLデータベース(common)
    Public Const ErrorGenericCode As Integer = -99999999         'Rtn--  操作失敗

    ''' <summary>
    ''' Public working copy. ReadNext fills it from Loaded, the caller edits it, and Insert, Update,
    ''' Save and FormatCsv read it. CloseReader, Reset and the end of a reader all clear it, so
    ''' edits not yet written are lost at those points.
    ''' </summary>
    Public Current As StoredRecord                               '作業用構造体

    '---------------------------------------------------------
    '   RDB用
    Protected Const DoubleQuote As String = """"                 '囲い文字="
    Protected Const SingleQuote As String = "'"                  '囲い文字='
    Protected Const Comma As String = ","                        'カンマ
    Protected Const DefaultQuoteFlag As Boolean = False          'Removeのフラグ

    '   ODBC(読込用)
    Protected ReadDbConnection As OdbcConnection = Nothing       'コネクション
    ''' <summary>
    ''' Created anew by every OpenDataReader on ReadDbConnection and disposed by CloseDataReader;
    ''' because it is separate, opening a reader never replaces WriteCommand's text or parameters.
    ''' </summary>
    Protected ReadCommand As OdbcCommand = Nothing               'コマンド
    ''' <summary>
    ''' Open between an OpenDataReader that found rows and the ReadNext that returns 0; ReadNextRow
    ''' treats a Nothing or closed reader as no reader and returns ErrorNotReadCode.
    ''' </summary>
    Protected ReadReader As OdbcDataReader = Nothing             'データリーダー

    ''' <summary>
    ''' Set only by the string constructors and returned by ConnectionSource; it stays empty when
    ''' the instance was given an OdbcConnection.
    ''' </summary>
    Protected ConnectionText As String = ""                      'DBに接続時の接続文字列

    '   ODBC(書込用)
    Protected WriteDbConnection As OdbcConnection = Nothing      'コネクション共通
    ''' <summary>
    ''' Created once in CreateWriteCommand on WriteDbConnection and reused for every insert, update,
    ''' delete, count, scalar and array read. PrepareWriteCommand replaces its text and parameters
    ''' before each use, so any reader opened on it has to be closed before the next statement runs.
    ''' </summary>
    Protected WriteCommand As OdbcCommand = Nothing              'コマンド    共通

    '   リーダーのSQL文
    Protected LastReadSql As String = ""                         'リーダーのSQL文
    ''' <summary>
    ''' Set at the end of DisposeResources so that a second call does nothing.
    ''' </summary>
    Protected Disposed As Boolean = False                        'Disposeフラグ
    ''' <summary>
    ''' True only when a constructor opened the connections from a connection string;
    ''' CloseConnections closes and disposes them only then, and leaves connections supplied by the
    ''' caller open.
    ''' </summary>
    Protected OwnsConnections As Boolean = False                 'DB オープン、クローズフラグ

    '   トランザクション用
    Protected Transaction As OdbcTransaction = Nothing           '通常トランザクション
    ''' <summary>
    ''' Prevents nesting: StartTransaction returns 0 while the flag is True, and
    ''' CommitTransactionCore and RollbackTransactionCore return 0 while it is False.
    ''' </summary>
    Protected TransactionActive As Boolean = False               'トランザクション中フラグ

    '   Table の定義
    Protected TableName As String = "dav012"                     '読み込み、更新を行うテーブル

    '   現在の読込データ
    Protected RecordLoaded As Boolean                            '操作(読込)中フラグ
    ''' <summary>
    ''' Baseline of the row last read by ReadNext. Update compares Current against it, and Update
    ''' and Delete put its four key fields in the where clause, so changing key fields in Current
    ''' moves the row rather than missing it.
    ''' </summary>
    Protected Loaded As StoredRecord = Nothing                   '読込データの構造体
    ''' <summary>
    ''' Baseline for UpdateChanges and SaveChanges, kept apart from Loaded. It is Nothing, with
    ''' every field Nothing, until GetRecordByKey, GetRecordBySql, InsertRecord, UpdateChanges or
    ''' SaveChanges sets it. DeleteRecord and DeleteByKey reset it to Nothing, and UpdateChanges
    ''' tests SName Is Nothing to detect that state.
    ''' </summary>
    Protected Saved As StoredRecord = Nothing                    '最後に読込・書込した構造体
    ''' <summary>
    ''' Passed to SqlText.FormatOutputText for every string field in FormatCsvRow; exposed through
    ''' the TextFormat property.
    ''' </summary>
    Protected TextFormatMode As Integer = 1                      'パスの区切り文字記号 =0：無し、=1："~", =20："｜"   ver30500  2011/10/17
    ''' <summary>
    ''' Read through QuoteMode by FormatCsvRow: 0 leaves strings unquoted, any other value wraps
    ''' them in double quotes, and only 3 also wraps the numbers.
    ''' </summary>
    Protected QuoteStyle As Integer = 1                          'パスの文字の囲い記号   =0:無し、=1："\"", =2:"'", =3:"｢"、=4："|"  ver30500  2011/10/17

    '   Staticハンドラ
    Protected LastMessageText As String = ""

    '   文字ユーティリティー（クラス)
    Protected SqlText As New BackupSettings                       '文字ユーティリティー（クラス)
    ''' <summary>
    ''' Section and key names that GetMaxMacAddress and SetMaxMacAddress pass, together with the
    ''' assembly name, to StartupModule.Sync.GetSetting and SaveSetting.
    ''' </summary>
    Protected Const DbioSectionKey As String = "DBIO_ODBC"       'レジストリーTopKey
    Protected Const MaxMacAddressKey As String = "MaxMacAddress" '保存するレジストリーサブNode


    '=========================================================
    '   コンストラクター
    '---------------------------------------------------------
    Public Sub New(ByRef pObj As Object, Optional ByVal pTable As String = "")

        Dim rtn As Integer = 0
        ' A Nothing argument shows an error dialog and returns at once, before any connection or
        ' WriteCommand is set up.
        If IsNothing(pObj) = True Then
            Windows.Forms.MessageBox.Show("DBI/O ClsODBC_dav012 New Error" & vbCrLf & vbCrLf & "Newで、指定されている接続情報(pObj)は、Nothing です。", "",
                                          Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If
        'テーブル名が指定されていたら
        If pTable.Trim() <> "" Then TableName = pTable.Trim()

        ' The run-time type decides the path: a String opens connections, and any other object is
        ' cast to OdbcConnection, where CType throws InvalidCastException for an object of some
        ' other type.
        If Type.GetTypeCode(pObj.GetType()) = TypeCode.String Then
            '文字列（接続文字）の時
            ConnectionText = CStr(pObj)
            ' Two separate connections are opened from the same string, one for the streaming
            ' reader and one for WriteCommand. Their return codes are not checked, and
            ' OpenConnection leaves the field Nothing when opening fails.
            rtn = OpenConnection(ReadDbConnection, ConnectionText)
            rtn = OpenConnection(WriteDbConnection, ConnectionText)
            OwnsConnections = True      '生成の時、オープンしたDB変数はCloseする
        Else
            ' Both fields point to the same connection owned by the caller, and OwnsConnections
            ' stays False, so CloseConnections will not close it.
            ReadDbConnection = CType(pObj, OdbcConnection)
            WriteDbConnection = CType(pObj, OdbcConnection)          'ver30500  20111106
        End If
        ' Has to run after the connections are set, because CreateWriteCommand binds WriteCommand
        ' to WriteDbConnection as it is at this moment.
        rtn = ResetRecords()

    End Sub

    ''' <summary>
    ''' Shares one caller-owned connection for reading and writing with the default table;
    ''' OwnsConnections stays False.
    ''' </summary>
    Public Sub New(ByRef pObj As OdbcConnection)
        ReadDbConnection = pObj
        WriteDbConnection = pObj
        Dim rtn As Integer = ResetRecords()

    End Sub

    ''' <summary>
    ''' Same as the single-argument form, except that a non-blank pTable replaces the default table
    ''' and a blank one keeps it. pTable must not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Sub New(ByRef pObj As OdbcConnection, ByVal pTable As String)
        'テーブル名が指定されていたら
        If pTable.Trim() <> "" Then TableName = pTable.Trim()
        ReadDbConnection = pObj
        WriteDbConnection = pObj          'ver30500  20111106
        Dim rtn As Integer = ResetRecords()
    End Sub

    ''' <summary>
    ''' Opens the read and write connections itself and marks them as owned, so CloseConnections and
    ''' DisposeResources close them later.
    ''' </summary>
    Public Sub New(ByVal pObj As String)
        Dim rtn As Integer = 0
        ConnectionText = pObj
        rtn = OpenConnection(ReadDbConnection, pObj)
        rtn = OpenConnection(WriteDbConnection, pObj)
        rtn = ResetRecords()
        OwnsConnections = True      '生成の時、オープンしたDB変数はCloseする
    End Sub

    ''' <summary>
    ''' The table name is applied before the connections open; otherwise this matches the
    ''' string-only form.
    ''' </summary>
    Public Sub New(ByVal pObj As String, ByVal pTable As String)
        'テーブル名が指定されていたら
        If pTable.Trim() <> "" Then TableName = pTable.Trim()
        Dim rtn As Integer = 0
        ConnectionText = pObj
        rtn = OpenConnection(ReadDbConnection, pObj)
        rtn = OpenConnection(WriteDbConnection, pObj)
        rtn = ResetRecords()
        OwnsConnections = True      '生成の時、オープンしたDB変数はCloseする
    End Sub

    '=========================================================
    '   デストラクター
    '---------------------------------------------------------
    Public Overridable Sub DisposeResources(Optional ByVal Disposing As Boolean = False)
        ' Every exception is swallowed. If one occurs, Disposed stays False and a later call runs
        ' the whole sequence again.
        Try
            If Disposed = False Then

                If TransactionActive = True Then
                    ' An open transaction is committed, not rolled back, so pending writes are
                    ' kept when the object is released.
                    CommitTransactionCore()   'ver30650: RollbackからCommitに変更
                End If

                'DataReaderをクローズする
                If Not (ReadReader Is Nothing) Then
                    If ReadReader.IsClosed = False Then
                        ReadReader.Close()
                    End If
                End If

                'コマンドを廃棄する
                If Not (ReadCommand Is Nothing) Then
                    ' Disposing the commands does not close the connections; that is left to
                    ' CloseConnections, which acts only when OwnsConnections is True.
                    ReadCommand.Dispose()
                End If
                If Not (WriteCommand Is Nothing) Then
                    WriteCommand.Dispose()
                End If

                'コネクションを閉じる
                CloseConnections()

            End If
            Disposed = True
        Catch ex As Exception
        End Try
    End Sub


    '=========================================================
    '   プロパティー
    '---------------------------------------------------------

    '------------------------------------------------------------------
    ' string = 生成時のDB接続文字列
    '------------------------------------------------------------------
    Public ReadOnly Property ConnectionSource() As String
        Get
            Return ConnectionText
        End Get
    End Property
    '------------------------------------------------------------------
    ' OdbcConnection = 書込用コネクション
    '------------------------------------------------------------------
    Public ReadOnly Property WriteConnection() As OdbcConnection
        Get
            ' Lets callers run their own commands on the write connection; when the instance owns
            ' that connection, CloseConnections closes it.
            Return WriteDbConnection
        End Get
    End Property
    '------------------------------------------------------------------
    ' OdbcConnection = 読込用コネクション
    '------------------------------------------------------------------
    Public ReadOnly Property ReadConnection() As OdbcConnection
        Get
            Return ReadDbConnection
        End Get
    End Property

    '------------------------------------------------------------------
    ' string = Version
    '------------------------------------------------------------------
    Public ReadOnly Property LibraryVersion() As String
        Get
            Return LibraryVersionText
        End Get
    End Property

    '------------------------------------------------------------------
    ' string = Table to open
    '------------------------------------------------------------------
    Public Property Table() As String

        Get
            ' Every statement joins TableName into its text when the statement is built, so
            ' changing Table after construction affects all later SQL; the setter ignores a blank
            ' value.
            Return TableName

        End Get

        Set(ByVal value As String)

            'テーブル名が指定されていたらセット
            If value.Trim <> "" Then TableName = value.Trim

        End Set

    End Property


    '------------------------------------------------------------------
    ' Integer  パスの区切り文字記号
    '------------------------------------------------------------------
    Public Property TextFormat() As Integer
        Get
            Return TextFormatMode
        End Get

        Set(ByVal value As Integer)
            TextFormatMode = value
        End Set
    End Property

    '------------------------------------------------------------------
    ' Integer  パスの文字の囲い記号
    '------------------------------------------------------------------
    Public Property QuoteMode() As Integer
        Get
            Return QuoteStyle
        End Get

        Set(ByVal value As Integer)
            QuoteStyle = value
        End Set
    End Property

    '------------------------------------------------------------------
    ' Staticハンドラー
    '------------------------------------------------------------------
    Public ReadOnly Property LastMessage() As String
        Get
            Return LastMessageText
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            ' Always False; every instance allows writes.
            Return False
        End Get
    End Property

    '=========================================================
    '   public プロシジャ
    '---------------------------------------------------------

    '-------------------------------------------------------------------
    ' 内部変数の初期化
    '-------------------------------------------------------------------
    Public Sub Reset()
        Dim rtn As Integer = 0
        ' Clears Current and Loaded and drops the loaded flag. The existing WriteCommand is kept,
        ' because CreateWriteCommand creates one only when none exists.
        rtn = ResetRecords()
    End Sub

    '-------------------------------------------------------------------
    ' DB Close
    '-------------------------------------------------------------------
    Public Sub CloseConnections()
        ' Connections supplied by the caller are left alone. Owned ones are closed and then
        ' disposed, each only when it is not Nothing.
        If OwnsConnections = True Then
            If Not (ReadDbConnection Is Nothing) Then
                If ReadDbConnection.State <> ConnectionState.Closed Then
                    ReadDbConnection.Close()
                End If
            End If
            If Not (ReadDbConnection Is Nothing) Then
                ReadDbConnection.Dispose()
            End If

            If Not (WriteDbConnection Is Nothing) Then
                If WriteDbConnection.State <> ConnectionState.Closed Then
                    WriteDbConnection.Close()
                End If
            End If
            If Not (WriteDbConnection Is Nothing) Then
                WriteDbConnection.Dispose()
            End If

        End If
    End Sub

    '-------------------------------------------------------------------
    ' データをリーダーでオープンする
    '-------------------------------------------------------------------
    Public Function OpenReader(ByRef pstrSQL As String) As Integer

        ' Returns 1 when the query produced rows, 0 when it produced none (the reader is then
        ' already closed), or ErrorGenericCode on failure. Any earlier reader is closed first,
        ' which clears Current and Loaded.
        Return OpenDataReader(pstrSQL)

    End Function


    '-------------------------------------------------------------------
    ' 次レコードの取得（読込データ(Loaded)と作業用構造体(Current)へのセット)
    '-------------------------------------------------------------------
    Public Function ReadNext() As Integer
        ' Returns 1 with the next row in Loaded and Current, 0 after the last row (the reader is
        ' then closed), ErrorNotReadCode when no reader is open, or ErrorGenericCode on error. The
        ' usual loop is OpenReader, then ReadNext while it returns 1.
        Return ReadNextRow()

    End Function


    '-------------------------------------------------------------------
    ' データリーダークローズ
    '-------------------------------------------------------------------
    Public Function CloseReader() As Integer
        ' Also clears Current and Loaded and drops the loaded flag, so Update and Delete need a
        ' new ReadNext afterwards.
        Return CloseDataReader()

    End Function

    '-------------------------------------------------------------------
    ' データ件数の取得
    '-------------------------------------------------------------------
    Public Function CountRecords(ByVal pWhere As String) As Integer

        ' The condition passes through SqlText.SplitCondition and BuildWhere, so callers give a
        ' condition rather than a whole statement. No error string is passed, so errors appear in
        ' a message box.
        Return SelectCount(pWhere)

    End Function

    '-------------------------------------------------------------------
    ' 作業用構造体(Current)を挿入する
    '-------------------------------------------------------------------
    Public Function Insert() As Integer
        ' Writes Current without checking for an existing key, and leaves Saved unchanged. In a
        ' table made by CreateTable the four key columns form the primary key, so a duplicate key
        ' fails and returns ErrorGenericCode after a message box.
        Return ExecuteInsert(Current)
    End Function

    '-------------------------------------------------------------------
    ' 作業用構造体(Current)の変更項目で読込行を更新する
    '-------------------------------------------------------------------
    Public Function Update() As Integer
        ' Update needs a row from ReadNext. Every insert, update or delete clears
        ' RecordLoaded, so a second Update on the same row needs another ReadNext.
        If RecordLoaded = False Then
            ' Reached when no ReadNext has filled Loaded since the last write, the last reader
            ' close, SetCurrent or Reset.
            MsgBox("読み込み動作の前に、アップデートをしようとしています。 ClsODBC_dav012.Update")
            Return ErrorNotReadCode
        End If

        '変更項目がなければ何もしない
        If Current.SName = Loaded.SName AndAlso
           Current.PCode = Loaded.PCode AndAlso
           Current.FullFileName = Loaded.FullFileName AndAlso
           Current.SendDate = Loaded.SendDate AndAlso
           Current.WkDevStr = Loaded.WkDevStr AndAlso
           Current.Results = Loaded.Results AndAlso
           Current.WkDev = Loaded.WkDev AndAlso
           Current.Status = Loaded.Status AndAlso
           Current.TimeRequired = Loaded.TimeRequired AndAlso
           Current.FileName = Loaded.FileName AndAlso
           Current.FileUpdate = Loaded.FileUpdate AndAlso
           Current.FileSize = Loaded.FileSize AndAlso
           Current.SendSize = Loaded.SendSize AndAlso
           Current.Lot = Loaded.Lot AndAlso
           Current.CallProgram = Loaded.CallProgram AndAlso
           Current.CName = Loaded.CName AndAlso
           Current.ErrMsg = Loaded.ErrMsg AndAlso
           Current.RefUpdate = Loaded.RefUpdate AndAlso
           Current.RefWebDate = Loaded.RefWebDate AndAlso
           Current.Yo01 = Loaded.Yo01 AndAlso
           Current.Yo02 = Loaded.Yo02 AndAlso
           Current.Yo03 = Loaded.Yo03 AndAlso
           Current.Yo04 = Loaded.Yo04 AndAlso
           Current.Yo05 = Loaded.Yo05 AndAlso
           Current.Yo06 = Loaded.Yo06 AndAlso
           Current.Yo07 = Loaded.Yo07 Then
            ' All 26 fields are equal: no statement is sent, 0 is returned, and RecordLoaded stays
            ' True, so the row can still be updated or deleted.
            Return 0
        End If

        ' Returns the number of affected rows, normally 1, or a negative code after a message box.
        Return BuildUpdateSql()
    End Function

    '-------------------------------------------------------------------
    ' 作業用構造体(Current)を追加または更新する
    '-------------------------------------------------------------------
    Public Function Save() As Integer
        ' Checks for the key in Current first: when no row has it the record is inserted, and when
        ' one does every column is rewritten. Loaded and Saved are not consulted, and RecordLoaded
        ' is cleared after a successful write.
        Return UpsertRecord(Current)
    End Function

    '-------------------------------------------------------------------
    ' 読込中の行を削除する
    '-------------------------------------------------------------------
    Public Function Delete() As Integer
        ' The delete uses Loaded's key, so edits to the key fields in Current make no difference.
        If RecordLoaded = False Then
            MsgBox("読込操作を行なっていないので、削除できません。" & vbCrLf & "又は、既に、削除済みです。on ClsODBC_dav012.drDelete")
            Return ErrorNotReadCode
        End If
        ' Returns the number of rows removed; 0 means the row was already gone.
        Return DeleteCurrent()
    End Function

    '-------------------------------------------------------------------
    ' トランザクションスタート
    '-------------------------------------------------------------------
    Public Function BeginTransaction() As Integer

        ' Returns 1 when a transaction starts, 0 when one is already running, and
        ' ErrorGenericCode, with no message, when BeginTransaction fails.
        Return StartTransaction()
    End Function

    '-------------------------------------------------------------------
    ' トランザクションコミット
    '-------------------------------------------------------------------
    Public Function CommitTransaction() As Integer
        ' Returns 1, 0 when no transaction is active, or ErrorGenericCode after a message.
        Return CommitTransactionCore()
    End Function

    '-------------------------------------------------------------------
    ' ロールバック
    '-------------------------------------------------------------------
    Public Function RollbackTransaction() As Integer
        ' Returns 1, 0 when none is active, or ErrorGenericCode. After a rollback, Current and
        ' Loaded still hold the values last read, which may no longer match the table.
        Return RollbackTransactionCore()
    End Function

    '-------------------------------------------------------------------
    '作業用構造体へのセット（読込データはクリアする）
    '-------------------------------------------------------------------
    Public Sub SetCurrent(ByRef pValue As StoredRecord)

        ' Loaded is cleared and RecordLoaded dropped, so Update and Delete refuse to run against a
        ' record that did not come from ReadNext; use Insert or Save to write the new Current.
        Call ClearRecordFields(Loaded)     '現在の読込項目をクリアする
        RecordLoaded = False
        ' CopyRecord copies field by field into Current, so later changes to pValue do not reach
        ' Current.
        Call CopyRecord(pValue, Current)   '作業用構造体(Current)へのセット

    End Sub

    '-------------------------------------------------------------------
    '作業用構造体(Current)へ読込データを戻す
    '-------------------------------------------------------------------
    Public Sub RevertCurrent()
        ' Undoes edits to Current by copying Loaded back. When nothing has been read, Current
        ' receives Loaded's cleared values.
        Call CopyRecord(Loaded, Current)   '作業用構造体(Current)へのセット
    End Sub

    '-------------------------------------------------------------------
    'SQL文によるデータの存在チェック  Rtn:存在する場合は件数、None=0
    '---------------------------------------------------------------------
    Public Function IsExistSql(ByVal pSQLWhere As String) As Integer
        ' pSQLWhere is run as a complete statement. Its first column must convert to an Integer,
        ' and any value below 1 gives 0.
        Return ExecuteExistSql(pSQLWhere)

    End Function

    '-------------------------------------------------------------------
    'キー指定によるデータの存在チェック  Rtn:存在する場合は件数、None=0
    '-------------------------------------------------------------------
    Public Function IsExist(ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String) As Integer

        ' Returns the number of rows with that key (0 or 1 under the primary key) or
        ' ErrorGenericCode. Key values are cut to the column widths first, so an over-long value
        ' matches the cut value that Insert stored.
        Return CountByKey(p_s_name, p_p_code, p_fullfname, p_send_date)

    End Function

    '-------------------------------------------------------------------
    ' 構造体のデータを挿入する
    '-------------------------------------------------------------------
    Public Function InsertRecord(ByRef pValue As StoredRecord) As Integer
        ' ExecuteInsert returns 1 on success, not the driver's row count, so this test only checks
        ' for success.
        Dim rtn As Integer = ExecuteInsert(pValue)
        ' StoredRecord is a structure, so this copies pValue, and later edits by the caller do not
        ' change Saved.
        If rtn > 0 Then Saved = pValue
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' 構造体のデータで全項目を更新する
    '-------------------------------------------------------------------
    Public Function UpdateRecord(ByRef pValue As StoredRecord) As Integer

        ' Rewrites all columns of the row that has pValue's key; the key columns are set to their
        ' own values. Saved is left unchanged, so a later UpdateChanges still compares against the
        ' old baseline.
        Return ExecuteUpdate(pValue)

    End Function

    '-------------------------------------------------------------------
    ' 構造体のデータを追加または更新する
    '-------------------------------------------------------------------
    Public Function SaveRecord(ByRef pValue As StoredRecord) As Integer
        ' Single-record form of the path that checks for the key, then inserts or rewrites; Saved
        ' is not touched.
        Return UpsertRecord(pValue)
    End Function

    Public Function SaveRecord(ByRef pValue() As StoredRecord) As Integer
        Dim i As Integer
        ' Records are written one by one in array order. The first negative code stops the loop
        ' and is returned; records already written stay written unless the caller rolls back a
        ' transaction. Success returns the array length (three records give 3), and an empty array
        ' gives 0 without touching the database.
        For i = 0 To pValue.Length - 1
            Dim rtn As Integer = UpsertRecord(pValue(i))
            If rtn < 0 Then Return rtn
        Next
        Return pValue.Length

    End Function

    '-------------------------------------------------------------------
    ' 任意のSQLを実行する（エラー時はメッセージ表示）
    '-------------------------------------------------------------------
    Public Function ExecuteSql(ByVal pSql As String) As Integer
        ' On failure the error text is shown in a message box. The return is the number of
        ' affected rows, 0 for statements that report no count, or ErrorGenericCode.
        Dim rtn As Integer
        Dim rtnstr As String = ""
        rtn = 0
        rtn = ExecuteNonQuerySql(pSql, rtnstr)
        If rtn < 0 Then
            MsgBox(rtnstr)
        End If
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' 任意のSQLを実行する（エラーメッセージを返す）
    '-------------------------------------------------------------------
    Public Function ExecuteSql(ByVal pSql As String, ByRef prstrErr As String) As Integer
        ' Silent form: the message comes back in prstrErr, which is cleared on success, and no
        ' dialog is shown.
        Return ExecuteNonQuerySql(pSql, prstrErr)
    End Function

    '-------------------------------------------------------------------
    ' キー指定でデータを構造体に読み込む
    '-------------------------------------------------------------------
    Public Function GetRecordByKey(ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String, ByRef pRecord As StoredRecord) As Integer
        Dim rtn As Integer
        Dim sqlmsg As String = ""
        Dim values As New List(Of Object)
        ' Selects every column for the four key values, which KeyWhere cuts to their widths.
        ' ReadRecordParams fills pRecord and copies it into Saved, which makes it the baseline for
        ' UpdateChanges.
        sqlmsg = "select * from " & TableName & " "
        sqlmsg = sqlmsg & KeyWhere(p_s_name, p_p_code, p_fullfname, p_send_date, values)
        ' Returns 1 when a row is found, 0 when none is (pRecord and Saved keep their earlier
        ' values), or ErrorGenericCode.
        rtn = ReadRecordParams(sqlmsg, values, pRecord)
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' SQL指定でデータを構造体に読み込む
    '-------------------------------------------------------------------
    Public Function GetRecordBySql(ByVal pSQL As String, ByRef pRecord As StoredRecord) As Integer
        ' pSQL is run unchanged on WriteCommand; only the first row is read, and it becomes the
        ' new Saved.
        Return ReadRecordSql(pSQL, pRecord)
    End Function

    '-------------------------------------------------------------------
    ' 最後に読み込んだデータとの差分項目を更新する
    '-------------------------------------------------------------------
    Public Function UpdateChanges(ByRef pValue As StoredRecord) As Integer
        ' Saved.SName is Nothing only while there is no baseline, that is at the start and after a
        ' delete with pJump. A cleared record holds empty strings and passes this check.
        If Saved.SName Is Nothing Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav012.UpdateSQL", "",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return ErrorNotReadCode
        End If
        ' Only the columns that differ from Saved are sent, and the where clause uses Saved's key,
        ' so pValue may carry a new key and the row is moved to it.
        Dim rtn As Integer = ExecuteChangedUpdate(pValue, Saved)
        ' Saved becomes pValue only when a row changed. A result of 0 (no differences, or no row
        ' with Saved's key) leaves the baseline as it was.
        If rtn > 0 Then Saved = pValue
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' 存在しなければ追加、存在すれば差分項目を更新する
    '-------------------------------------------------------------------
    Public Function SaveChanges(ByRef pValue As StoredRecord) As Integer
        ' The existence test uses pValue's key, but an existing row is updated by comparison with
        ' Saved and found by Saved's key. For example, with Saved read under key K and pValue
        ' edited but still keyed K, the row exists and only the edited columns are sent. A pValue
        ' whose key is not in the table is inserted whole.
        Dim rtn As Integer = UpsertChanges(pValue, Saved)
        ' An insert returns 1, so Saved also becomes pValue then, and the next SaveChanges
        ' compares against the inserted values.
        If rtn > 0 Then Saved = pValue
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' 構造体のキーで行を削除する
    '-------------------------------------------------------------------
    Public Function DeleteRecord(ByRef pValue As StoredRecord, Optional ByVal pJump As Boolean = True) As Integer
        Dim rtn As Integer = ExecuteDelete(pValue)
        ' With pJump True (the default) and at least one row removed, Saved is reset to Nothing,
        ' so UpdateChanges refuses until a new read.
        If rtn > 0 And pJump Then Saved = Nothing
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' キー指定で行を削除する　Rtn:該当項目なしは 0
    '-------------------------------------------------------------------
    Public Function DeleteByKey(ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String, Optional ByVal pJump As Boolean = True) As Integer

        ' Same as DeleteRecord, but takes the key values directly; 0 means no row matched.
        Dim rtn As Integer = ExecuteDeleteKey(p_s_name, p_p_code, p_fullfname, p_send_date)
        If rtn > 0 And pJump Then Saved = Nothing
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' 任意のSQLを実行して値を返す
    '-------------------------------------------------------------------
    ' 値がない場合 mtype=1：""、mtype=2：0、その他：Nothing
    Public Function GetValue(ByVal pstrSQL As String, Optional ByVal mtype As Integer = 1, Optional ByRef prstrErr As String = Nothing) As Object

        ' ExecuteScalarSql returns Nothing both when the query yields no row and when it fails. A
        ' database NULL comes back as DBNull, which IsNothing does not catch, so it is returned as
        ' is.
        Dim rtn As Object = ExecuteScalarSql(pstrSQL, prstrErr)
        If IsNothing(rtn) Then
            ' For a lookup that finds no row, mtype 2 returns 0, mtype 1 returns an empty string,
            ' and any other mtype returns Nothing.
            Select Case mtype
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return rtn
            End Select
        End If
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' キー指定で項目の値を返す
    '-------------------------------------------------------------------
    ' 値がない場合 mtype=1：""、mtype=2：0、その他：Nothing
    Public Function GetValueByKey(ByVal pField As String, ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String, Optional ByVal mtype As Integer = 1, Optional ByRef prstrErr As String = Nothing) As Object

        ' pField goes into the select text unchanged, so it may be any column expression; only the
        ' key values are bound as parameters.
        Dim rtn As Object = ScalarByKey(pField, p_s_name, p_p_code, p_fullfname, p_send_date, prstrErr)
        If IsNothing(rtn) Then
            Select Case mtype
                Case 2
                    Return 0
                Case 1
                    Return ""
                Case Else
                    Return rtn
            End Select
        End If
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' データ全項目をカンマで連結して返す
    '-------------------------------------------------------------------
    Public Function FormatCsv() As String

        ' Formats Current, not Loaded or Saved.
        Return FormatCsvRow(Current)
    End Function

    '-------------------------------------------------------------------
    ' データ全項目をカンマで連結して返す  構造体指定
    '-------------------------------------------------------------------
    Public Function FormatCsv(ByRef pvar As StoredRecord) As String

        Dim rtn As String = ""
        rtn = FormatCsvRow(pvar)
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' 構造体のクリア
    '-------------------------------------------------------------------
    Public Sub ClearRecord(ByRef pvar As StoredRecord)

        Call ClearRecordFields(pvar)

    End Sub
    '-------------------------------------------------------------------
    ' 構造体配列のクリア
    '-------------------------------------------------------------------
    Public Sub ClearRecord(ByRef pvar() As StoredRecord)
        ' Each element is cleared in place through the ByRef array element; an empty array does
        ' nothing.
        Dim i As Integer = 0
        For i = 0 To pvar.Length - 1 Step 1
            Call ClearRecordFields(pvar(i))
        Next
    End Sub

    ''' <summary>
    ''' The caller's reader must already be on a row through Read; columns missing from it leave the
    ''' matching fields cleared.
    ''' </summary>
    Public Sub ReadRecord(ByRef prdrSrc As OdbcDataReader, ByRef pvar As StoredRecord)
        Call FillRecord(prdrSrc, pvar)
    End Sub

    ''' <summary>
    ''' retvar is replaced: it ends with one element per row, or empty when there are no rows or an
    ''' error occurs. The return is the row count or ErrorGenericCode.
    ''' </summary>
    Public Function GetRecords(ByVal pSQL As String, ByRef retvar() As StoredRecord, Optional ByRef prtErr As String = Nothing) As Integer
        Return FillRecordArray(pSQL, retvar, prtErr)

    End Function

    ''' <summary>
    ''' Returns an empty string on success and the error text otherwise; the SQL dialect follows
    ''' SqlText.GetDbType of the write connection's string.
    ''' </summary>
    Public Function CreateTable() As String
        Return ExecuteCreateTable()
    End Function

    ''' <summary>
    ''' Drops the table currently named by TableName; returns the error text on failure.
    ''' </summary>
    Public Function DropTable() As String
        Return ExecuteDropTable()
    End Function

#Region "Protected Procs"

    '-------------------------------------------------------------------
    ' Rtn:1=正常終了 or (<0)=異常終了
    '-------------------------------------------------------------------
    Protected Function ResetRecords() As Integer

        '変数クリア
        ClearRecordFields(Current)
        ' Current and Loaded get empty strings and zeros.
        ClearRecordFields(Loaded)
        RecordLoaded = False                      '操作(読込)中フラグ

        ' Returns 1, or ErrorGenericCode when the command cannot be created; the constructors
        ' ignore this value.
        Return CreateWriteCommand()

    End Function

    '***************************************************************
    'データベース操作用コマンドオブジェクトの生成  ver30500  20111106
    Protected Function CreateWriteCommand() As Integer
        Try
            ' Created only when missing, so Reset keeps the existing command and any transaction
            ' attached to it.
            If WriteCommand Is Nothing Then
                WriteCommand = New OdbcCommand("", WriteDbConnection)
            End If

        Catch ex As Exception

            If WriteCommand Is Nothing = False Then
                WriteCommand.Dispose()
            End If
            MsgBox("書き込み用コマンドの生成に失敗しました on ClsODBC_dav012._CmdWt生成  Table=dav012  " & vbCrLf & ex.ToString)
            Return ErrorGenericCode

        End Try
        Return 1
    End Function


    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Protected Function GetMaxMacAddress() As String
        ' Reads the value stored under DbioSectionKey, the assembly name and MaxMacAddressKey,
        ' with the text "0" as the default, and returns it as a string.
        Return CStr(StartupModule.Sync.GetSetting(DbioSectionKey, My.Application.Info.AssemblyName, MaxMacAddressKey, "0"))
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Protected Function SetMaxMacAddress(ByVal pAddress As String) As Integer
        Dim rtn As Integer = 0
        ' Returns whatever SaveSetting returns; nothing is checked here.
        rtn = StartupModule.Sync.SaveSetting(DbioSectionKey, My.Application.Info.AssemblyName, MaxMacAddressKey, pAddress)
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' SQLに埋め込む値の加工（サイズの切り詰めとエスケープ）
    '-------------------------------------------------------------------
    Protected Function EscapeValue(ByVal pValue As String, ByVal pLength As Integer) As String
        ' Applies the same width rule as FitValue, then SqlText.EscapeQuotes with the AddQuotes
        ' flag. With the default MaxFieldLength of 9999, a width of 5000 is cut and a width of
        ' 9999 is not.
        If pLength < MaxFieldLength Then
            If TruncateWithEllipsis Then
                Return SqlText.EscapeQuotes(SqlText.TrimByBytes(pValue, pLength), AddQuotes)
            End If
            Return SqlText.EscapeQuotes(SqlText.TrimToLength(pValue, pLength), AddQuotes)
        End If
        Return SqlText.EscapeQuotes(pValue, AddQuotes)
    End Function

    '-------------------------------------------------------------------
    ' パラメータに渡す値の加工（サイズの切り詰め）
    '-------------------------------------------------------------------
    Private Function FitValue(ByVal pValue As String, ByVal pLength As Integer) As String
        ' Nothing becomes an empty string, so a bound value is never a null reference, and a Not
        ' Null key column receives empty text rather than NULL.
        If pValue Is Nothing Then pValue = ""
        ' The callers supply widths from 5 to 5000, all below MaxFieldLength by default, so every
        ' string bound through here is cut to its width.
        If pLength < MaxFieldLength Then
            If TruncateWithEllipsis Then
                Return SqlText.TrimByBytes(pValue, pLength)
            End If
            Return SqlText.TrimToLength(pValue, pLength)
        End If
        Return pValue
    End Function

    '-------------------------------------------------------------------
    ' キー条件のwhere句を作成し、パラメータ値を追加する
    '-------------------------------------------------------------------
    Private Function KeyWhere(ByVal pSName As String, ByVal pPCode As String, ByVal pFullFileName As String, ByVal pSendDate As String, ByVal pValues As List(Of Object)) As String
        ' Key values are cut to length as given, the same way ExecuteInsert stores them, so a
        ' key matches the row it was inserted with. The lengths 50, 20, 255 and 15 are the
        ' widths of the four Not Null key columns.
        pValues.Add(FitValue(pSName, 50))
        pValues.Add(FitValue(pPCode, 20))
        pValues.Add(FitValue(pFullFileName, 255))
        pValues.Add(FitValue(pSendDate, 15))
        ' Four ? markers, bound in order to the four values just added; callers append this after
        ' their SET values so the positions line up.
        Return " where s_name = ?   and p_code = ?   and fullfname = ?   and send_date = ?"
    End Function

    '-------------------------------------------------------------------
    ' SET句に項目を追加し、パラメータ値を追加する
    '-------------------------------------------------------------------
    Private Sub AppendSet(ByRef pSql As String, ByVal pColumn As String, ByVal pValue As Object, ByVal pValues As List(Of Object))
        ' Each column added here gets one ? and one list entry, which keeps markers and values in
        ' step; the caller removes the trailing comma.
        pSql = pSql & pColumn & "= ?,"
        pValues.Add(pValue)
    End Sub

    '-------------------------------------------------------------------
    ' 書込用コマンドにSQLとパラメータをセットする
    '-------------------------------------------------------------------
    Private Sub PrepareWriteCommand(ByVal pSql As String, ByVal pValues As List(Of Object))
        ' ODBC parameters are positional: each ? is bound to the next entry of pValues in order.
        ' For "set lot= ? where s_name = ? ...", the list must hold lot first, then the four key
        ' values.
        WriteCommand.CommandText = pSql
        ' Parameters left from the previous statement are removed first; otherwise they would be
        ' bound to this statement's markers.
        WriteCommand.Parameters.Clear()
        ' Nothing means the statement is sent as plain text with no markers.
        If pValues Is Nothing Then Return
        For Each v As Object In pValues
            WriteCommand.Parameters.AddWithValue("?", v)
        Next
    End Sub

    '-------------------------------------------------------------------
    ' データ件数の取得  Rtn:件数、失敗時はErrorGenericCode
    '-------------------------------------------------------------------
    Protected Function SelectCount(ByVal wheresql As String, Optional ByRef prterr As String = Nothing) As Integer

        Dim tmpSQL As String = ""   'ver30500  20111107
        Dim rtn As Integer
        Dim dbrtn As Object
        Dim ErrMsg As String = ""
        Dim rtnMsg As String = ""
        Dim sqlmsg As String = ""

        sqlmsg = ""
        Try
            ' The condition passes through SqlText.SplitCondition and BuildWhere before it is
            ' joined to the count statement; the ErrMsg and rtnMsg that SplitCondition returns are
            ' not inspected.
            Call SqlText.SplitCondition(wheresql, ErrMsg, rtnMsg, tmpSQL)
            sqlmsg = "Select count(*)  from " & TableName & " " & SqlText.BuildWhere(tmpSQL)

            ' Runs on WriteCommand, so inside an active transaction the count includes rows this
            ' instance has written but not yet committed.
            PrepareWriteCommand(sqlmsg, Nothing)
            dbrtn = WriteCommand.ExecuteScalar()
            If dbrtn = 0 Then Return 0
            If IsDBNull(dbrtn) = True Then Return 0
            rtn = CInt(dbrtn)

        Catch ex As Exception
            Dim ErrMsg1 As String = "データ件数の取得に失敗しました。 on  ClsODBC_ProductMaster._SelectCount" & vbCrLf & sqlmsg & vbCrLf & ex.ToString
            ' A caller who passes any string, even an empty one, gets the text back; only an
            ' omitted argument, which arrives as Nothing, produces a dialog.
            If IsNothing(prterr) = False Then
                prterr = ErrMsg1
            Else
                MessageBox.Show(ErrMsg1, "",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End If
            rtn = ErrorGenericCode      'データ件数の取得に失敗しました。
        End Try
        Return rtn
    End Function


    '-------------------------------------------------------------------
    'データをリーダーでオープンする
    '-------------------------------------------------------------------
    Protected Function OpenDataReader(ByRef pstrSQL As String) As Integer
        Dim rtn As Integer
        Dim retErr As Integer = 0

        Try
            'カレント選択項目をクリアする
            retErr = CloseDataReader()

            ' SqlText.BuildReaderSql builds the final statement from the caller's text and
            ' TableName; the result is kept in LastReadSql for the error message.
            LastReadSql = SqlText.BuildReaderSql(pstrSQL, TableName)

            'リーダーオープン
            ReadCommand = New OdbcCommand(LastReadSql, ReadDbConnection)
            ' On a shared connection with a pending transaction, OdbcCommand refuses to execute a
            ' command that does not carry that transaction, so it is attached here.
            If TransactionActive AndAlso ReadDbConnection Is WriteDbConnection Then ReadCommand.Transaction = Transaction
            ReadReader = ReadCommand.ExecuteReader()

        Catch ex As Exception
            ' Closing after a failure also clears Current and Loaded.
            retErr = CloseDataReader()
            MsgBox("データリーダーのオープンに失敗しました on ClsODBC_dav012._drOpen Table=dav012  " & vbCrLf & LastReadSql & vbCrLf & ex.ToString)
            Return ErrorGenericCode      'データリーダーのオープンに失敗しました。
        End Try

        '読込中フラグのセット
        If ReadReader.HasRows = False Then
            ' With no rows the reader is closed here, so a following ReadNext returns
            ' ErrorNotReadCode rather than 0.
            retErr = CloseDataReader()
            rtn = 0
            Return rtn
        Else
            ' Rows exist but none has been fetched yet; RecordLoaded becomes True only in
            ' ReadNextRow.
            RecordLoaded = False             'Ver30500  20111106
        End If

        Return 1

    End Function

    '-------------------------------------------------------------------
    ' 次レコードの取得 　読込データ(Loaded)と作業用構造体(Current)へのデータセット
    '-------------------------------------------------------------------
    Protected Function ReadNextRow() As Integer
        Dim retErr As Integer = 0

        ' This returns ErrorNotReadCode once the reader is closed, which happens after the last row,
        ' after an empty result or after an error.
        If ReadReader Is Nothing OrElse ReadReader.IsClosed = True Then Return ErrorNotReadCode
        Try
            '次データを読込む
            If ReadReader.Read Then
                ' Loaded keeps the row as read, and Current gets a separate copy that the caller
                ' edits; Update later compares the two.
                FillRecord(ReadReader, Loaded)
                CopyRecord(Loaded, Current)      '作業用構造体(Current)へのセット
                RecordLoaded = True      'Ver30500  20111106
                Return 1
            Else
                ' After the last row the reader closes, which also clears Current and Loaded, so
                ' the last row's values are gone once 0 is returned.
                retErr = CloseDataReader()
                Return 0
            End If

        Catch ex As Exception
            retErr = CloseDataReader()
            MsgBox("次レコードの取得に失敗しました on ClsODBC_dav012._drNext Table=dav012  " & vbCrLf & ex.ToString)
            Return ErrorGenericCode      '次レコードの取得に失敗しました。
        End Try

    End Function


    '-------------------------------------------------------------------
    'データリーダーのクローズ
    '-------------------------------------------------------------------
    Protected Function CloseDataReader() As Integer

        Try
            If Not (ReadReader Is Nothing) Then
                If ReadReader.IsClosed = False Then
                    ReadReader.Close()
                End If
            End If
            ' ReadCommand is disposed but not set to Nothing; OpenDataReader always creates a new
            ' one.
            If Not (ReadCommand Is Nothing) Then
                ReadCommand.Dispose()
            End If
            'すべての情報破棄
            ClearRecordFields(Current)
            ' This clearing runs even when no reader was open, so CloseReader can also be used
            ' just to clear Current and Loaded.
            ClearRecordFields(Loaded)
            RecordLoaded = False      'Ver30500  20111106

        Catch ex As Exception
            ' The same clearing runs on failure, so Current, Loaded and RecordLoaded end in the
            ' same state whichever way the close ends.
            MsgBox("データリーダーのクローズに失敗しました。 on ClsODBC_dav012._drClose Table=dav012  " & vbCrLf & ex.ToString)
            'すべての情報破棄
            ClearRecordFields(Current)
            ClearRecordFields(Loaded)
            RecordLoaded = False      'Ver30500  20111106
            Return ErrorGenericCode        'データリーダークローズに失敗しました。
        End Try

        Return 1

    End Function


    '-------------------------------------------------------------------
    ' 作業用構造体(Current)の変更項目でUPDATE文を作成、実行
    '-------------------------------------------------------------------
    Protected Function BuildUpdateSql() As Integer
        Dim lastChar As String
        Dim rtn As Integer
        Dim sqlrec As String
        Dim sqlhead As String = "Update " & TableName & " Set "
        sqlrec = ""
        rtn = 0
        Dim rtnstr As String = ""
        lastChar = ""

        Dim values As New List(Of Object)
        sqlrec = ""
        ' Each changed string column adds "column= ?," and one bound value, and unchanged columns
        ' are left out. For example, a change to only Status and Lot gives "status= 3,lot= ?",
        ' bound with Lot followed by Loaded's four key values.
        If Current.SName <> Loaded.SName Then AppendSet(sqlrec, "s_name", FitValue(Current.SName, 50), values)
        If Current.PCode <> Loaded.PCode Then AppendSet(sqlrec, "p_code", FitValue(Current.PCode, 20), values)
        If Current.FullFileName <> Loaded.FullFileName Then AppendSet(sqlrec, "fullfname", FitValue(Current.FullFileName, 255), values)
        If Current.SendDate <> Loaded.SendDate Then AppendSet(sqlrec, "send_date", FitValue(Current.SendDate, 15), values)
        If Current.WkDevStr <> Loaded.WkDevStr Then AppendSet(sqlrec, "wkdevstr", FitValue(Current.WkDevStr, 5), values)
        If Current.Results <> Loaded.Results Then AppendSet(sqlrec, "results", FitValue(Current.Results, 5), values)
        ' The integer and decimal columns are written into the text as literals, so they use no ?
        ' and add nothing to values.
        If Current.WkDev <> Loaded.WkDev Then sqlrec = sqlrec & "wkdev= " & Current.WkDev & ","
        If Current.Status <> Loaded.Status Then sqlrec = sqlrec & "status= " & Current.Status & ","
        If Current.TimeRequired <> Loaded.TimeRequired Then sqlrec = sqlrec & "time_required= " & Current.TimeRequired & ","
        If Current.FileName <> Loaded.FileName Then AppendSet(sqlrec, "filename", FitValue(Current.FileName, 255), values)
        If Current.FileUpdate <> Loaded.FileUpdate Then AppendSet(sqlrec, "fupdate", FitValue(Current.FileUpdate, 15), values)
        If Current.FileSize <> Loaded.FileSize Then sqlrec = sqlrec & "fsize= " & Current.FileSize & ","
        If Current.SendSize <> Loaded.SendSize Then sqlrec = sqlrec & "sendsize= " & Current.SendSize & ","
        If Current.Lot <> Loaded.Lot Then AppendSet(sqlrec, "lot", FitValue(Current.Lot, 15), values)
        If Current.CallProgram <> Loaded.CallProgram Then AppendSet(sqlrec, "call_program", FitValue(Current.CallProgram, 40), values)
        If Current.CName <> Loaded.CName Then AppendSet(sqlrec, "cname", FitValue(Current.CName, 50), values)
        If Current.ErrMsg <> Loaded.ErrMsg Then AppendSet(sqlrec, "err_msg", FitValue(Current.ErrMsg, 5000), values)
        If Current.RefUpdate <> Loaded.RefUpdate Then AppendSet(sqlrec, "refupdate", FitValue(Current.RefUpdate, 20), values)
        If Current.RefWebDate <> Loaded.RefWebDate Then AppendSet(sqlrec, "refwebdate", FitValue(Current.RefWebDate, 20), values)
        If Current.Yo01 <> Loaded.Yo01 Then AppendSet(sqlrec, "dav012_yo01", FitValue(Current.Yo01, 50), values)
        If Current.Yo02 <> Loaded.Yo02 Then AppendSet(sqlrec, "dav012_yo02", FitValue(Current.Yo02, 100), values)
        If Current.Yo03 <> Loaded.Yo03 Then AppendSet(sqlrec, "dav012_yo03", FitValue(Current.Yo03, 100), values)
        If Current.Yo04 <> Loaded.Yo04 Then AppendSet(sqlrec, "dav012_yo04", FitValue(Current.Yo04, 255), values)
        If Current.Yo05 <> Loaded.Yo05 Then AppendSet(sqlrec, "dav012_yo05", FitValue(Current.Yo05, 255), values)
        If Current.Yo06 <> Loaded.Yo06 Then AppendSet(sqlrec, "dav012_yo06", FitValue(Current.Yo06, 5000), values)
        If Current.Yo07 <> Loaded.Yo07 Then AppendSet(sqlrec, "dav012_yo07", FitValue(Current.Yo07, 5000), values)

        '末尾のカンマを取り除く
        sqlrec = sqlrec.Trim()
        ' Update returns early when no field differs, so at this point sqlrec holds at least one
        ' assignment and is not empty.
        lastChar = sqlrec.Substring(sqlrec.Length - 1, 1)
        If lastChar = "," Then sqlrec = sqlrec.Substring(0, sqlrec.Length - 1)
        If sqlrec = "" Then Return 0   '書き込み項目がなかった場合のリターン

        sqlrec = sqlhead & sqlrec
        ' The where clause uses Loaded's key, the row as it was read, so key fields changed in
        ' Current are written by the SET part and the right row is still found.
        sqlrec = sqlrec & KeyWhere(Loaded.SName, Loaded.PCode, Loaded.FullFileName, Loaded.SendDate, values)
        sqlrec = sqlrec & ";"

        ' The returned count, normally 1, goes back to Update; 0 means no row with Loaded's key
        ' was left.
        rtn = ExecuteNonQueryParams(sqlrec, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        RecordLoaded = False              'Ver30500  20111106
        ' RecordLoaded is cleared only on success, so a failed update can be retried without
        ' reading again.
        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' 読込中の行の削除文を作成、実行
    '-------------------------------------------------------------------
    Protected Function DeleteCurrent() As Integer

        Dim rtn As Integer
        Dim sqlmsg As String = ""
        rtn = 0
        Dim rtnstr As String = ""

        Dim values As New List(Of Object)
        sqlmsg = ""
        sqlmsg = sqlmsg & "Delete from " & TableName & " "
        ' The key comes from Loaded, the row last returned by ReadNext.
        sqlmsg = sqlmsg & KeyWhere(Loaded.SName, Loaded.PCode, Loaded.FullFileName, Loaded.SendDate, values)
        sqlmsg = sqlmsg & ";"

        ' Returns the number of rows removed. On failure RecordLoaded stays True, so the delete
        ' can be retried.
        rtn = ExecuteNonQueryParams(sqlmsg, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            'データベース操作失敗
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************

        '削除の場合のフラグ
        RecordLoaded = False      'Ver30500  20111106
        Return rtn

    End Function

    '-------------------------------------------------------------------
    'トランザクションをスタートする。
    '-------------------------------------------------------------------
    Protected Function StartTransaction() As Integer

        If TransactionActive = True Then Return 0
        Dim rtn As Integer
        Try
            ' WriteCommand is given the transaction here; ReadCommand, created in
            ' OpenDataReader, gets it only when it shares the write connection. All insert, update, delete, count and lookup methods use
            ' WriteCommand, so they run inside the transaction.
            Transaction = WriteDbConnection.BeginTransaction
            WriteCommand.Transaction = Transaction

            ' Set only after BeginTransaction succeeds and WriteCommand carries the transaction.
            TransactionActive = True
            rtn = 1
        Catch ex As Exception
            ' Ver30650: トランザクションスタートエラーの場合、エラーメッセージを表示させない。
            rtn = ErrorGenericCode
        End Try
        Return rtn

    End Function


    '-------------------------------------------------------------------
    'トランザクションをコミットする。
    '-------------------------------------------------------------------
    Protected Function CommitTransactionCore() As Integer

        If TransactionActive = False Then Return 0
        Dim rtn As Integer
        Try
            ' Transaction stays referenced after the commit; the next StartTransaction replaces it
            ' and sets the new one on WriteCommand.
            Transaction.Commit()
            ' Cleared only after a successful commit; if Commit throws, the flag stays True and a
            ' later call tries the same transaction again.
            TransactionActive = False
            rtn = 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav012._CommitTransaction" & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode
        End Try
        Return rtn

    End Function
    '-------------------------------------------------------------------
    'トランザクションをロールバックする。
    '-------------------------------------------------------------------
    Protected Function RollbackTransactionCore() As Integer

        If TransactionActive = False Then Return 0
        Dim rtn As Integer
        Try
            ' As with commit, a failed Rollback leaves TransactionActive True.
            Transaction.Rollback()
            TransactionActive = False
            rtn = 1
        Catch ex As Exception
            MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav012._RollbackTransaction" & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode
        End Try
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' 構造体のクリア
    '-------------------------------------------------------------------
    Protected Sub ClearRecordFields(ByRef pRecord As StoredRecord)
        ' Strings get empty text and numbers 0, the same values FillRecord stores for database
        ' NULLs, so a cleared record and a row of NULLs compare equal in Update.
        pRecord.SName = ""
        pRecord.PCode = ""
        pRecord.FullFileName = ""
        pRecord.SendDate = ""
        pRecord.WkDevStr = ""
        pRecord.Results = ""
        pRecord.WkDev = 0
        pRecord.Status = 0
        pRecord.TimeRequired = 0
        pRecord.FileName = ""
        pRecord.FileUpdate = ""
        pRecord.FileSize = 0
        pRecord.SendSize = 0
        pRecord.Lot = ""
        pRecord.CallProgram = ""
        pRecord.CName = ""
        pRecord.ErrMsg = ""
        pRecord.RefUpdate = ""
        pRecord.RefWebDate = ""
        pRecord.Yo01 = ""
        pRecord.Yo02 = ""
        pRecord.Yo03 = ""
        pRecord.Yo04 = ""
        pRecord.Yo05 = ""
        pRecord.Yo06 = ""
        pRecord.Yo07 = ""

    End Sub

    '-------------------------------------------------------------------
    ' 構造体の全項目コピー
    '-------------------------------------------------------------------
    Protected Sub CopyRecord(ByRef pSrcRec As StoredRecord, ByRef pResRec As StoredRecord)

        ' Copies each of the 26 fields. A field added to StoredRecord has to be added here too, as
        ' well as to ClearRecordFields, FillRecord, the comparison in Update and both difference
        ' builders, or it is silently skipped.
        pResRec.SName = pSrcRec.SName
        pResRec.PCode = pSrcRec.PCode
        pResRec.FullFileName = pSrcRec.FullFileName
        pResRec.SendDate = pSrcRec.SendDate
        pResRec.WkDevStr = pSrcRec.WkDevStr
        pResRec.Results = pSrcRec.Results
        pResRec.WkDev = pSrcRec.WkDev
        pResRec.Status = pSrcRec.Status
        pResRec.TimeRequired = pSrcRec.TimeRequired
        pResRec.FileName = pSrcRec.FileName
        pResRec.FileUpdate = pSrcRec.FileUpdate
        pResRec.FileSize = pSrcRec.FileSize
        pResRec.SendSize = pSrcRec.SendSize
        pResRec.Lot = pSrcRec.Lot
        pResRec.CallProgram = pSrcRec.CallProgram
        pResRec.CName = pSrcRec.CName
        pResRec.ErrMsg = pSrcRec.ErrMsg
        pResRec.RefUpdate = pSrcRec.RefUpdate
        pResRec.RefWebDate = pSrcRec.RefWebDate
        pResRec.Yo01 = pSrcRec.Yo01
        pResRec.Yo02 = pSrcRec.Yo02
        pResRec.Yo03 = pSrcRec.Yo03
        pResRec.Yo04 = pSrcRec.Yo04
        pResRec.Yo05 = pSrcRec.Yo05
        pResRec.Yo06 = pSrcRec.Yo06
        pResRec.Yo07 = pSrcRec.Yo07

    End Sub

    '-------------------------------------------------------------------
    'OdbcDataReader(prdrSrc)からデータを取得　構造体へセットする
    '-------------------------------------------------------------------
    Protected Sub FillRecord(ByRef prdrSrc As OdbcDataReader, ByRef pResRec As StoredRecord)

        'フィールドのクリア
        ClearRecordFields(pResRec)

        ' Old-style error handling covers all the reads below; the handler decides whether to
        ' continue with the next statement or stop.
        On Error GoTo ErrSetData

        'RSデータの取得
        If IsDBNull(prdrSrc.Item("s_name")) = True Then
            ' A NULL becomes an empty string, or 0 for the numeric columns below: the same values
            ' ClearRecordFields uses.
            pResRec.SName = ""
        Else
            ' Item returns an Object, and the assignment converts it to the field's type at run
            ' time; for example, a numeric column value read into a string field becomes its text.
            pResRec.SName = prdrSrc.Item("s_name")
        End If

        If IsDBNull(prdrSrc.Item("p_code")) = True Then
            pResRec.PCode = ""
        Else
            pResRec.PCode = prdrSrc.Item("p_code")
        End If

        If IsDBNull(prdrSrc.Item("fullfname")) = True Then
            pResRec.FullFileName = ""
        Else
            pResRec.FullFileName = prdrSrc.Item("fullfname")
        End If

        If IsDBNull(prdrSrc.Item("send_date")) = True Then
            pResRec.SendDate = ""
        Else
            pResRec.SendDate = prdrSrc.Item("send_date")
        End If

        If IsDBNull(prdrSrc.Item("wkdevstr")) = True Then
            pResRec.WkDevStr = ""
        Else
            pResRec.WkDevStr = prdrSrc.Item("wkdevstr")
        End If

        If IsDBNull(prdrSrc.Item("results")) = True Then
            pResRec.Results = ""
        Else
            pResRec.Results = prdrSrc.Item("results")
        End If

        ' Numeric values convert to Integer or Decimal. A value outside the Integer range raises
        ' an overflow error, which is not resumed: a message box appears and the fields after it
        ' stay cleared.
        If IsDBNull(prdrSrc.Item("wkdev")) = True Then
            pResRec.WkDev = 0
        Else
            pResRec.WkDev = prdrSrc.Item("wkdev")
        End If

        If IsDBNull(prdrSrc.Item("status")) = True Then
            pResRec.Status = 0
        Else
            pResRec.Status = prdrSrc.Item("status")
        End If

        If IsDBNull(prdrSrc.Item("time_required")) = True Then
            pResRec.TimeRequired = 0
        Else
            pResRec.TimeRequired = prdrSrc.Item("time_required")
        End If

        If IsDBNull(prdrSrc.Item("filename")) = True Then
            pResRec.FileName = ""
        Else
            pResRec.FileName = prdrSrc.Item("filename")
        End If

        If IsDBNull(prdrSrc.Item("fupdate")) = True Then
            pResRec.FileUpdate = ""
        Else
            pResRec.FileUpdate = prdrSrc.Item("fupdate")
        End If

        If IsDBNull(prdrSrc.Item("fsize")) = True Then
            pResRec.FileSize = 0
        Else
            pResRec.FileSize = prdrSrc.Item("fsize")
        End If

        If IsDBNull(prdrSrc.Item("sendsize")) = True Then
            pResRec.SendSize = 0
        Else
            pResRec.SendSize = prdrSrc.Item("sendsize")
        End If

        If IsDBNull(prdrSrc.Item("lot")) = True Then
            pResRec.Lot = ""
        Else
            pResRec.Lot = prdrSrc.Item("lot")
        End If

        If IsDBNull(prdrSrc.Item("call_program")) = True Then
            pResRec.CallProgram = ""
        Else
            pResRec.CallProgram = prdrSrc.Item("call_program")
        End If

        If IsDBNull(prdrSrc.Item("cname")) = True Then
            pResRec.CName = ""
        Else
            pResRec.CName = prdrSrc.Item("cname")
        End If

        If IsDBNull(prdrSrc.Item("err_msg")) = True Then
            pResRec.ErrMsg = ""
        Else
            pResRec.ErrMsg = prdrSrc.Item("err_msg")
        End If

        If IsDBNull(prdrSrc.Item("refupdate")) = True Then
            pResRec.RefUpdate = ""
        Else
            pResRec.RefUpdate = prdrSrc.Item("refupdate")
        End If

        If IsDBNull(prdrSrc.Item("refwebdate")) = True Then
            pResRec.RefWebDate = ""
        Else
            pResRec.RefWebDate = prdrSrc.Item("refwebdate")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo01")) = True Then
            pResRec.Yo01 = ""
        Else
            pResRec.Yo01 = prdrSrc.Item("dav012_yo01")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo02")) = True Then
            pResRec.Yo02 = ""
        Else
            pResRec.Yo02 = prdrSrc.Item("dav012_yo02")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo03")) = True Then
            pResRec.Yo03 = ""
        Else
            pResRec.Yo03 = prdrSrc.Item("dav012_yo03")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo04")) = True Then
            pResRec.Yo04 = ""
        Else
            pResRec.Yo04 = prdrSrc.Item("dav012_yo04")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo05")) = True Then
            pResRec.Yo05 = ""
        Else
            pResRec.Yo05 = prdrSrc.Item("dav012_yo05")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo06")) = True Then
            pResRec.Yo06 = ""
        Else
            pResRec.Yo06 = prdrSrc.Item("dav012_yo06")
        End If

        If IsDBNull(prdrSrc.Item("dav012_yo07")) = True Then
            pResRec.Yo07 = ""
        Else
            pResRec.Yo07 = prdrSrc.Item("dav012_yo07")
        End If

        Exit Sub

        'エラートラップ
ErrSetData:
        ' Error 9 is what a missing column name raises, because Item throws
        ' IndexOutOfRangeException, so a select that omits columns still fills the ones it has and
        ' leaves the rest cleared.
        If Err.Number = 9 Then
            Resume Next
        End If

        ' Any other error ends the fill here after a message; fields not yet reached keep their
        ' cleared values.
        MsgBox("構造体セットエラー on ClsODBC_dav012._SetData エラー番号=" & Err.Number & "：" & Err.ToString)

    End Sub

    '-------------------------------------------------------------------
    ' SQLの実行結果を構造体配列に読み込む  Rtn:件数、失敗時はErrorGenericCode
    '-------------------------------------------------------------------
    Protected Function FillRecordArray(ByVal pSQL As String, ByRef prarrby() As StoredRecord, Optional ByRef prtErr As String = Nothing) As Integer
        Dim rtn As Integer
        Dim j As Integer = 0
        ' Starts with one element; it is replaced by an empty array when there are no rows or an
        ' error occurs, and grown to j + 1 elements as each row is read.
        ReDim prarrby(0)

        If Not (prtErr Is Nothing) Then
            prtErr = ""
        End If

        Dim reader As OdbcDataReader = Nothing
        Try
            ' Runs on WriteCommand, so it sees the active transaction, and the command cannot run
            ' another statement until this reader is closed.
            PrepareWriteCommand(pSQL, Nothing)          'Ver30500  20111106
            reader = WriteCommand.ExecuteReader()

            'データがない
            If reader.HasRows = False Then
                ' ReDim to -1 gives a zero-length array, so callers get Length 0 rather than
                ' Nothing.
                ReDim prarrby(-1)
                reader.Close()
                Return 0      'データがない
            End If
            '読み込んだ分の配列を生成する
            j = 0
            ' Rows are appended in the order the statement returns them; j counts them and becomes
            ' the return value, so three rows fill elements 0 to 2 and return 3.
            While reader.Read
                ReDim Preserve prarrby(j)
                FillRecord(reader, prarrby(j))
                j = j + 1
            End While
            reader.Close()

            rtn = j

        Catch ex As Exception
            ' The reader is closed before any message, so WriteCommand can run the next statement.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If Not (prtErr Is Nothing) Then
                prtErr = "データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav012._GetArrSQL" & vbCrLf & pSQL & vbCrLf & ex.ToString
            Else
                MsgBox("データを構造体配列に読み込むのに失敗しました。 on ClsODBC_dav012._GetArrSQL" & vbCrLf & pSQL & vbCrLf & ex.ToString)
            End If
            ReDim prarrby(-1)
            rtn = ErrorGenericCode      'データを構造体配列に読み込むのに失敗
        End Try

        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' キー指定によるデータの存在チェック  Rtn:件数、None=0
    '-------------------------------------------------------------------
    Protected Function CountByKey(ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String) As Integer

        Dim rtn As Integer
        Dim sqlmsg As String = ""
        Dim dbrtn As Integer = 0

        Dim values As New List(Of Object)
        sqlmsg = "select count(*) from " & TableName & " "
        sqlmsg = sqlmsg & KeyWhere(p_s_name, p_p_code, p_fullfname, p_send_date, values)
        sqlmsg = sqlmsg & ";"

        Try
            PrepareWriteCommand(sqlmsg, values)         'Ver30500  20111106
            ' The count(*) result is converted with CInt; any value below 1 is returned as 0.
            dbrtn = CInt(WriteCommand.ExecuteScalar())
            If dbrtn < 1 Then Return 0
            rtn = dbrtn

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav012._IsExist" & vbCrLf & sqlmsg & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode      'データの存在確認に失敗しました。
        End Try

        Return rtn

    End Function
    '-------------------------------------------------------------------
    ' 呼び出し元で作成したSQLでcountを実施  Rtn:件数、None=0
    '-------------------------------------------------------------------
    Protected Function ExecuteExistSql(ByVal pSql As String) As Integer

        Dim rtn As Integer
        Dim retcount As Integer = 0

        Try
            PrepareWriteCommand(pSql, Nothing)         'Ver30500  20111106
            ' ExecuteScalar returns Nothing when the statement yields no row, and CInt(Nothing) is
            ' 0. A NULL first column makes CInt throw, and the method then returns
            ' ErrorGenericCode.
            retcount = CInt(WriteCommand.ExecuteScalar())              'Ver30500  20111106
            If retcount < 1 Then Return 0
            rtn = retcount

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav012._IsExistSQL" & vbCrLf & pSql & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode      'データの存在確認に失敗しました。
        End Try

        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' 構造体のキーによるデータの存在チェック  Rtn:存在=1、None=0
    '-------------------------------------------------------------------
    Protected Function CountByRecord(ByRef pValue As StoredRecord) As Integer
        Dim rtn As Integer
        Dim sqlmsg As String = ""
        Dim retErr As Integer = 0

        Dim values As New List(Of Object)
        sqlmsg = ""
        sqlmsg = sqlmsg & "select count(*)  from " & TableName & " "
        sqlmsg = sqlmsg & KeyWhere(pValue.SName, pValue.PCode, pValue.FullFileName, pValue.SendDate, values)
        sqlmsg = sqlmsg & ";"

        Try
            PrepareWriteCommand(sqlmsg, values)         'Ver30500  20111106
            retErr = CInt(WriteCommand.ExecuteScalar())
            If retErr < 1 Then Return 0
            ' Any count of 1 or more is reported as 1, the value that UpsertRecord and
            ' UpsertChanges switch on.
            rtn = 1

        Catch ex As Exception
            MsgBox("データの存在確認に失敗しました on ClsODBC_dav012._IsExist" & vbCrLf & sqlmsg & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode      'データの存在確認に失敗しました。
        End Try

        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' 作業用構造体(Current)のキーによるデータの存在チェック  Rtn:存在=1、None=0
    '-------------------------------------------------------------------
    Protected Function CountCurrent() As Integer

        Return CountByRecord(Current)

    End Function


    '-------------------------------------------------------------------
    ' INSERT文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteInsert(ByRef pValue As StoredRecord) As Integer
        Dim rtn As Integer
        Dim sqlmsg As String = ""
        rtn = 0
        Dim rtnstr As String = ""

        Dim values As New List(Of Object)
        sqlmsg = ""
        ' The column list repeats ColumnList's order. The values part is laid out as 6 markers, 3
        ' integer literals, 2 markers, 2 decimal literals and 13 markers: 21 markers for the 21
        ' values added below.
        sqlmsg = sqlmsg & "Insert Into " & TableName & " (s_name,p_code,fullfname,send_date,wkdevstr,results,wkdev,status,time_required,filename,fupdate,fsize,sendsize,lot,call_program,cname,err_msg,refupdate,refwebdate,dav012_yo01,dav012_yo02,dav012_yo03,dav012_yo04,dav012_yo05,dav012_yo06,dav012_yo07) Values ("
        sqlmsg = sqlmsg & "?,?,?,?,?,?,"
        ' The numeric fields are written as literals, not parameters, so they take no place in the
        ' values list.
        sqlmsg = sqlmsg & pValue.WkDev & ","
        sqlmsg = sqlmsg & pValue.Status & ","
        sqlmsg = sqlmsg & pValue.TimeRequired & ","
        sqlmsg = sqlmsg & "?,?,"
        sqlmsg = sqlmsg & pValue.FileSize & ","
        sqlmsg = sqlmsg & pValue.SendSize & ","
        sqlmsg = sqlmsg & "?,?,?,?,?,?,?,?,?,?,?,?,?"
        sqlmsg = sqlmsg & ");"

        ' Each string is cut by FitValue to its column width, 50 for s_name here, before binding;
        ' the same widths as in KeyWhere keep the stored key findable.
        values.Add(FitValue(pValue.SName, 50))
        values.Add(FitValue(pValue.PCode, 20))
        values.Add(FitValue(pValue.FullFileName, 255))
        values.Add(FitValue(pValue.SendDate, 15))
        values.Add(FitValue(pValue.WkDevStr, 5))
        values.Add(FitValue(pValue.Results, 5))
        values.Add(FitValue(pValue.FileName, 255))
        values.Add(FitValue(pValue.FileUpdate, 15))
        values.Add(FitValue(pValue.Lot, 15))
        values.Add(FitValue(pValue.CallProgram, 40))
        values.Add(FitValue(pValue.CName, 50))
        values.Add(FitValue(pValue.ErrMsg, 5000))
        values.Add(FitValue(pValue.RefUpdate, 20))
        values.Add(FitValue(pValue.RefWebDate, 20))
        values.Add(FitValue(pValue.Yo01, 50))
        values.Add(FitValue(pValue.Yo02, 100))
        values.Add(FitValue(pValue.Yo03, 100))
        values.Add(FitValue(pValue.Yo04, 255))
        values.Add(FitValue(pValue.Yo05, 255))
        values.Add(FitValue(pValue.Yo06, 5000))
        values.Add(FitValue(pValue.Yo07, 5000))

        ' Runs on WriteCommand, so inside an active transaction the row becomes visible to others
        ' only on commit.
        rtn = ExecuteNonQueryParams(sqlmsg, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            '操作エラー
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        '挿入の場合のフラグ
        RecordLoaded = False
        ' Returns 1 on success whatever the driver's count; InsertRecord and SaveChanges rely on a
        ' positive value to update Saved.
        Return 1

    End Function


    '-------------------------------------------------------------------
    ' 構造体の全項目でUPDATE文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteUpdate(ByRef pRecord As StoredRecord) As Integer
        Dim rtn As Integer
        Dim sqlrec As String = ""
        rtn = 0
        Dim rtnstr As String = ""

        Dim values As New List(Of Object)
        sqlrec = ""
        ' Sets all 26 columns. The key columns get pRecord's own values, and the where clause
        ' finds the row by those same values, so this never changes a key.
        sqlrec = sqlrec & "Update " & TableName & " Set "
        sqlrec = sqlrec & "s_name= ?,"
        sqlrec = sqlrec & "p_code= ?,"
        sqlrec = sqlrec & "fullfname= ?,"
        sqlrec = sqlrec & "send_date= ?,"
        sqlrec = sqlrec & "wkdevstr= ?,"
        sqlrec = sqlrec & "results= ?,"
        sqlrec = sqlrec & "wkdev= " & pRecord.WkDev & ","
        sqlrec = sqlrec & "status= " & pRecord.Status & ","
        sqlrec = sqlrec & "time_required= " & pRecord.TimeRequired & ","
        sqlrec = sqlrec & "filename= ?,"
        sqlrec = sqlrec & "fupdate= ?,"
        sqlrec = sqlrec & "fsize= " & pRecord.FileSize & ","
        sqlrec = sqlrec & "sendsize= " & pRecord.SendSize & ","
        sqlrec = sqlrec & "lot= ?,"
        sqlrec = sqlrec & "call_program= ?,"
        sqlrec = sqlrec & "cname= ?,"
        sqlrec = sqlrec & "err_msg= ?,"
        sqlrec = sqlrec & "refupdate= ?,"
        sqlrec = sqlrec & "refwebdate= ?,"
        sqlrec = sqlrec & "dav012_yo01= ?,"
        sqlrec = sqlrec & "dav012_yo02= ?,"
        sqlrec = sqlrec & "dav012_yo03= ?,"
        sqlrec = sqlrec & "dav012_yo04= ?,"
        sqlrec = sqlrec & "dav012_yo05= ?,"
        sqlrec = sqlrec & "dav012_yo06= ?,"
        sqlrec = sqlrec & "dav012_yo07= ?"
        ' 21 values for the 21 SET markers; KeyWhere then adds 4 more for the where clause, 25 in
        ' all.
        values.Add(FitValue(pRecord.SName, 50))
        values.Add(FitValue(pRecord.PCode, 20))
        values.Add(FitValue(pRecord.FullFileName, 255))
        values.Add(FitValue(pRecord.SendDate, 15))
        values.Add(FitValue(pRecord.WkDevStr, 5))
        values.Add(FitValue(pRecord.Results, 5))
        values.Add(FitValue(pRecord.FileName, 255))
        values.Add(FitValue(pRecord.FileUpdate, 15))
        values.Add(FitValue(pRecord.Lot, 15))
        values.Add(FitValue(pRecord.CallProgram, 40))
        values.Add(FitValue(pRecord.CName, 50))
        values.Add(FitValue(pRecord.ErrMsg, 5000))
        values.Add(FitValue(pRecord.RefUpdate, 20))
        values.Add(FitValue(pRecord.RefWebDate, 20))
        values.Add(FitValue(pRecord.Yo01, 50))
        values.Add(FitValue(pRecord.Yo02, 100))
        values.Add(FitValue(pRecord.Yo03, 100))
        values.Add(FitValue(pRecord.Yo04, 255))
        values.Add(FitValue(pRecord.Yo05, 255))
        values.Add(FitValue(pRecord.Yo06, 5000))
        values.Add(FitValue(pRecord.Yo07, 5000))
        sqlrec = sqlrec & KeyWhere(pRecord.SName, pRecord.PCode, pRecord.FullFileName, pRecord.SendDate, values)
        sqlrec = sqlrec & ";"

        rtn = ExecuteNonQueryParams(sqlrec, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        RecordLoaded = False              'Ver30500  20111106
        ' Returns the number of affected rows: 1 when the key exists and 0 when it does not, in
        ' which case nothing is inserted.
        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' 基準構造体との差分項目でUPDATE文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteChangedUpdate(ByRef pRecord As StoredRecord, ByRef pBaseRecord As StoredRecord) As Integer
        Dim sqlrec As String
        Dim rtn As Integer
        Dim sqlhead As String = "Update " & TableName & " Set "
        sqlrec = ""
        rtn = 0
        Dim rtnstr As String = ""

        ' This check also covers callers other than UpdateChanges, such as UpsertChanges when
        ' SaveChanges runs.
        If pBaseRecord.SName Is Nothing Then
            MessageBox.Show("アップデート前に、データをゲットして下さい。 on dav012._UpdateSQL", "",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return ErrorNotReadCode
        End If

        Dim values As New List(Of Object)
        sqlrec = ""
        ' Builds the same column-by-column comparison as BuildUpdateSql, but against pBaseRecord
        ' instead of Loaded.
        If pRecord.SName <> pBaseRecord.SName Then AppendSet(sqlrec, "s_name", FitValue(pRecord.SName, 50), values)
        If pRecord.PCode <> pBaseRecord.PCode Then AppendSet(sqlrec, "p_code", FitValue(pRecord.PCode, 20), values)
        If pRecord.FullFileName <> pBaseRecord.FullFileName Then AppendSet(sqlrec, "fullfname", FitValue(pRecord.FullFileName, 255), values)
        If pRecord.SendDate <> pBaseRecord.SendDate Then AppendSet(sqlrec, "send_date", FitValue(pRecord.SendDate, 15), values)
        If pRecord.WkDevStr <> pBaseRecord.WkDevStr Then AppendSet(sqlrec, "wkdevstr", FitValue(pRecord.WkDevStr, 5), values)
        If pRecord.Results <> pBaseRecord.Results Then AppendSet(sqlrec, "results", FitValue(pRecord.Results, 5), values)
        If pRecord.WkDev <> pBaseRecord.WkDev Then sqlrec = sqlrec & "wkdev= " & pRecord.WkDev & ","
        If pRecord.Status <> pBaseRecord.Status Then sqlrec = sqlrec & "status= " & pRecord.Status & ","
        If pRecord.TimeRequired <> pBaseRecord.TimeRequired Then sqlrec = sqlrec & "time_required= " & pRecord.TimeRequired & ","
        If pRecord.FileName <> pBaseRecord.FileName Then AppendSet(sqlrec, "filename", FitValue(pRecord.FileName, 255), values)
        If pRecord.FileUpdate <> pBaseRecord.FileUpdate Then AppendSet(sqlrec, "fupdate", FitValue(pRecord.FileUpdate, 15), values)
        If pRecord.FileSize <> pBaseRecord.FileSize Then sqlrec = sqlrec & "fsize= " & pRecord.FileSize & ","
        If pRecord.SendSize <> pBaseRecord.SendSize Then sqlrec = sqlrec & "sendsize= " & pRecord.SendSize & ","
        If pRecord.Lot <> pBaseRecord.Lot Then AppendSet(sqlrec, "lot", FitValue(pRecord.Lot, 15), values)
        If pRecord.CallProgram <> pBaseRecord.CallProgram Then AppendSet(sqlrec, "call_program", FitValue(pRecord.CallProgram, 40), values)
        If pRecord.CName <> pBaseRecord.CName Then AppendSet(sqlrec, "cname", FitValue(pRecord.CName, 50), values)
        If pRecord.ErrMsg <> pBaseRecord.ErrMsg Then AppendSet(sqlrec, "err_msg", FitValue(pRecord.ErrMsg, 5000), values)
        If pRecord.RefUpdate <> pBaseRecord.RefUpdate Then AppendSet(sqlrec, "refupdate", FitValue(pRecord.RefUpdate, 20), values)
        If pRecord.RefWebDate <> pBaseRecord.RefWebDate Then AppendSet(sqlrec, "refwebdate", FitValue(pRecord.RefWebDate, 20), values)
        If pRecord.Yo01 <> pBaseRecord.Yo01 Then AppendSet(sqlrec, "dav012_yo01", FitValue(pRecord.Yo01, 50), values)
        If pRecord.Yo02 <> pBaseRecord.Yo02 Then AppendSet(sqlrec, "dav012_yo02", FitValue(pRecord.Yo02, 100), values)
        If pRecord.Yo03 <> pBaseRecord.Yo03 Then AppendSet(sqlrec, "dav012_yo03", FitValue(pRecord.Yo03, 100), values)
        If pRecord.Yo04 <> pBaseRecord.Yo04 Then AppendSet(sqlrec, "dav012_yo04", FitValue(pRecord.Yo04, 255), values)
        If pRecord.Yo05 <> pBaseRecord.Yo05 Then AppendSet(sqlrec, "dav012_yo05", FitValue(pRecord.Yo05, 255), values)
        If pRecord.Yo06 <> pBaseRecord.Yo06 Then AppendSet(sqlrec, "dav012_yo06", FitValue(pRecord.Yo06, 5000), values)
        If pRecord.Yo07 <> pBaseRecord.Yo07 Then AppendSet(sqlrec, "dav012_yo07", FitValue(pRecord.Yo07, 5000), values)

        ' The text built by AppendSet and the literal branches passes through SqlText.RemoveSuffix
        ' with a comma; when no field differs the text is empty and no statement is sent.
        sqlrec = SqlText.RemoveSuffix(sqlrec, ",")
        If sqlrec = "" Then Return 0   '書き込み項目がなかった場合のリターン

        sqlrec = sqlhead & sqlrec
        ' The key comes from the baseline, so a row read under one key can be rewritten under a
        ' new key held in pRecord.
        sqlrec = sqlrec & KeyWhere(pBaseRecord.SName, pBaseRecord.PCode, pBaseRecord.FullFileName, pBaseRecord.SendDate, values)
        sqlrec = sqlrec & ";"

        rtn = ExecuteNonQueryParams(sqlrec, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        RecordLoaded = False
        ' This also clears RecordLoaded, so a row from an open ReadNext loop has to be read again
        ' before Update or Delete.
        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' 作業用構造体(Current)の全項目でUPDATE文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteUpdateCurrent() As Integer
        Return ExecuteUpdate(Current)

    End Function


    '-------------------------------------------------------------------
    ' 存在しなければ追加(Insert)、存在すれば全項目更新(Update)
    '-------------------------------------------------------------------
    Protected Function UpsertRecord(ByRef pValue As StoredRecord) As Integer
        Dim rtn As Integer = 0
        ' There are three outcomes: 0 inserts every field, 1 rewrites every field through
        ' ExecuteUpdate, and a negative code from the existence check is passed through unchanged.
        rtn = CountByRecord(pValue)
        Select Case rtn
            Case 0  '存在しない
                Return ExecuteInsert(pValue)
            Case 1  '存在する
                Return ExecuteUpdate(pValue)
            Case Else    'エラー
                Return rtn
        End Select

    End Function

    '-------------------------------------------------------------------
    ' 存在しなければ追加(Insert)、存在すれば差分項目を更新(Update)
    '-------------------------------------------------------------------
    Protected Function UpsertChanges(ByRef pValue As StoredRecord, ByRef pBaseValue As StoredRecord) As Integer
        Dim rtn As Integer = 0
        ' Existence uses pValue's key while the update uses pBaseValue's key; the two agree when
        ' the caller edits a record that was read under the same key.
        rtn = CountByRecord(pValue)
        Select Case rtn
            Case 0  '存在しない
                Return ExecuteInsert(pValue)
            Case 1  '存在する
                Return ExecuteChangedUpdate(pValue, pBaseValue)
            Case Else    'エラー
                Return rtn
        End Select

    End Function


    '-------------------------------------------------------------------
    ' 構造体のキーで削除文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteDelete(ByRef pValue As StoredRecord) As Integer

        Dim rtn As Integer
        Dim sqlmsg As String = ""
        rtn = 0
        Dim rtnstr As String = ""

        Dim values As New List(Of Object)
        sqlmsg = ""
        sqlmsg = sqlmsg & "Delete from " & TableName & " "
        ' The key comes from the record passed in, not from Loaded or Saved.
        sqlmsg = sqlmsg & KeyWhere(pValue.SName, pValue.PCode, pValue.FullFileName, pValue.SendDate, values)
        sqlmsg = sqlmsg & ";"

        rtn = ExecuteNonQueryParams(sqlmsg, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        RecordLoaded = False
        ' Returns the number of rows removed, 0 when the key was not present; RecordLoaded is
        ' cleared on every successful run.
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' キー指定で削除文を作成、実行
    '-------------------------------------------------------------------
    Protected Function ExecuteDeleteKey(ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String) As Integer

        Dim rtn As Integer
        Dim sqlmsg As String = ""
        rtn = 0
        Dim rtnstr As String = ""

        Dim values As New List(Of Object)
        sqlmsg = ""
        sqlmsg = sqlmsg & "Delete from " & TableName & " "
        sqlmsg = sqlmsg & KeyWhere(p_s_name, p_p_code, p_fullfname, p_send_date, values)
        sqlmsg = sqlmsg & ";"

        rtn = ExecuteNonQueryParams(sqlmsg, values, rtnstr)
        '********************************************************
        'リターン判断
        If rtn < 0 Then
            MsgBox(rtnstr)
            Return rtn      '操作失敗
        End If
        '********************************************************
        RecordLoaded = False
        Return rtn

    End Function

    '-------------------------------------------------------------------
    ' キー指定で項目の値を取得する　失敗時はNothing
    '-------------------------------------------------------------------
    Protected Function ScalarByKey(ByVal pField As String, ByVal p_s_name As String, ByVal p_p_code As String, ByVal p_fullfname As String, ByVal p_send_date As String, Optional ByRef prstrErr As String = Nothing) As Object
        ' prstrErr is cleared only when the caller passed one; Nothing means errors are reported
        ' in a dialog.
        If prstrErr Is Nothing = False Then
            prstrErr = ""
        End If

        Dim rtn As Object
        Dim sqlmsg As String
        Dim value As Object

        Dim values As New List(Of Object)
        sqlmsg = "select " & pField & " from " & TableName & " "
        sqlmsg = sqlmsg & KeyWhere(p_s_name, p_p_code, p_fullfname, p_send_date, values)

        Try
            PrepareWriteCommand(sqlmsg, values)
            ' ExecuteScalar returns the first column of the first row, Nothing when no row
            ' matches, and DBNull when the column is NULL.
            value = WriteCommand.ExecuteScalar()
            rtn = value
        Catch ex As Exception
            If prstrErr Is Nothing = False Then
                prstrErr = "GetValue の実行に失敗しました。 on ClsODBC_dav012._GetValue" & vbCrLf & sqlmsg & vbCrLf & ex.ToString
            Else
                MsgBox("GetValue の実行に失敗しました。 on ClsODBC_dav012._GetValue" & vbCrLf & sqlmsg & vbCrLf & ex.ToString)
            End If
            ' A failure also yields Nothing, so without prstrErr a failed query cannot be told
            ' apart from a missing row.
            rtn = Nothing
        End Try
        Return rtn
    End Function

    '-------------------------------------------------------------------
    ' 任意のSQLを実行して値を取得する　失敗時はNothing
    '-------------------------------------------------------------------
    Protected Function ExecuteScalarSql(ByVal pSql As String, Optional ByRef prstrErr As String = Nothing) As Object
        If prstrErr Is Nothing = False Then
            prstrErr = ""
        End If

        Dim rtn As Object
        Try
            PrepareWriteCommand(pSql, Nothing)
            ' Same result rules as ScalarByKey, for a whole statement from the caller with no
            ' bound parameters.
            Dim value As Object = WriteCommand.ExecuteScalar()
            rtn = value
        Catch ex As Exception
            If prstrErr Is Nothing = False Then
                prstrErr = "GetValueSQL の実行に失敗しました。 on ClsODBC_dav012._GetValueSQL" & vbCrLf & pSql & vbCrLf & ex.ToString
            Else
                MsgBox("GetValueSQL の実行に失敗しました。 on ClsODBC_dav012._GetValueSQL" & vbCrLf & pSql & vbCrLf & ex.ToString)
            End If
            rtn = Nothing
        End Try
        Return rtn
    End Function


    '-------------------------------------------------------------------
    'SQLの実行  Rtn:処理行数、失敗時はErrorGenericCode（メッセージはprstrErrに返す）
    '-------------------------------------------------------------------
    Protected Function ExecuteNonQuerySql(ByVal pSql As String, ByRef prstrErr As String) As Integer
        ' Plain-text form with no parameters, so any values must already be in pSql.
        Return ExecuteNonQueryParams(pSql, Nothing, prstrErr)
    End Function

    '-------------------------------------------------------------------
    'パラメータ付きSQLの実行  Rtn:処理行数、失敗時はErrorGenericCode（メッセージはprstrErrに返す）
    '-------------------------------------------------------------------
    Private Function ExecuteNonQueryParams(ByVal pSql As String, ByVal pValues As List(Of Object), ByRef prstrErr As String) As Integer
        Dim rtn As Integer
        Dim rtntmp As Integer = 0
        ' Cleared on entry, so after the call it holds text exactly when ErrorGenericCode is
        ' returned.
        prstrErr = ""

        Try
            PrepareWriteCommand(pSql, pValues)         'Ver30500  20111106
            ' ExecuteNonQuery returns the number of rows changed; statements that do not change
            ' rows, such as DDL, commonly return -1.
            rtntmp = WriteCommand.ExecuteNonQuery
            '-8～-1の戻り値は0にする
            If rtntmp >= -8 And rtntmp < 0 Then rtntmp = 0
            ' Callers treat any negative result as failure. Mapping -8 to -1 to 0 means, for
            ' example, that the -1 from a CREATE TABLE becomes 0 and ExecuteCreateTable reports
            ' success.
            rtn = rtntmp
        Catch ex As Exception
            prstrErr = "SQLの実行に失敗しました。 on _SQLExe" & vbCrLf & pSql & vbCrLf & ex.ToString
            rtn = ErrorGenericCode       'SQL実行失敗
        End Try

        Return rtn

    End Function

    '------------------------------------------------------------------
    ' SQLの実行結果の先頭行を構造体に読み込む（Savedにもセットする）
    '-------------------------------------------------------------------
    Protected Function ReadRecordSql(ByVal pSQL As String, ByRef pRecord As StoredRecord) As Integer
        Return ReadRecordParams(pSQL, Nothing, pRecord)
    End Function

    '------------------------------------------------------------------
    ' パラメータ付きSQLの実行結果の先頭行を構造体に読み込む（Savedにもセットする）
    '-------------------------------------------------------------------
    Private Function ReadRecordParams(ByVal pSQL As String, ByVal pValues As List(Of Object), ByRef pRecord As StoredRecord) As Integer
        Dim rtn As Integer

        Dim drr As OdbcDataReader = Nothing
        Try
            ' Runs on WriteCommand, not the streaming reader, so an open OpenReader loop and its
            ' Current and Loaded are left untouched.
            PrepareWriteCommand(pSQL, pValues)             'ver30500  20111107

            drr = WriteCommand.ExecuteReader()
            'データがない
            If drr.HasRows = False Then
                drr.Close()
                ' No row: 0 is returned, and pRecord and Saved keep their earlier values.
                Return 0
            End If

            If drr.Read Then
                FillRecord(drr, pRecord)
                '読込データを保存用構造体にもセットする
                CopyRecord(pRecord, Saved)
            Else
                ' Clears both records if the first Read fails after HasRows reported rows; 1 is
                ' still returned in that case.
                ClearRecordFields(pRecord)
                ClearRecordFields(Saved)
            End If

            '読込用クローズ
            drr.Close()
            rtn = 1

        Catch ex As Exception
            If drr IsNot Nothing AndAlso Not drr.IsClosed Then drr.Close()
            MsgBox("_GetDataSQL の実行に失敗しました。 on ClsODBC_dav012._GetDataSQL" & vbCrLf & pSQL & vbCrLf & ex.ToString)
            rtn = ErrorGenericCode      '_GetDataSQL の実行失敗
        End Try

        Return rtn

    End Function


    '-------------------------------------------------------------------
    ' データ全項目をカンマで連結して返す
    '-------------------------------------------------------------------
    Protected Function FormatCsvRow(ByRef pvar As StoredRecord) As String

        Dim rtn As String = ""
        Dim strDelimiter As String
        Dim strSharp As String = ""
        strDelimiter = ""

        '数値の囲い文字
        If QuoteMode = 3 Then
            ' Numbers get double quotes only in mode 3.
            strDelimiter = DoubleQuote
        Else
            strDelimiter = ""
        End If

        '文字列の囲い文字
        If QuoteMode = 0 Then
            strSharp = ""
        Else
            ' Strings get double quotes in every non-zero mode.
            strSharp = DoubleQuote
        End If

        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.SName, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.PCode, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.FullFileName, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.SendDate, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.WkDevStr, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Results, TextFormatMode) & strSharp & ","
        ' Str puts a space before a non-negative number and a minus sign before a negative one, so
        ' a Status of 5 is written as " 5".
        rtn = rtn & strDelimiter & Str(pvar.WkDev) & strDelimiter & ","
        rtn = rtn & strDelimiter & Str(pvar.Status) & strDelimiter & ","
        rtn = rtn & strDelimiter & Str(pvar.TimeRequired) & strDelimiter & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.FileName, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.FileUpdate, TextFormatMode) & strSharp & ","
        rtn = rtn & strDelimiter & Str(pvar.FileSize) & strDelimiter & ","
        rtn = rtn & strDelimiter & Str(pvar.SendSize) & strDelimiter & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Lot, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.CallProgram, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.CName, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.ErrMsg, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.RefUpdate, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.RefWebDate, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo01, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo02, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo03, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo04, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo05, TextFormatMode) & strSharp & ","
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo06, TextFormatMode) & strSharp & ","
        ' The last field has no trailing comma: 26 values separated by 25 commas.
        rtn = rtn & strSharp & SqlText.FormatOutputText(pvar.Yo07, TextFormatMode) & strSharp

        Return rtn
    End Function


    '-------------------------------------------------------------------
    ' テーブルを作成する  Rtn:""=正常、エラーメッセージ
    '-------------------------------------------------------------------
    Protected Function ExecuteCreateTable() As String

        Dim rtn As Integer
        Dim rtnstr As String = ""
        ' GetDbType reads the write connection's string: 1 selects the Access-style DDL, 2 the SQL
        ' Server DDL, and any other value returns a message without running SQL.
        If SqlText.GetDbType(WriteDbConnection.ConnectionString) = 1 Then
            rtn = ExecuteNonQuerySql(BuildAccessCreateSql(), rtnstr)
        ElseIf SqlText.GetDbType(WriteDbConnection.ConnectionString) = 2 Then
            rtn = ExecuteNonQuerySql(BuildSqlServerCreateSql(), rtnstr)
        Else
            Return "DB が、SQLServer でも Access でもない。"
        End If
        ' ExecuteNonQueryParams turns a DDL count of -1 into 0, so only a real failure reaches
        ' this return.
        If rtn < 0 Then Return rtnstr

        Return ""

    End Function

    '-------------------------------------------------------------------
    ' テーブルを削除する  Rtn:""=正常、エラーメッセージ
    '-------------------------------------------------------------------
    Protected Function ExecuteDropTable() As String
        Dim rtn As Integer
        Dim tmpStr As String
        Dim rtnstr As String = ""

        tmpStr = ""
        ' The statement uses the TableName current at call time.
        tmpStr = "DROP Table " & TableName & ";"

        rtn = ExecuteNonQuerySql(tmpStr, rtnstr)
        If rtn < 0 Then Return rtnstr

        Return ""

    End Function


    '-------------------------------------------------------------------
    ' テーブル作成 create(Access)
    '-------------------------------------------------------------------
    Protected Function BuildAccessCreateSql() As String
        Dim tmpStr As String = ""

        tmpStr = ""
        tmpStr = tmpStr & "CREATE TABLE " & TableName & " ("
        ' The widths equal the FitValue widths and the ColumnLimits constants; changing one of
        ' them means changing all three places.
        tmpStr = tmpStr & "    s_name          text(50)      Not Null,"
        tmpStr = tmpStr & "    p_code          text(20)      Not Null,"
        tmpStr = tmpStr & "    fullfname       text(255)     Not Null,"
        tmpStr = tmpStr & "    send_date       text(15)      Not Null,"
        tmpStr = tmpStr & "    wkdevstr        text(5)           Null,"
        tmpStr = tmpStr & "    results         text(5)           Null,"
        tmpStr = tmpStr & "    wkdev           long              Null,"
        tmpStr = tmpStr & "    status          long              Null,"
        tmpStr = tmpStr & "    time_required   long              Null,"
        tmpStr = tmpStr & "    filename        text(255)         Null,"
        tmpStr = tmpStr & "    fupdate         text(15)          Null,"
        ' currency holds the Decimal fields fsize and sendsize, and long holds the three Integer
        ' fields.
        tmpStr = tmpStr & "    fsize           currency          Null,"
        tmpStr = tmpStr & "    sendsize        currency          Null,"
        tmpStr = tmpStr & "    lot             text(15)          Null,"
        tmpStr = tmpStr & "    call_program    text(40)          Null,"
        tmpStr = tmpStr & "    cname           text(50)          Null,"
        ' memo is used for the three fields with a width of 5000.
        tmpStr = tmpStr & "    err_msg         memo              Null,"
        tmpStr = tmpStr & "    refupdate       text(20)          Null,"
        tmpStr = tmpStr & "    refwebdate      text(20)          Null,"
        tmpStr = tmpStr & "    dav012_yo01     text(50)          Null,"
        tmpStr = tmpStr & "    dav012_yo02     text(100)         Null,"
        tmpStr = tmpStr & "    dav012_yo03     text(100)         Null,"
        tmpStr = tmpStr & "    dav012_yo04     text(255)         Null,"
        tmpStr = tmpStr & "    dav012_yo05     text(255)         Null,"
        tmpStr = tmpStr & "    dav012_yo06     memo              Null,"
        tmpStr = tmpStr & "    dav012_yo07     memo              Null,"

        ' The primary key on the four key columns limits CountByRecord's result to 0 or 1 and
        ' makes an insert with an existing key fail.
        tmpStr = tmpStr & "CONSTRAINT  " & TableName & "Pindex PRIMARY KEY (s_name,p_code,fullfname,send_date)"

        tmpStr = tmpStr & ");"

        Return tmpStr
    End Function


    '-------------------------------------------------------------------
    ' テーブル作成 create(SQLServer)
    '-------------------------------------------------------------------
    Protected Function BuildSqlServerCreateSql() As String
        Dim tmpStr As String = ""

        tmpStr = ""
        ' The table is created in the dbo schema, while every other statement names TableName
        ' without a schema.
        tmpStr = tmpStr & "CREATE TABLE dbo." & TableName & " ("
        tmpStr = tmpStr & "    s_name          varchar(50)             Not Null,"
        tmpStr = tmpStr & "    p_code          varchar(20)             Not Null,"
        tmpStr = tmpStr & "    fullfname       varchar(255)            Not Null,"
        tmpStr = tmpStr & "    send_date       varchar(15)             Not Null,"
        tmpStr = tmpStr & "    wkdevstr        varchar(5)                  Null,"
        tmpStr = tmpStr & "    results         varchar(5)                  Null,"
        tmpStr = tmpStr & "    wkdev           int                         Null,"
        tmpStr = tmpStr & "    status          int                         Null,"
        tmpStr = tmpStr & "    time_required   int                         Null,"
        tmpStr = tmpStr & "    filename        varchar(255)                Null,"
        tmpStr = tmpStr & "    fupdate         varchar(15)                 Null,"
        tmpStr = tmpStr & "    fsize           money                       Null,"
        tmpStr = tmpStr & "    sendsize        money                       Null,"
        tmpStr = tmpStr & "    lot             varchar(15)                 Null,"
        tmpStr = tmpStr & "    call_program    varchar(40)                 Null,"
        tmpStr = tmpStr & "    cname           varchar(50)                 Null,"
        ' varchar(5000) matches the FitValue width used for err_msg and the last two spare
        ' columns.
        tmpStr = tmpStr & "    err_msg         varchar(5000)               Null,"
        tmpStr = tmpStr & "    refupdate       varchar(20)                 Null,"
        tmpStr = tmpStr & "    refwebdate      varchar(20)                 Null,"
        tmpStr = tmpStr & "    dav012_yo01     varchar(50)                 Null,"
        tmpStr = tmpStr & "    dav012_yo02     varchar(100)                Null,"
        tmpStr = tmpStr & "    dav012_yo03     varchar(100)                Null,"
        tmpStr = tmpStr & "    dav012_yo04     varchar(255)                Null,"
        tmpStr = tmpStr & "    dav012_yo05     varchar(255)                Null,"
        tmpStr = tmpStr & "    dav012_yo06     varchar(5000)               Null,"
        tmpStr = tmpStr & "    dav012_yo07     varchar(5000)               Null,"

        ' An unnamed primary key on the same four columns as in the Access version.
        tmpStr = tmpStr & " PRIMARY KEY (s_name, p_code, fullfname, send_date)"

        tmpStr = tmpStr & ");"

        Return tmpStr
    End Function


    '-------------------------------------------------------------------
    ' DB Open
    '-------------------------------------------------------------------
    Protected Function OpenConnection(ByRef pDBObj As OdbcConnection, ByVal pstrConnect As String, Optional ByRef prstrErr As String = Nothing) As Integer

        '接続文字列の変換
        pstrConnect = SqlText.NormalizeConnectionString(pstrConnect)
        If prstrErr Is Nothing = False Then
            prstrErr = ""
        End If

        ' Set to Nothing first, so a failure leaves the caller's variable empty instead of
        ' pointing at an earlier connection.
        pDBObj = Nothing
        Try
            ' Both the constructor and the ConnectionString property receive the string returned
            ' by SqlText.NormalizeConnectionString.
            pDBObj = New OdbcConnection(pstrConnect)
            pDBObj.ConnectionString = pstrConnect
            pDBObj.Open()
            ' Assigning to the function name sets the return value; with no Return after it, 1 is
            ' returned once Open succeeds.
            OpenConnection = 1

        Catch ex As Exception
            ' On failure the ByRef variable is reset to Nothing.
            If pDBObj Is Nothing = False Then
                pDBObj.Dispose()
                pDBObj = Nothing
            End If
            If prstrErr Is Nothing = False Then
                ' The message holds the string as returned by SqlText.MaskConnectionString and
                ' only ex.Message, not the stack trace.
                prstrErr = "DBのオープンに失敗しました。on ClsODBC_dav012.DBOpen" & vbCrLf & SqlText.MaskConnectionString(pstrConnect) & vbCrLf & ex.Message
            Else
                MsgBox("DBのオープンに失敗しました。on ClsODBC_dav012.DBOpen" & vbCrLf & SqlText.MaskConnectionString(pstrConnect) & vbCrLf & ex.Message)
            End If
            Return ErrorGenericCode      'データベースオープン失敗
        End Try

    End Function

#End Region


    '=========================================================
    '   定義定数 public（項目サイズ）
    '---------------------------------------------------------
    Public MustInherit Class ColumnLimits
        ''' <summary>
        ''' MustInherit only prevents creating an instance; the members are read as
        ''' ColumnLimits.SNameLength and so on. The methods above use the same widths as literals
        ''' rather than reading these constants.
        ''' </summary>
        Public Const SNameLength As Integer = 50
        Public Const PCodeLength As Integer = 20
        Public Const FullFileNameLength As Integer = 255
        Public Const SendDateLength As Integer = 15
        Public Const WkDevStrLength As Integer = 5
        Public Const ResultsLength As Integer = 5
        Public Const WkDevLength As Integer = 4
        Public Const StatusLength As Integer = 4
        Public Const TimeRequiredLength As Integer = 4
        Public Const FileNameLength As Integer = 255
        Public Const FileUpdateLength As Integer = 15
        Public Const FileSizeLength As Integer = 8
        Public Const SendSizeLength As Integer = 8
        Public Const LotLength As Integer = 15
        Public Const CallProgramLength As Integer = 40
        Public Const CNameLength As Integer = 50
        Public Const ErrMsgLength As Integer = 5000
        Public Const RefUpdateLength As Integer = 20
        Public Const RefWebDateLength As Integer = 20
        Public Const Yo01Length As Integer = 50
        Public Const Yo02Length As Integer = 100
        Public Const Yo03Length As Integer = 100
        Public Const Yo04Length As Integer = 255
        Public Const Yo05Length As Integer = 255
        Public Const Yo06Length As Integer = 5000
        Public Const Yo07Length As Integer = 5000

    End Class

    '=========================================================
    '   内部型 public
    '---------------------------------------------------------
    Public Structure StoredRecord
        ''' <summary>
        ''' A value type: assigning one record to another copies every field, which is why Saved =
        ''' pValue takes a snapshot. String fields stay Nothing until the record is cleared or
        ''' filled.
        ''' </summary>
        Public SName As String
        Public PCode As String
        Public FullFileName As String
        Public SendDate As String
        Public WkDevStr As String
        Public Results As String
        Public WkDev As Integer
        Public Status As Integer
        Public TimeRequired As Integer
        Public FileName As String
        Public FileUpdate As String
        Public FileSize As Decimal
        Public SendSize As Decimal
        Public Lot As String
        Public CallProgram As String
        Public CName As String
        Public ErrMsg As String
        Public RefUpdate As String
        Public RefWebDate As String
        Public Yo01 As String
        Public Yo02 As String
        Public Yo03 As String
        Public Yo04 As String
        Public Yo05 As String
        Public Yo06 As String
        Public Yo07 As String
    End Structure


End Class
