Imports System.Net

Public Class WebDavClient

    '           設定

    Public Const SourceVersion As String = "1.0.0.1,   2014/12/09"        ' ソースバージョン

    Protected Const VersionKey As String = "atclsversion"
    Protected Const VersionTag As String = "1_00_00_00"

    Private _encodedText1 As String = "TXgB4rc5CAaOv0P6LC94p0yWPWZtjGi8e4ea8r+flIWet2wtQnkiwY6Wb4MwoThKaau7W1XoqGtDR6A4g3fvi4a1uzK7P9LZmyl=="
    Private _encodedText2 As String = "1xhB3gPrBRq81AoObt0Kwas2Rn5h0nBaPcSFmiR5DryYFq8cQ5BwrauGkdO/Tv1n"
    Private _encodedText3 As String = "VYU5SAwSVD8s4LsgxT1BHgOqU5sSL4Zx1rDqGmRGkHeWjxL6fxPXA4O3wOvjlvyu44PW=="
    Protected _clientContext As New ClientState

    '           定数

    Public Const StatusTextUnknown As String = "-1"
    Public Const StatusTextLocked As String = "-7"
    Public Const StatusTextInvalid As String = "-8"
    Public Const StatusTextFailed As String = "-9"

    ''' <summary>
    ''' Negative result codes handed back by the transfer methods: UploadFile returns -901 when the
    ''' exception text contains the localized timeout word, and -999 when it mentions
    ''' OutOfMemoryException; UploadWithRetry stops retrying on -999 but retries -901 with a longer
    ''' timeout.
    ''' </summary>
    Public Const TimeoutErrorCode As Integer = -901      '   タイムアウト
    Public Const OutOfMemoryErrorCode As Integer = -999      '   メモリ不足
    ''' <summary>
    ''' Returned as the literal -99999 by FetchEntries, UploadWithRetry and DownloadFile when
    ''' IsCancelRequested reports a stop request between attempts.
    ''' </summary>
    Public Const CancelledErrorCode As Integer = -99999
    Public Const GenericFailureCode As Integer = -1
    ''' <summary>
    ''' VerifyUploadedFile returns this when it cannot list the target folder; UploadFile returns
    ''' the same value -9 for a missing or oversized local file, which makes UploadWithRetry stop at
    ''' once.
    ''' </summary>
    Public Const LocalFileMissingCode As Integer = -9

    ''' <summary>
    ''' Results of VerifyUploadedFile: -1 when the file was found only under the rename-prefixed
    ''' name, -2 when the remote size differs from the local size, -3 when the file is absent;
    ''' UploadInParts retries the upload on -2 and -3 only.
    ''' </summary>
    Public Const ExecFailureCode As Integer = -1
    Public Const SizeMismatchCode As Integer = -2
    Public Const NotUploadedCode As Integer = -3
    Public Const LocalFileTooLargeCode As Integer = -9

    ' FileOperation
    Public Const MethodDelete As String = "DELETE"
    Public Const MethodMkcol As String = "MKCOL"
    Public Const MethodMove As String = "MOVE"
    Public Const MethodCopy As String = "COPY"

    ' プロクシー設定
    Public Const ProxyModeNone As Integer = 0
    ''' <summary>
    ''' ApplyProxySettings switches on these values; any value other than 0 and 1 is handled as the
    ''' custom mode, so 3 or higher behaves exactly like 2.
    ''' </summary>
    Public Const ProxyModeSystem As Integer = 1
    Public Const ProxyModeCustom As Integer = 2

    ''' <summary>
    ''' Defaults to the system proxy until ApplySettings copies ConnectionSettings.ProxyMode here;
    ''' the ProxyMode property writes this field and not the stored settings.
    ''' </summary>
    Protected _proxyModeSetting As Integer = 1      ' 0:Proxy不使用　,1:システムの設定を使用　: 2以降:設定に基づいて自己設定
    Protected Const DefaultEnabled As Boolean = True
    ''' <summary>
    ''' 32768 bytes, the same size as the literal buffer used by UploadFile and DownloadFileOnce for
    ''' each read and write.
    ''' </summary>
    Private Const ReadBufferSize As Integer = &H8000      '   Web read用
    Private Const WriteBufferSize As Integer = &H8000      '   Web write用
    ''' <summary>
    ''' Matches the lower clamp that UploadFile applies to its size-scaled timeout.
    ''' </summary>
    Public Const MinTimeoutMs As Integer = 100000
    ''' <summary>
    ''' Stands in for ':' in drive letters so a local path such as C:\x can be held as the remote
    ''' folder /C_drive/x; NormalizeRemotePath adds it and ToLocalPath removes it.
    ''' </summary>
    Private Const DriveMarker As String = "_drive"        ' drive対応の文字変換

    ''' <summary>
    ''' Service key derived from BasePath by _pathHelper.bzuMakeServerKey; the upload, download,
    ''' listing and escaping code compare it against fixed keys to choose per-service waits,
    ''' prefixes and status handling.
    ''' </summary>
    Protected _serviceName As String = ""

    ''' <summary>
    ''' Upload limit in megabytes; UploadFile refuses a file whose size divided by 1024 twice
    ''' exceeds it and returns -9 without sending.
    ''' </summary>
    Protected _maxUploadMb As Integer = 500      ' アップロード容量(Mb)
    ''' <summary>
    ''' Seconds to wait after each part in UploadInParts and DownloadInParts; ApplySettings does not
    ''' set it, so it changes only through the PauseSeconds property.
    ''' </summary>
    Protected _pauseSeconds As Integer = 10
    ''' <summary>
    ''' Value of the Translate header on PUT; ExecuteCommand flips it between T and F on each retry
    ''' and restores the saved value when it finishes.
    ''' </summary>
    Protected _translateFlag As String = "T"
    Protected _skipCount As Integer = 0

    Public Const DefaultTimeoutMs As Integer = 300000
    ''' <summary>
    ''' Per-request timeout in ms; both ApplySettings and the TimeoutMs setter replace any value
    ''' below 30000 with 300000.
    ''' </summary>
    Protected _requestTimeoutMs As Integer = 300000   '　　ファイル送受信 Timeout(ms)
    ''' <summary>
    ''' Name prefix a server may give to a duplicate upload; when non-blank, VerifyUploadedFile also
    ''' looks for prefix plus file name to detect such a rename.
    ''' </summary>
    Protected _renamePrefix As String = ""        ' ファイル名の先頭に付加する文字

    Public Const DefaultRetryCount As Integer = 5
    ''' <summary>
    ''' Number of upload-and-check rounds UploadInParts allows per part; 0 turns the check off.
    ''' </summary>
    Protected _checkRetryCount As Integer = 5      '   アップロードチェックのリトライ回数

    ''' <summary>
    ''' When False, IsCachedDirectory always answers False, so every CreateDirectory sends MKCOL and
    ''' every existence check lists the server.
    ''' </summary>
    Protected _listCacheEnabled As Boolean = True
    Protected _pathCodecEnabled As Boolean = False
    ''' <summary>
    ''' Created in ApplySettings from CodecKey; DecodePath, ResolveLocalPath and DecodeUrlPath call
    ''' it unconditionally, so it must exist before any request or log message.
    ''' </summary>
    Protected _pathCodec As PathCipher
    ''' <summary>
    ''' Cleared by ResetRequestState at the start of each request and filled by the catch blocks;
    ''' AppendError adds lines to it, and LogError rewrites it in place because it is passed ByRef.
    ''' </summary>
    Protected _lastError As String = ""
    ''' <summary>
    ''' Number of attempts in every retry loop; with 0 or less those loops never run and the
    ''' wrappers return 0, which callers treat as success.
    ''' </summary>
    Protected _attemptCount As Integer = 5      '   Web通信リトライ回数
    ''' <summary>
    ''' Base wait between retries; UploadWithRetry and DownloadFile scale it per attempt, while the
    ''' other loops sleep the full value.
    ''' </summary>
    Protected _retryWaitMs As Integer = 3000      '   Web通信リトライ間隔(ms)

    Protected _probeUrl As String = "http://www.sample-vendor.example/check/index.htm"       '　　Web接続テスト用URL

    Protected _probeUrlBytes() As Byte = New Byte() {}
    Protected _settings As ConnectionSettings      '           動作情報

    ''' <summary>
    ''' Reset to 0 before each request and set from the response or the protocol-error response;
    ''' retry wrappers read it after a failure to decide whether to stop early, so no other request
    ''' may run in between.
    ''' </summary>
    Protected _lastStatusCode As HttpStatusCode = 0      ' 通信状態

    ''' <summary>
    ''' Incremented once per wrapper call that ends negative without an early stop on 404 or
    ''' similar; settable so callers can reset it.
    ''' </summary>
    Protected _errorTotal As Integer = 0
    Protected _bytesUploaded As Long = 0        ' ファイル送信サイズ
    Protected _bytesDownloaded As Long = 0        ' ファイル受信サイズ

    ''' <summary>
    ''' Retry count, incremented once per failed attempt that leads to another wait.
    ''' </summary>
    Protected _tryCounter As Integer = 0
    ''' <summary>
    ''' Count of wrapper calls that ended, either successfully or on a status that stops retrying.
    ''' </summary>
    Protected _execCounter As Integer = 0
    Protected _progressCounter As Integer = 0
    ''' <summary>
    ''' Holds normalized folder paths ending in '/'; AddDirectoryToCache replaces a parent entry
    ''' with its child, so entries tend to be the deepest known folders and a prefix match proves an
    ''' ancestor exists.
    ''' </summary>
    Protected _directoryCache() As String = New String() {}
    ''' <summary>
    ''' Milliseconds taken by the last successful request, from masked Environment.TickCount values.
    ''' </summary>
    Protected _elapsedMs As Integer = 0

    '           フラグ

    Protected _savedShowErrors As Boolean = False
    ''' <summary>
    ''' True between a TemporaryShowErrors set and RestoreShowErrors; without it RestoreShowErrors
    ''' does nothing.
    ''' </summary>
    Protected _temporaryErrorsSet As Boolean = False
    Protected _progressVisible As Boolean = True       ' 進捗画面を表示する
    ''' <summary>
    ''' Same save-and-restore pair as the error flags, used by TemporaryShowProgress and
    ''' RestoreShowProgress.
    ''' </summary>
    Protected _savedShowProgress As Boolean = False
    Protected _temporaryProgressSet As Boolean = False
    Protected _showErrorDialog As Boolean = False      ' エラー内容を警告表示する

    Protected _logFilePath As String = ""        ' ログファイル名

    Protected _verboseLogging As Boolean = False        ' Web通信ステータスを記録する
    ''' <summary>
    ''' Raw PROPFIND response text from the last successful listing; ResetRequestState clears it
    ''' before each request.
    ''' </summary>
    Protected _responseBody As String = ""
    ''' <summary>
    ''' Header lines of the last GET response, written as key:value pairs separated by CRLF by
    ''' DownloadFileOnce.
    ''' </summary>
    Protected _responseHeaderText As String = ""       ' Web通信ステータス情報

    '           クラス

    Protected _textUtil As New BackupSettings
    Protected _fileHelper As New FileCollector
    Protected _pathHelper As New PathBuilder

    '   初期化
    Public Sub New(ByVal settings As ConnectionSettings, Optional ByVal optionA As String = "", Optional ByVal optionB As String = "", Optional ByVal optionC As String = "", Optional ByVal optionFlag As Boolean = False)

        ' Settings are applied before the options hook, so anything done in InitializeOptions can
        ' rely on _settings, _serviceName and _pathCodec.
        ApplySettings(settings)
        InitializeOptions(optionA, optionB, optionC, optionFlag)

    End Sub

    ''' <summary>
    ''' Copies the structure and derives the working fields from it; also used by LoadSettings to
    ''' switch servers on an existing instance, and it does not clear the folder cache.
    ''' </summary>
    Protected Sub ApplySettings(ByVal settings As ConnectionSettings)
        '           構造体取得

        If Not IsNothing(settings) Then
            _settings = settings

            ' Recomputed from BasePath here only; changing the BasePath property later leaves
            ' _serviceName at its old value.
            _serviceName = _pathHelper.bzuMakeServerKey(_settings.BasePath)
            _proxyModeSetting = settings.ProxyMode
            _maxUploadMb = settings.MaxUploadMb
            ' The retry attempt count for every retry loop is read from the settings' PauseSeconds
            ' field; ResetSettings puts 5 there, the same as the field's default.
            _attemptCount = settings.PauseSeconds
            _retryWaitMs = settings.RetryWaitMs
            _requestTimeoutMs = settings.TimeoutMs
            ' Example: TimeoutMs of 20000 becomes 300000, not 30000, while 30000 and above are
            ' kept unchanged.
            If _requestTimeoutMs < 30000 Then
                _requestTimeoutMs = 300000
            End If
            _renamePrefix = settings.RenamePrefix
            _checkRetryCount = settings.RetryLimit

            _pathCodecEnabled = settings.PathCodecEnabled
            ' A new cipher is built from CodecKey on every apply, even when PathCodecEnabled is
            ' False, because decoding helpers call it regardless of the flag.
            _pathCodec = New PathCipher(settings.CodecKey)
        End If

        If _probeUrl.Trim <> "" Then
            _probeUrlBytes = _pathHelper.bza(_probeUrl.Trim, 65001)
        End If

    End Sub

    Protected Sub InitializeOptions(Optional ByVal optionA As String = "", Optional ByVal optionB As String = "", Optional ByVal optionC As String = "", Optional ByVal optionFlag As Boolean = False)

    End Sub

    ''' <summary>
    ''' _settings is a private copy of the structure passed in, so these setters change only this
    ''' instance and not the caller's variable.
    ''' </summary>
    Public Property BasePath() As String
        Get
            BasePath = _settings.BasePath
        End Get
        Set(ByVal Value As String)
            _settings.BasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports True only for the exact trimmed value "T"; ExecuteCommand may hold "F" temporarily
    ''' while retrying.
    ''' </summary>
    Public Property TranslateEnabled() As Boolean
        Get
            If _translateFlag.Trim = "T" Then
                TranslateEnabled = True
            Else
                TranslateEnabled = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                _translateFlag = "T"
            Else
                _translateFlag = "F"
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter applies the same 30000 floor as ApplySettings, turning small values into 300000
    ''' ms.
    ''' </summary>
    Public Property TimeoutMs() As Integer
        '           Timeout取得/設定
        Get
            TimeoutMs = _requestTimeoutMs
        End Get
        Set(ByVal Value As Integer)
            _requestTimeoutMs = Value
            If _requestTimeoutMs < 30000 Then
                _requestTimeoutMs = 300000
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning the cache off does not empty it; ClearDirectoryCache does that.
    ''' </summary>
    Public Property UseDirectoryCache() As Boolean
        Get
            UseDirectoryCache = _listCacheEnabled
        End Get
        Set(ByVal Value As Boolean)
            _listCacheEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Controls whether NormalizeRemotePath and NormalizeFolderPathWithSlash encode paths, and
    ''' whether ToLocalPath and ParseListingXml decode them.
    ''' </summary>
    Public Property EncodePaths() As Boolean
        Get
            EncodePaths = _pathCodecEnabled
        End Get
        Set(ByVal Value As Boolean)
            _pathCodecEnabled = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            UserName = _settings.UserName
        End Get
        Set(ByVal Value As String)
            _settings.UserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = _settings.Password
        End Get
        Set(ByVal Value As String)
            _settings.Password = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by ApplyProxySettings on each request, so a change takes effect from the next call.
    ''' </summary>
    Public Property ProxyMode() As Integer
        '                   プロクシー設定
        Get
            ProxyMode = _proxyModeSetting
        End Get
        Set(ByVal Value As Integer)
            '   入力:       :0:Proxy不使用　,1:システムの設定を使用　: 2以降:設定に基づいて自己設定
            _proxyModeSetting = Value
        End Set
    End Property

    Public Property ProxyHost() As String
        '                   Proxyアドレス
        Get
            ProxyHost = _settings.ProxyHost
        End Get
        Set(ByVal Value As String)
            _settings.ProxyHost = Value
        End Set
    End Property

    Public Property ProxyUser() As String
        '                   Proxyユーザー名
        Get
            ProxyUser = _settings.ProxyUser
        End Get
        Set(ByVal Value As String)
            _settings.ProxyUser = Value
        End Set
    End Property

    Public Property ProxyPassword() As String
        '                   Proxyパスワード
        Get
            ProxyPassword = _settings.ProxyPassword
        End Get
        Set(ByVal Value As String)
            _settings.ProxyPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' ApplyProxySettings uses this list only when it has at least one element and the first
    ''' element is non-blank; bypass then also covers local addresses.
    ''' </summary>
    Public Property ProxyBypassList() As String()
        '                   Proxyバイパスリスト
        Get
            ProxyBypassList = _settings.ProxyBypassList
        End Get
        Set(ByVal Value As String())
            _settings.ProxyBypassList = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed value 9, independent of settings.
    ''' </summary>
    Public ReadOnly Property ApiLevel() As Integer
        Get
            ApiLevel = 9
        End Get
    End Property

    Public Property MaxUploadMb() As Integer
        '           アップロード容量(Mb)
        Get
            MaxUploadMb = _maxUploadMb
        End Get
        Set(ByVal Value As Integer)
            _maxUploadMb = Value
        End Set
    End Property

    Public Property PauseSeconds() As Integer
        Get
            PauseSeconds = _pauseSeconds
        End Get
        Set(ByVal Value As Integer)
            _pauseSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the path also creates its folder, so a later AppendText in the log methods has a
    ''' folder to write into.
    ''' </summary>
    Public Property LogFilePath() As String
        '           ログファイル名
        Get
            LogFilePath = _logFilePath
        End Get
        Set(ByVal Value As String)
            _logFilePath = Value

            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Value) & "\")

        End Set
    End Property

    Public Property VerboseLogging() As Boolean
        '           Web通信ステータスを記録する
        Get
            VerboseLogging = _verboseLogging
        End Get
        Set(ByVal Value As Boolean)
            _verboseLogging = Value
        End Set
    End Property

    Public ReadOnly Property LastErrorMessage() As String
        '           エラーメッセージ
        Get
            LastErrorMessage = _lastError
        End Get
    End Property

    Public Property RetryAttempts() As Integer
        '           Web通信リトライ回数
        Get
            RetryAttempts = _attemptCount
        End Get
        Set(ByVal Value As Integer)
            _attemptCount = Value
        End Set
    End Property

    Public Property RetryWaitMs() As Integer
        '           Web通信　リトライ間隔(ms)
        Get
            RetryWaitMs = _retryWaitMs
        End Get
        Set(ByVal Value As Integer)
            _retryWaitMs = Value
        End Set
    End Property

    Public Property ShowErrorDialog() As Boolean
        Get
            ShowErrorDialog = _showErrorDialog
        End Get
        Set(ByVal Value As Boolean)
            _showErrorDialog = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the saved earlier value, not the one in force; setting it twice before
    ''' RestoreShowErrors overwrites the saved value with the first temporary one.
    ''' </summary>
    Public Property TemporaryShowErrors() As Boolean
        Get
            TemporaryShowErrors = _savedShowErrors
        End Get
        Set(ByVal Value As Boolean)
            _savedShowErrors = _showErrorDialog
            _showErrorDialog = Value
            _temporaryErrorsSet = True
        End Set
    End Property

    ''' <summary>
    ''' Restores only once per temporary set, then clears both the saved value and the marker.
    ''' </summary>
    Public Sub RestoreShowErrors()
        If Not (_temporaryErrorsSet) Then
            Exit Sub
        End If
        _showErrorDialog = _savedShowErrors
        _savedShowErrors = False
        _temporaryErrorsSet = False
    End Sub

    Public Property ShowProgress() As Boolean
        Get
            ShowProgress = _progressVisible
        End Get
        Set(ByVal Value As Boolean)
            _progressVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Works like TemporaryShowErrors: save current, apply new, and wait for RestoreShowProgress.
    ''' </summary>
    Public Property TemporaryShowProgress() As Boolean
        Get
            TemporaryShowProgress = _savedShowProgress
        End Get
        Set(ByVal Value As Boolean)
            _savedShowProgress = _progressVisible
            _progressVisible = Value
            _temporaryProgressSet = True
        End Set
    End Property

    Public Sub RestoreShowProgress()
        If Not (_temporaryProgressSet) Then
            Exit Sub
        End If
        _progressVisible = _savedShowProgress
        _savedShowProgress = False
        _temporaryProgressSet = False
    End Sub

    Public ReadOnly Property StatusCode() As HttpStatusCode
        '           Web通信に於ける　エラーコード取得
        Get
            StatusCode = _lastStatusCode
        End Get
    End Property

    ''' <summary>
    ''' Settable so a caller can reset the running error total between batches.
    ''' </summary>
    Public Property ErrorCount() As Integer
        Get
            ErrorCount = _errorTotal
        End Get
        Set(ByVal Value As Integer)
            _errorTotal = Value
        End Set
    End Property

    Public ReadOnly Property ExecCount() As Integer
        Get
            ExecCount = _execCounter
        End Get
    End Property

    Public ReadOnly Property TryCount() As Integer
        '           リトライ発生回数
        Get
            TryCount = _tryCounter
        End Get
    End Property

    ''' <summary>
    ''' UploadFile adds the sent byte count after each accepted PUT, so this grows across calls
    ''' until the caller sets it back.
    ''' </summary>
    Public Property BytesUploaded() As Long
        '           アップロードファイルサイズ　Byte
        Get
            BytesUploaded = (_bytesUploaded)
        End Get
        Set(ByVal Value As Long)
            _bytesUploaded = Value
        End Set
    End Property

    Public Property BytesDownloaded() As Long
        '           ダウンロードファイルサイズ　Byte
        Get
            BytesDownloaded = (_bytesDownloaded)
        End Get
        Set(ByVal Value As Long)
            _bytesDownloaded = Value
        End Set
    End Property

    Public ReadOnly Property SkipCount() As Integer
        Get
            SkipCount = _skipCount
        End Get
    End Property

    Public ReadOnly Property ElapsedMs() As Integer
        '           通信時間(ms)
        Get
            ElapsedMs = _elapsedMs
        End Get
    End Property

    Public ReadOnly Property ResponseBody() As String
        '           Web通信時の　受信データ
        Get
            ResponseBody = _responseBody
        End Get
    End Property

    Public ReadOnly Property ResponseHeaderText() As String
        '           Web通信時の　受信Header
        Get
            ResponseHeaderText = _responseHeaderText
        End Get
    End Property

    ''' <summary>
    ''' Checked between attempts by FetchEntries, UploadWithRetry and DownloadFile; a True answer
    ''' makes them return -99999 at once.
    ''' </summary>
    Protected Function IsCancelRequested() As Boolean
        Return FileTransferModule.IsUpDnStopEnabled()
    End Function

    ''' <summary>
    ''' ByRef here does not make ApplySettings hold a reference, since ApplySettings takes the
    ''' structure ByVal and keeps its own copy.
    ''' </summary>
    Public Sub LoadSettings(ByRef settings As ConnectionSettings)
        '           動作パラメーター設定

        ApplySettings(settings)

    End Sub

    ''' <summary>
    ''' Resets fields to the values used by a new connection entry; RenamePrefix, RetryLimit and
    ''' SlowDelayMs are not touched and keep whatever the caller had.
    ''' </summary>
    Public Sub ResetSettings(ByRef settings As ConnectionSettings)
        '           構造体初期化
        settings.DisplayName = ""
        settings.BasePath = ""
        settings.RootFolder = ""
        settings.Port = 80
        settings.UserName = ""
        settings.Password = ""
        settings.ProxyHost = ""
        settings.ProxyUser = ""
        settings.ProxyPassword = ""
        settings.ProxyBypassList = Nothing      ' Proxyバイパスリスト

        settings.ProxyMode = 1
        ' 50000 MB here, while a new client defaults _maxUploadMb to 500 until settings are
        ' applied.
        settings.MaxUploadMb = 50000      ' アップロード容量(Mb)  =50000Mb = 50Gb
        settings.PauseSeconds = 5
        settings.RetryWaitMs = 3000
        settings.TimeoutMs = 300000
        settings.ConnectionMode = 0
        settings.RetryCount = 3
        settings.SplitSizeMb = 0
        settings.BackupSuffix = "bkup"
        settings.PathCodecEnabled = False
        settings.CodecKey = ""

    End Sub

    ''' <summary>
    ''' ParseListingXml calls this for each new array slot before filling it, so fields it does not
    ''' set stay blank or zero.
    ''' </summary>
    Public Sub ResetEntry(ByRef entry As RemoteEntry)
        '           構造体初期化
        entry.Name = ""
        entry.FullPath = ""
        entry.CreatedAt = Nothing
        entry.ModifiedAt = Nothing
        entry.Size = 0
        entry.Kind = 0
        entry.ContentType = ""
        entry.SourcePath = ""
        entry.BaseName = ""
        entry.RootRelativePath = ""
        entry.PartIndex = 0
        entry.PartCount = 0

    End Sub

    ''' <summary>
    ''' Builds a four-line summary of the last status, retry count, execution count and error text
    ''' for display or logging.
    ''' </summary>
    Public Function DescribeStatus() As String
        '           ステータスメッセージを返す
        Dim text As String

        text = ""

        text = text & "StatusCode  = " & _lastStatusCode & vbCrLf
        text = text & "トライ回数  = " & _tryCounter & vbCrLf
        text = text & "FTP実行回数 = " & _execCounter & vbCrLf
        text = text & "ErrorMessage= " & _lastError
        Return text

    End Function

    ''' <summary>
    ''' Exposes BuildFullUrl, which adds BasePath and, when absent, RootFolder in front of the given
    ''' path.
    ''' </summary>
    Public Function GetFullUrl(ByVal path As String) As String

        Return BuildFullUrl(path)

    End Function

    ''' <summary>
    ''' Call after folders are removed outside this class, or cached paths will still be treated as
    ''' existing and MKCOL will be skipped.
    ''' </summary>
    Public Sub ClearDirectoryCache()

        ' フォルダー存在確認キャッシュを初期化
        ReDim _directoryCache(-1)

    End Sub

    Public Function DecodePath(ByVal path As String) As String

        Return _pathCodec.DecodePath(path)

    End Function

    ''' <summary>
    ''' Turns a remote, possibly encoded path into a local Windows path: decode, strip the optional
    ''' root, then ToLocalPath does the drive and separator conversion.
    ''' </summary>
    Public Function ResolveLocalPath(ByVal path As String, Optional ByVal root As String = "") As String

        Dim decoded As String
        Dim relative As String       ' 復号化

        decoded = _pathCodec.DecodePath(path)

        relative = ""

        If root = "" Then
            relative = decoded
        Else
            relative = _textUtil.RemovePrefix(decoded, root)
        End If

        Return ToLocalPath(relative, "")

    End Function

    ''' <summary>
    ''' Lists the root folder through TestConnection; passing a variable for message suppresses the
    ''' result dialogs and receives the error text.
    ''' </summary>
    Public Function CheckConnection(Optional ByRef message As Object = Nothing) As Integer
        '           接続確認
        Return TestConnection(message)
    End Function

    ''' <summary>
    ''' Shifts backup generations of one remote file so a new upload can take its name. Example for
    ''' /d/f.txt with generation 3: delete f.txt_b3, move f.txt_b2 to f.txt_b3, move f.txt_b1 to
    ''' f.txt_b2, then move f.txt to f.txt_b1. Returns 1 on success and -1 on the first failing
    ''' step.
    ''' </summary>
    Public Function RotateBackups(ByVal path As String, ByVal generation As Integer, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '           バックアップ世代の繰り下げ

        Dim progressForm As HttpProgressForm
        Dim result As Integer
        Dim targetName As String
        Dim currentName As String
        Dim index As Integer

        currentName = ""
        targetName = ""
        result = 0

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        path = NormalizePath(path)

        ' Generation 0 keeps no backups, so the file itself is the one deleted and no moves
        ' follow.
        If generation = 0 Then
            currentName = path
        Else
            currentName = path & "_b" & generation.ToString
        End If

        ' DeleteFile returns 0 when the file is not listed, so a missing oldest generation is not
        ' treated as an error.
        result = DeleteFile(currentName, label, False)

        If result < 0 Then
            Return -1
        End If

        ' Missing intermediate generations are skipped because MoveOrCopyFile returns 0 when its
        ' source is absent, and only negative results abort the rotation.
        If generation > 0 Then

            ' Runs from the highest to the lowest so each move lands on a name that has just been
            ' emptied; going upward would overwrite the next generation.
            For index = (generation - 1) To 1 Step -1
                currentName = path & "_b" & index.ToString
                targetName = path & "_b" & (index + 1).ToString

                result = MoveOrCopyFile(currentName, targetName, label, False)

                If result < 0 Then
                    Return -1
                End If
            Next

            ' The live file moves last, leaving its name free for the upload that follows.
            currentName = path
            targetName = path & "_b1"

            result = MoveOrCopyFile(currentName, targetName, label, False)

            If result < 0 Then
                Return -1
            End If

        End If

        progressForm.Dispose()

        Return 1

    End Function

    ''' <summary>
    ''' Despite the name, no upload happens here: it rotates backup generations for every existing
    ''' part of a split file and returns the highest part number found, or RotateBackups' result
    ''' when splitting is off.
    ''' </summary>
    Public Function UploadSplitFile(ByVal path As String, Optional ByVal generation As Integer = 0, Optional ByRef message As Object = Nothing) As Integer
        '   分割ファイル一連のバックアップ世代の繰り下げ

        Dim result As Integer
        Dim entries() As RemoteEntry
        Dim localPath As String = _textUtil.ReplaceText(path, "/", "\")
        Dim extension As String
        Dim baseName As String
        Dim folder As String = System.IO.Path.GetDirectoryName(localPath)

        baseName = System.IO.Path.GetFileNameWithoutExtension(localPath)
        extension = System.IO.Path.GetExtension(localPath)
        folder = _textUtil.ReplaceText(folder, "\", "/")

        Application.DoEvents()

        entries = New RemoteEntry(-1) {}
        Dim maxPart As Integer = 0
        result = 0

        Dim partNames() As String
        Dim fileName As String
        Dim index As Integer
        Dim partName As String

        ' 分割不要ファイル
        If _settings.SplitSizeMb <= 0 Then
            result = RotateBackups(path, generation, Nothing, False)
            Return result
        End If

        result = FetchEntries(folder, entries, Nothing, False)

        ' Fewer than 1 entry, including an empty or missing folder, is returned unchanged to the
        ' caller.
        If result < 1 Then
            LogError("FileUpLoad分割 エラー(リスト取得エラー) " & _serviceName)
            Return result
        End If

        partNames = New String() {}
        fileName = baseName & extension

        '   今回の最大分割数を取得
        maxPart = CollectSplitParts(entries, fileName, partNames, 0)

        ' Each part number up to the largest one found in the folder gets its own rotation, using
        ' the '-s' suffix with the part number formatted by bjn; a failure stops and returns -1.
        For index = 1 To maxPart
            partName = path & "-s" & _textUtil.bjn("00000" & index.ToString, 3)
            result = RotateBackups(partName, generation, Nothing, False)

            If result < 0 Then
                Return -1
            End If

        Next

        Return maxPart

    End Function

    ''' <summary>
    ''' Shows a progress window if allowed, then runs a MOVE with retries; the result codes are
    ''' those of MoveOrCopyFile.
    ''' </summary>
    Public Function MoveFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   移動

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer

        result = MoveOrCopyFile(source, destination, label, False, MethodMove)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Same flow as MoveFile but sends COPY, leaving the source in place.
    ''' </summary>
    Public Function CopyFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   コピー

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer

        result = MoveOrCopyFile(source, destination, label, False, MethodCopy)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Checks that the source exists, then sends MOVE or COPY through RenameFile with retries.
    ''' Returns 0 when the source is not listed, a negative lookup error, or RenameFile's last
    ''' result; blank source or destination gives -1.
    ''' </summary>
    Protected Function MoveOrCopyFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal method As String = MethodMove) As Integer
        '           MOVE / COPY　リトライ付き

        If source.Trim = "" Then
            Return -1
        End If

        If destination.Trim = "" Then
            Return -1
        End If

        Dim check As Integer
        Dim result As Integer
        Dim countError As Boolean
        Dim entry As RemoteEntry
        Dim attempt As Integer

        entry = New RemoteEntry
        countError = True
        result = 0
        check = 0

        Application.DoEvents()

        source = NormalizePath(source)
        destination = NormalizePath(destination)

        '           移動元ファイルの存在確認
        check = FindEntryInList(source, entry, False, label, False)

        ' A missing source is reported as 0 without sending a request, which lets callers such as
        ' RotateBackups skip absent generations.
        If check = 0 Then
            Return 0
        End If

        If check < 0 Then
            Return check
        End If

        countError = True

        ' Retries run at the fixed _retryWaitMs interval; each failure writes a log entry and
        ' counts one retry.
        For attempt = 0 To _attemptCount - 1

            result = RenameFile(source, destination, label, method)

            If result >= 0 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            ' 404 and 500 end the loop at once and do not add to _errorTotal, so the caller gets
            ' the last negative result without retries.
            If _lastStatusCode = HttpStatusCode.NotFound Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            If _lastStatusCode = HttpStatusCode.InternalServerError Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            _tryCounter = _tryCounter + 1

            ReportProgress("再トライ  待機中。。 " & _serviceName, label)
            _textUtil.Sleep(_retryWaitMs)
            ReportProgress("", label)

            LogError("★再トライ FileMove cnt=" & CType((attempt + 1), String) & "  :rtExec=" & CType(result, String) & "  :StatusCode=" & _lastStatusCode & vbCrLf & _lastError)

        Next

        ' Only failures that exhausted every attempt add to the error total.
        If countError And (result < 0) Then
            _errorTotal = _errorTotal + 1
        End If

        ReportProgress("", label)

        Return result

    End Function

    ''' <summary>
    ''' Moves every part of a split remote file to the destination name; the result is the number of
    ''' parts moved.
    ''' </summary>
    Public Function MoveSplitFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   分割ファイルの移動

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer

        result = MoveSplitParts(source, destination, label, False, MethodMove)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Copies every part of a split remote file; the result is the number of parts copied, or the
    ''' first failing result.
    ''' </summary>
    Public Function CopySplitFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   分割ファイルのコピー

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer

        result = MoveSplitParts(source, destination, label, False, MethodCopy)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Lists the source folder once, then moves or copies each listed part whose BaseName equals
    ''' the source file name. A part result below 1 ends the loop and is returned, so a part missing
    ''' at move time makes the whole call return 0.
    ''' </summary>
    Protected Function MoveSplitParts(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal method As String = MethodMove) As Integer

        If source.Trim = "" Then
            Return -1
        End If

        If destination.Trim = "" Then
            Return -1
        End If

        Dim movedCount As Integer
        Dim result As Integer = 0
        Dim entries() As RemoteEntry       ' ファイル一覧情報
        Dim localPath As String = ""

        movedCount = 0

        Application.DoEvents()

        source = NormalizePath(source)
        destination = NormalizePath(destination)

        localPath = _textUtil.ReplaceText(source, "/", "\")

        Dim destExtension As String
        Dim destName As String
        Dim destFolder As String
        Dim sourceExtension As String
        Dim sourceName As String
        Dim sourceFolder As String = System.IO.Path.GetDirectoryName(localPath)

        sourceName = System.IO.Path.GetFileNameWithoutExtension(localPath)
        sourceExtension = System.IO.Path.GetExtension(localPath)
        ' Path.GetDirectoryName works on backslashes, so the remote path is converted before the
        ' split and back afterwards.
        sourceFolder = _textUtil.ReplaceText(sourceFolder, "\", "/").Trim

        localPath = _textUtil.ReplaceText(destination, "/", "\")
        destFolder = System.IO.Path.GetDirectoryName(localPath)
        destName = System.IO.Path.GetFileNameWithoutExtension(localPath)
        destExtension = System.IO.Path.GetExtension(localPath)
        destFolder = _textUtil.ReplaceText(destFolder, "\", "/").Trim

        entries = New RemoteEntry() {}

        Dim index As Integer
        Dim destPart As String
        Dim sourcePart As String

        result = FetchEntries(sourceFolder, entries, Nothing, False)

        If result < 1 Then
            LogError("SplitMove_sub エラー(リスト取得エラー1)  " & sourceFolder)
            Return -1
        End If

        movedCount = 0

        For index = 0 To (entries.Length - 1)

            ' BaseName is filled for files by ParseListingXml, so folders never match here.
            If entries(index).BaseName = (sourceName & sourceExtension) Then
                sourcePart = sourceFolder & "/" & sourceName & sourceExtension
                destPart = destFolder & "/" & destName & destExtension

                ' Both names are rebuilt from the entry's PartIndex and PartCount so the
                ' destination keeps the same part numbering as the source.
                sourcePart = _pathHelper.BuildSplitName(sourcePart, entries(index).PartIndex, entries(index).PartCount, "", "")
                destPart = _pathHelper.BuildSplitName(destPart, entries(index).PartIndex, entries(index).PartCount, "", "")

                result = MoveOrCopyFile(sourcePart, destPart, label, showProgress, method)

                If result < 1 Then
                    Return result
                End If

                movedCount = movedCount + 1

            End If

        Next

        Return movedCount

    End Function

    ''' <summary>
    ''' Removes the plain file, every '-s' part and every '_b' backup of one remote name in a single
    ''' listing pass. Example for f.txt: f.txt, names starting f.txt-s and names starting f.txt_b
    ''' are deleted, while f.txt.bak is kept. Returns the number deleted, or the first negative
    ''' result.
    ''' </summary>
    Public Function DeleteSplitParts(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   分割ファイル・バックアップ世代を含めて削除

        Dim deletedCount As Integer = 0
        Dim result As Integer = 0
        Dim entries() As RemoteEntry
        Dim localPath As String = _textUtil.ReplaceText(path, "/", "\")
        Dim fileName As String
        Dim extension As String
        Dim baseName As String
        Dim folder As String = System.IO.Path.GetDirectoryName(localPath)

        baseName = System.IO.Path.GetFileNameWithoutExtension(localPath)
        extension = System.IO.Path.GetExtension(localPath)
        folder = _textUtil.ReplaceText(folder, "\", "/").Trim

        fileName = baseName & extension
        fileName = fileName.Trim

        entries = New RemoteEntry() {}

        Dim index As Integer

        result = FetchEntries(folder, entries, Nothing, False)

        If result < 1 Then
            LogError("SplitDelete エラー(リスト取得エラー1) " & folder)
            Return -1
        End If

        For index = 0 To (entries.Length - 1)

            ' Names are trimmed in place in the local array so the comparisons below ignore stray
            ' spaces from the listing.
            entries(index).Name = entries(index).Name.Trim

            If entries(index).Name = fileName Then

                result = DeleteFile(folder & "/" & entries(index).Name, label, showProgress)

                If result < 0 Then
                    LogError("SplitDelete エラー(削除エラー2) " & folder & "/" & entries(index).Name)
                    Return result
                End If

                deletedCount = deletedCount + 1

            End If

            ' The length check keeps the two-character Substring below from running past the end
            ' for names shorter than the file name plus two.
            If entries(index).Name.IndexOf(fileName) = 0 AndAlso entries(index).Name.Length >= fileName.Length + 2 Then

                If entries(index).Name.Substring(fileName.Length, 2) = "-s" Then

                    result = DeleteFile(folder & "/" & entries(index).Name, label, showProgress)

                    If result < 0 Then
                        LogError("SplitDelete エラー(削除エラー3) " & folder & "/" & entries(index).Name)
                        Return result
                    End If

                    deletedCount = deletedCount + 1

                End If

                If entries(index).Name.Substring(fileName.Length, 2) = "_b" Then

                    result = DeleteFile(folder & "/" & entries(index).Name, label, showProgress)

                    If result < 0 Then
                        LogError("SplitDelete エラー(削除エラー4) " & folder & "/" & entries(index).Name)
                        Return result
                    End If

                    deletedCount = deletedCount + 1

                End If

            End If

        Next

        Return deletedCount

    End Function

    ''' <summary>
    ''' Deletes one remote file after confirming it is listed; returns 0 without a request when it
    ''' is absent and -1 for a blank path.
    ''' </summary>
    Public Function DeleteFile(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByRef entries() As RemoteEntry = Nothing) As Integer
        '    ファイル削除
        Dim progressForm As HttpProgressForm
        Dim result As Integer

        progressForm = New HttpProgressForm

        result = 0

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        If path.Trim = "" Then
            Return -1
        End If

        path = NormalizePath(path)

        Dim entry As RemoteEntry

        entry = New RemoteEntry
        Application.DoEvents()

        ' matchSplit is False so the exact file name is searched even when splitting is enabled,
        ' rather than its first part.
        result = FindEntryInList(path, entry, False, label, showProgress)

        If result < 1 Then
            progressForm.Dispose()
            Return result
        End If

        ' Passes the normalized path to ExecuteCommand, which normalizes and encodes it again
        ' before building the URL.
        result = ExecuteCommand("DELETE", path, label)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Makes sure the folder holding a file exists. In retryMode, after the first creation pass,
    ''' the folder is listed bypassing the cache and, if still not found, created again with pauses
    ''' between levels.
    ''' </summary>
    Public Function CheckFileExists(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal retryMode As Boolean = False) As Integer
        '           ファイルの格納フォルダを確認・作成

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Application.DoEvents()

        Dim result As Integer
        ' The folder is derived by _pathHelper.byl and handed to EnsureDirectories.
        Dim folder As String = _pathHelper.byl(path)

        result = 0

        result = EnsureDirectories(folder, label, False, False)

        If Not (retryMode) Then
            progressForm.Dispose()
            Return result
        End If

        ' useCache True here, so a folder already in the cache reports 1 without a listing
        ' request.
        result = ExistsInListing(folder, label, False, True)

        If result > 0 Then
            progressForm.Dispose()
            Return 1
        End If

        ' slowMode True sleeps _retryWaitMs / 3 after each level, e.g. 1000 ms for the default
        ' 3000.
        result = EnsureDirectories(folder, label, False, True)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Same flow as CheckFileExists but for a folder path; the first pass already uses retryMode to
    ''' decide on slow creation.
    ''' </summary>
    Public Function CheckPathExists(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal retryMode As Boolean = False) As Integer
        '           フォルダを確認・作成

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer = 0

        Application.DoEvents()

        result = EnsureDirectories(path, label, False, retryMode)

        If Not (retryMode) Then
            progressForm.Dispose()
            Return result
        End If

        result = ExistsInListing(path, label, False, True)

        If result > 0 Then
            progressForm.Dispose()
            Return 1
        End If

        result = EnsureDirectories(path, label, False, True)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Creates each level of a folder path from the top down. Example: /a/b splits into "", "a",
    ''' "b"; the blank piece is skipped and CreateDirectory runs for /a, then /a/b. Returns 1 unless
    ''' the last level fails, or -1 for a blank path.
    ''' </summary>
    Protected Function EnsureDirectories(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal slowMode As Boolean = False) As Integer
        '           フォルダー階層を上から順に作成する

        If path.Trim = "" Then
            Return -1
        End If

        path = NormalizeFolderPath(path)

        ' When the path starts with RootFolder that prefix is removed, since BuildFullUrl later
        ' puts RootFolder in front of paths that do not contain it.
        If path.IndexOf(_settings.RootFolder) = 0 Then
            path = _textUtil.RemovePrefix(path, _settings.RootFolder)
        End If

        path = NormalizeFolderPath(path)

        ' The trailing '/' is dropped so Split does not produce a final blank piece that would
        ' stand for the last level.
        path = _textUtil.RemoveSuffix(path, "/")

        Dim result As Integer
        Dim current As String
        Dim parts() As String = Split(path, "/")
        Dim index As Integer

        current = ""

        result = 0

        For index = 0 To (parts.Length - 1)
            Application.DoEvents()

            If parts(index).Trim <> "" Then

                ' Each level is built as an absolute '/'-rooted path so CreateDirectory can check
                ' it against the cache on its own.
                current = current & "/" & parts(index).Trim

                result = CreateDirectory(current, label, False)

                ' Failures on intermediate levels are passed over, because a level may already
                ' exist or be refused while deeper levels still succeed; only the deepest level
                ' decides the result.
                If (result < 0) And (index = (parts.Length - 1)) Then
                    Return result
                End If

                If (result < 0) AndAlso (_lastStatusCode = HttpStatusCode.MethodNotAllowed) AndAlso (_lastStatusCode = HttpStatusCode.Forbidden) Then
                    Return result
                End If

                If slowMode Then
                    _textUtil.Sleep(CInt(_retryWaitMs / 3))
                End If

            End If

        Next

        Return 1

    End Function

    ''' <summary>
    ''' Sends MKCOL for one folder unless the cache already proves it exists. Blank gives -1; "/" is
    ''' covered by the cache when caching is on, so no request is sent for the root.
    ''' </summary>
    Public Function CreateDirectory(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '           フォルダー存在確認キャッシュを使用してフォルダーが存在するかをチェック。
        '           存在していなければ、作成する

        If path.Trim = "" Then
            Return -1
        End If

        path = NormalizeFolderPath(path)

        ' A cache hit returns before the progress window is created, so cached folders cost no
        ' request and no window.
        If IsCachedDirectory(path) Then
            Return 1
        End If

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        Application.DoEvents()

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        ' ExecuteCommand passes back 0 when the server answers 405, 403 or 404; that 0 is returned
        ' as is and the folder is not cached.
        Dim result As Integer = ExecuteCommand("MKCOL", path, label)

        ' A negative result with 405 is taken to mean the folder already exists, and it is cached
        ' and reported as 1.
        If (result < 0) And (_lastStatusCode = HttpStatusCode.MethodNotAllowed) Then
            '   フォルダー既存
            AddDirectoryToCache(path)
            result = 1
        End If

        '   フォルダー存在確認キャッシュを更新
        If result > 0 Then
            AddDirectoryToCache(path)
        End If

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Deletes a remote folder with DELETE and, on success, drops it and everything under it from
    ''' the cache.
    ''' </summary>
    Public Function DeleteDirectory(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '           フォルダー削除

        Application.DoEvents()

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        If path.Trim = "" Then
            Return -1
        End If

        path = NormalizeFolderPath(path)

        Dim result As Integer = ExecuteCommand("DELETE", path, label)

        '   フォルダー存在確認キャッシュから削除
        If result > 0 Then
            ' Entries under the deleted folder are replaced by its parent so later prefix checks
            ' do not report the removed folder as existing.
            RemoveDirectoryFromCache(path)
        End If

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Looks up one file in its parent's listing; with splitting on, the first part of a split file
    ''' counts as a match. Pass an entries array to reuse an existing listing of the same folder.
    ''' </summary>
    Public Function GetEntry(ByVal path As String, Optional ByRef entry As RemoteEntry = Nothing, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByRef entries() As RemoteEntry = Nothing) As Integer
        '           指定されたファイル情報を返す
        Dim progressForm As HttpProgressForm
        Dim result As Integer

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        result = FindEntryInList(path, entry, True, label, False, entries)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Exact-name lookup without split-part matching, without a progress window and without a
    ''' label.
    ''' </summary>
    Public Function GetEntryByName(ByVal path As String, Optional ByRef entry As RemoteEntry = Nothing) As Integer

        Return FindEntryInList(path, entry, False, Nothing, False)

    End Function

    ''' <summary>
    ''' Finds a file entry (Kind 1) by comparing BuildSearchKey(path) with each entry's FullPath.
    ''' Returns 1 and fills entry on a match, 0 when not found or the folder is 404, and a negative
    ''' value when listing fails.
    ''' </summary>
    Protected Function FindEntryInList(ByVal path As String, Optional ByRef entry As RemoteEntry = Nothing, Optional ByVal matchSplit As Boolean = True, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByRef entries() As RemoteEntry = Nothing) As Integer
        '           ファイルの存在確認　一覧が渡されていない時は親フォルダの一覧を取得する

        If path.Trim = "" Then
            Return -1
        End If

        Dim result As Integer
        Dim searchKey As String
        Dim splitKey As String = ""
        Dim index As Integer

        result = 0

        Application.DoEvents()

        ' Backslashes let Path.GetDirectoryName split off the parent folder from a '/' path.
        path = path.Trim.Replace("/", "\")

        Dim folder As String = System.IO.Path.GetDirectoryName(path)

        folder = NormalizeFolderPath(folder)

        ' When the caller passes a variable holding Nothing, it receives the fetched listing ByRef
        ' and can pass it back for more lookups in the same folder without another request.
        If entries Is Nothing Then

            result = FetchEntries(folder, entries, label, False)

            If result < 0 Then

                If _lastStatusCode = HttpStatusCode.NotFound Then
                    Return 0
                End If

                Return result

            End If

        End If

        result = 0

        path = NormalizePath(path)

        ' The key is the '/'-rooted path with RootFolder included, which is the form
        ' ParseListingXml keeps in FullPath for most services.
        searchKey = BuildSearchKey(path)

        If entries IsNot Nothing Then

            For index = 0 To (entries.Length - 1)

                ' With SplitSizeMb 0 or matchSplit False, the plain name must match; otherwise
                ' only the first part name, key plus '-s' plus the part number formatted by bjn,
                ' is accepted as proof the split file exists.
                If _settings.SplitSizeMb = 0 Or Not matchSplit Then

                    If searchKey = entries(index).FullPath.Trim And entries(index).Kind = 1 Then
                        entry = entries(index)
                        Return 1
                    End If

                Else
                    splitKey = searchKey & "-s" & _textUtil.bjn("000001", 3)

                    If splitKey = entries(index).FullPath.Trim And entries(index).Kind = 1 Then
                        entry = entries(index)
                        Return 1
                    End If

                End If

            Next

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Checks whether a remote folder exists, optionally answering from the cache.
    ''' </summary>
    Public Function CheckItemExists(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal useCache As Boolean = True) As Integer
        '           フォルダーの存在

        Dim progressForm As HttpProgressForm

        progressForm = New HttpProgressForm

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Dim result As Integer = ExistsInListing(path, label, False, useCache)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Lists the folder itself and looks for an entry of Kind 2 whose FullPath equals the folder's
    ''' search key, since a Depth 1 PROPFIND response includes the requested folder. Returns 1
    ''' found, 0 not found, negative on other errors.
    ''' </summary>
    Protected Function ExistsInListing(ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal useCache As Boolean = True) As Integer
        '           フォルダーの存在

        Application.DoEvents()

        Dim result As Integer
        Dim searchKey As String
        Dim entries() As RemoteEntry = New RemoteEntry() {}
        Dim index As Integer

        result = 0

        path = NormalizeFolderPath(path)

        ' Checked only when useCache is True; ExecuteCommand and the retryMode paths pass False to
        ' force a real listing.
        If useCache AndAlso IsCachedDirectory(path) Then
            Return 1
        End If

        result = FetchEntries(path, entries, label, False)

        If result < 0 Then

            If _lastStatusCode = HttpStatusCode.NotFound Then
                Return 0
            End If

            ' A 400 answer is read as "not there" as well as 404, so neither becomes an error.
            If _lastStatusCode = HttpStatusCode.BadRequest Then
                Return 0
            End If

            Return result

        End If

        result = 0

        path = path.Trim

        searchKey = BuildSearchKey(path)

        For index = 0 To (entries.Length - 1)

            If searchKey = entries(index).FullPath.Trim And entries(index).Kind = 2 Then
                Return 1
            End If

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Sends DELETE or MKCOL with retries and returns 1, 0 or a negative code. Results of 0 or more
    ''' end the loop at once; 404, and 405 for MKCOL, also end it without counting an error, and
    ''' other failures wait _retryWaitMs and try again.
    ''' </summary>
    Protected Function ExecuteCommand(ByVal method As String, ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing) As Integer
        '   ファイルの操作　リトライ付き

        If path.Trim = "" Then
            Return -1
        End If

        Dim checkResult As Integer
        Dim result As Integer
        Dim savedTranslate As String
        Dim countError As Boolean = True
        Dim attempt As Integer

        result = 0
        checkResult = 0
        savedTranslate = _translateFlag

        ' The path is encoded here when EncodePaths is on, and SendFileOperation passes it through
        ' NormalizeRemotePath again before building the URL.
        path = NormalizeRemotePath(path, True)

        countError = True

        For attempt = 0 To (_attemptCount - 1)

            result = SendFileOperation(method, path, label)

            If result >= 0 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            ' A 403 on MKCOL is checked by listing without the cache: the folder found gives 1,
            ' otherwise -1, and no further attempts are made.
            If method = "MKCOL" And _lastStatusCode = HttpStatusCode.Forbidden Then

                checkResult = CheckItemExists(path, label, False, False)

                If checkResult > 0 Then
                    result = 1
                ElseIf checkResult = 0 Then
                    result = -1
                Else
                    result = -1
                End If

                _execCounter = _execCounter + 1
                countError = False
                Exit For

            End If

            If _lastStatusCode = HttpStatusCode.NotFound Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            ' MKCOL時　フォルダーが既に存在している
            If method = "MKCOL" And _lastStatusCode = HttpStatusCode.MethodNotAllowed Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            '   Translateヘッダーを再試行時に交互に変更
            If _translateFlag.Trim.ToUpper = "T" Then
                _translateFlag = "F"
            Else
                _translateFlag = "T"
            End If

            ' Between this count and the next attempt the Translate flag has been flipped, and it
            ' is read by UploadFile's PUT header, not by the DELETE or MKCOL request.
            _tryCounter = _tryCounter + 1

            ReportProgress("再トライ  待機中。。 " & _serviceName, label)
            _textUtil.Sleep(_retryWaitMs)
            ReportProgress("", label)

            LogError("★再トライ FileOperation cnt=" & CType((attempt + 1), String) & "  :rtExec=" & CType(result, String) & "  :StatusCode=" & _lastStatusCode)

        Next

        ' Early stops above clear countError, so only exhausted retries add to the error total.
        If (countError And (result < 0)) Then
            _errorTotal = _errorTotal + 1
        End If

        ' Restores the Translate flag saved before the loop so the alternation does not leak into
        ' later uploads.
        _translateFlag = savedTranslate

        ReportProgress("", label)

        Return result

    End Function

    ''' <summary>
    ''' Returns the listing as CSV text, or an empty string when the listing fails; a missing folder
    ''' gives the header line only.
    ''' </summary>
    Public Function ListFiles(ByVal path As String, Optional ByVal withTypes As Boolean = True, Optional ByVal showProgress As Boolean = True) As String
        '           ファイル一覧情報(CSV)

        Dim result As Integer
        Dim csv As String
        Dim entries() As RemoteEntry = New RemoteEntry() {}       ' ファイル一覧情報

        csv = ""

        result = 0

        result = FetchEntries(path, entries, Nothing, showProgress)

        If result < 0 Then
            Return ""
        End If

        csv = BuildListingCsv(entries, withTypes)
        Return csv

    End Function

    ''' <summary>
    ''' Lists a remote folder with retries at the fixed _retryWaitMs interval and returns the number
    ''' of entries, 0 for a missing folder, -99999 on cancel, or a negative failure code. The
    ''' entries array is filled ByRef and sorted by Name.
    ''' </summary>
    Public Function FetchEntries(ByVal path As String, ByRef entries() As RemoteEntry, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '           ファイル一覧取得　リトライ付き

        Dim progressForm As HttpProgressForm
        Dim result As Integer
        Dim countError As Boolean = True
        Dim attempt As Integer

        progressForm = New HttpProgressForm
        result = 0

        path = NormalizeFolderPath(path)

        If _progressVisible And showProgress Then
            progressForm.Show()
        End If

        Application.DoEvents()

        countError = True

        ' Each attempt goes through ReadFolderListing, which already turns 404 into 0, so that
        ' case ends here as success.
        For attempt = 0 To (_attemptCount - 1)

            result = ReadFolderListing(path, entries, label)

            If result >= 0 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            If _lastStatusCode = HttpStatusCode.NotFound Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            If _lastStatusCode = HttpStatusCode.BadRequest Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            ' Cancellation is checked only after a failed attempt, so a successful first attempt
            ' is never interrupted.
            If IsCancelRequested() Then
                Return -99999
            End If

            _tryCounter = _tryCounter + 1

            ReportProgress("再トライ  待機中。。", label)
            _textUtil.Sleep(_retryWaitMs)
            ReportProgress("", label)

            LogError("★再トライ GetFileList cnt=" & CType((attempt + 1), String) & "  :rtExec=" & CType(result, String) & "  :StatusCode=" & _lastStatusCode & vbCrLf & _lastError)
        Next

        If (countError And (result < 0)) Then
            _errorTotal = _errorTotal + 1
        End If

        ReportProgress("", label)

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Uploads a file whole or in parts. With splitting off, backups are rotated and the file is
    ''' sent whole. Otherwise the local file is cut, existing remote parts are rotated, and each
    ''' part is uploaded, verified by listing, paused after and deleted locally. Returns the part
    ''' count or the first failing code.
    ''' </summary>
    Public Function UploadInParts(ByVal remotePath As String, ByVal localPath As String, Optional ByVal generation As Integer = 0, Optional ByRef message As Object = Nothing) As Integer
        '   分割サイズを超えるファイルを分割してアップロードする

        Dim logText As String
        Dim result As Integer
        Dim checkResult As Integer
        Dim uploadResult As Integer
        Dim localPart As String
        Dim remotePart As String
        Dim entries() As RemoteEntry
        Dim remoteLocal As String = _textUtil.ReplaceText(remotePath, "/", "\")
        Dim extension As String
        Dim baseName As String
        Dim folder As String = System.IO.Path.GetDirectoryName(remoteLocal)

        baseName = System.IO.Path.GetFileNameWithoutExtension(remoteLocal)
        extension = System.IO.Path.GetExtension(remoteLocal)
        folder = _textUtil.ReplaceText(folder, "\", "/")

        entries = New RemoteEntry() {}
        remotePart = ""
        localPart = ""
        Dim partCount As Integer = 0
        logText = ""
        result = 0
        uploadResult = 0
        checkResult = 0

        Dim partNames() As String
        Dim fileName As String
        Dim maxParts As Integer
        Dim maxPart As Integer
        Dim rotateIndex As Integer
        Dim partIndex As Integer
        Dim attempt As Integer

        ' 分割不要ファイル
        If _settings.SplitSizeMb <= 0 Then
            result = RotateBackups(remotePath, generation, Nothing, False)
            If result < 0 Then
                Return -1
            End If
            Return UploadWithRetry(remotePath, localPath, Nothing, True)
        End If

        ' The size passed is SplitSizeMb * 1000, with the '-s' marker; the loop below reads parts
        ' from localPath plus the '-s' suffix it builds, so the split pieces must use the same
        ' names.
        partCount = _fileHelper.btv(localPath, _settings.SplitSizeMb * 1000, message, "-s")

        ' A count below 1 means the cut failed and the upload stops with -1 after logging.
        If partCount < 1 Then

            If Not IsNothing(message) Then

            Else
                MsgBox(message)
            End If

            LogError("FileUpLoad分割 エラー " & message)

            Return -1

        End If

        '   分割数の上限
        maxParts = CInt((10 ^ 3) - 1)

        ' CInt(10 ^ 3 - 1) is 999; a file needing more parts is refused with a dialog before
        ' anything is sent or rotated.
        If partCount > maxParts Then
            MessageBox.Show("分割数が多すぎる為に、送信できません。" & vbCrLf & vbCrLf & "分割数= " & partCount & vbCrLf & vbCrLf & "最大分割数= " & maxParts & vbCrLf & "分割サイズ=" & _settings.SplitSizeMb & " Mb", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return -1
        End If

        ' The target folder listing is needed to find how many parts the previous upload left, so
        ' each one can be moved to a backup.
        result = FetchEntries(folder, entries, Nothing, False)

        If result < 1 Then
            LogError("FileUpLoad分割 エラー(リスト取得エラー) ")
            Return result
        End If

        maxPart = 0
        partNames = New String() {}
        fileName = baseName & extension

        '   既存の分割ファイルのバックアップ世代を繰り下げる
        maxPart = CollectSplitParts(entries, fileName, partNames, 0)

        ' Rotation uses the old part count, not the new one, so parts beyond the new count are
        ' also moved to backups and do not linger as live parts.
        For rotateIndex = 1 To maxPart
            remotePart = remotePath & "-s" & _textUtil.bjn("00000" & rotateIndex.ToString, 3)
            result = RotateBackups(remotePart, generation, Nothing, False)
            If result < 0 Then
                Return -1
            End If
        Next

        For partIndex = 1 To partCount

            remotePart = remotePath & "-s" & _textUtil.bjn("00000" & partIndex.ToString, 3)
            localPart = localPath & "-s" & _textUtil.bjn("00000" & partIndex.ToString, 3)

            ' The counter runs from 0 to _checkRetryCount, but the exits below allow
            ' _checkRetryCount upload rounds; e.g. with 5, a part still failing the size check on
            ' round index 4 returns -2.
            For attempt = 0 To _checkRetryCount

                ' An upload error ends the whole method at once, leaving any later local parts on
                ' disk.
                uploadResult = UploadWithRetry(remotePart, localPart, Nothing, True)

                If uploadResult < 0 Then
                    Return uploadResult
                End If

                ' With checking turned off, one successful upload is enough and no listing is
                ' made.
                If _checkRetryCount = 0 Then
                    Exit For
                End If

                '   アップロード結果の確認
                checkResult = VerifyUploadedFile(remotePart, localPart)

                If checkResult > 0 Then

                    If attempt = 0 Then
                        logText = "アップロードチェック成功：K =" & attempt & "    " & remotePart
                    Else
                        logText = "アップロードチェック成功：★ K =" & attempt & "    " & remotePart
                    End If

                    LogDebug(logText, True)
                    Exit For

                End If

                ' A rename means the server kept an older copy under the original name, so another
                ' upload would not help and the method stops with -1.
                If checkResult = -1 Then
                    logText = "アップロードチェックエラー：K=" & attempt & "   重複ファイルがリネームされていた。  " & remotePart

                    AppendError(logText)
                    LogErrorQuiet(logText)
                    Return checkResult
                End If

                ' Size mismatch and absence are retried by uploading the same part again until the
                ' last round, whose failure is returned.
                If checkResult = -2 Then

                    If attempt >= (_checkRetryCount - 1) Then
                        logText = "アップロードチェックエラー：K=" & attempt & "   ファイルサイズが異なっていた。  " & remotePart

                        AppendError(logText)
                        LogErrorQuiet(logText)
                        Return checkResult
                    End If

                ElseIf checkResult = -3 Then

                    If attempt >= (_checkRetryCount - 1) Then
                        logText = "アップロードチェックエラー：K=" & attempt & "   アップロードされていなかった。  " & remotePart

                        AppendError(logText)
                        LogErrorQuiet(logText)
                        Return checkResult
                    End If

                Else
                    ' Any other code, such as -9 when the folder cannot be listed, stops at once.
                    logText = "アップロードチェックエラー：K=" & attempt & "   ファイル取得に失敗。その他エラー   " & remotePart

                    AppendError(logText)
                    LogErrorQuiet(logText)
                    Return checkResult

                End If

                If attempt >= (_checkRetryCount - 1) Then
                    Exit For
                End If

            Next

            ' The pause runs after every part, including the last one, before the local part is
            ' deleted.
            If _pauseSeconds > 0 Then
                _textUtil.Sleep(_pauseSeconds * 1000)
            End If

            '   分割したローカルファイルを削除
            Try
                ' Failure to delete a local part is ignored so it does not turn a finished upload
                ' into an error.
                System.IO.File.Delete(localPart)
            Catch ex As Exception
            End Try

        Next

        Return partCount

    End Function

    ''' <summary>
    ''' Uploads one local file to the matching relative folder under remoteFolder. Example: root
    ''' C:\src, file C:\src\a\b.txt, remoteFolder bk gives folder /bk/a/ and remote path
    ''' /bk/a/b.txt, after the folders are created.
    ''' </summary>
    Public Function UploadToFolder(ByVal localRoot As String, ByVal localFile As String, ByVal remoteFolder As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   ローカルのフォルダ構成を保ってアップロードする

        localRoot = _textUtil.RemoveSuffix(localRoot, "\")

        Dim result As Integer
        Dim remotePath As String
        Dim folder As String = System.IO.Path.GetDirectoryName(localFile)

        remotePath = System.IO.Path.GetFileName(localFile)

        ' Replace removes every occurrence of the root text, not only the leading one.
        folder = folder.Replace(localRoot, "")

        ' Joining with extra '/' on both sides and then collapsing guarantees one '/' between
        ' pieces, whatever slashes the inputs carried.
        folder = CollapseSlashesCore("/" & remoteFolder.Replace("\", "/") & "/" & folder.Replace("\", "/") & "/", "/")

        result = 0

        result = EnsureDirectories(folder, label, False, False)

        If result < 0 Then
            Return result
        End If

        remotePath = folder & "/" & remotePath

        ' The folder already ends with '/', so the join makes '//' and the collapse brings it back
        ' to one.
        remotePath = CollapseSlashesCore(remotePath.Replace("\", "/").Trim, "/")

        result = UploadWithRetry(remotePath, localFile, label, showProgress)

        Return result

    End Function

    ''' <summary>
    ''' Uploads one file with retries whose timeout grows and whose wait lengthens each attempt.
    ''' Stops early on success, -999, -9 or 404; returns -99999 on cancel.
    ''' </summary>
    Public Function UploadWithRetry(ByVal remotePath As String, ByVal localPath As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   アップロード　リトライ付き

        Dim result As Integer
        Dim countError As Boolean = True
        Dim timeoutStep As Integer
        Dim baseTimeout As Integer = 0
        Dim baseWait As Integer
        Dim waitStep As Integer
        Dim attempt As Integer

        result = 0
        timeoutStep = 0
        baseWait = 0
        waitStep = 0

        remotePath = NormalizePath(remotePath)

        If _attemptCount > 1 Then

            ' Example with the defaults 300000 ms and 5 attempts: base 60000 and step 75000, so
            ' attempts get 60000, 135000, 210000, 285000 and 360000 ms, which UploadFile then
            ' scales by file size.
            baseTimeout = CInt(_requestTimeoutMs / 5)
            timeoutStep = CInt(_requestTimeoutMs / (_attemptCount - 1))

            ' Example: a 3000 ms wait gives base 1500 and step 375, so the waits after failed
            ' attempts are 1500, 1875, 2250, 2625 and 3000 ms.
            baseWait = CInt(_retryWaitMs / 2)
            waitStep = CInt(baseWait / (_attemptCount - 1))

        Else
            baseTimeout = _requestTimeoutMs
            timeoutStep = 0
            baseWait = _retryWaitMs
            waitStep = 0
        End If

        countError = True

        For attempt = 0 To (_attemptCount - 1)

            If IsCancelRequested() Then
                Return -99999
            End If

            ' The timeout passed here is only a starting value; UploadFile multiplies it by file
            ' size in units of 10,000,000 bytes and clamps the result.
            result = UploadFile(remotePath, localPath, label, showProgress, baseTimeout + (timeoutStep * attempt))

            If result >= 0 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            '   メモリ不足
            If result = -999 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            '   アップロード元ファイル不存在・サイズ超過
            If result = -9 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            ' 404 is read as a target path that will not appear by retrying, so the loop ends
            ' without counting an error.
            If _lastStatusCode = HttpStatusCode.NotFound Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            _tryCounter = _tryCounter + 1
            ReportProgress("再トライ  待機中。。", label)

            _textUtil.Sleep(baseWait + (waitStep * attempt))

            ReportProgress("", label)

            ' The quiet log variant is used so retries never pop up an error dialog, even when
            ' ShowErrorDialog is on.
            LogErrorQuiet("★再トライ FileUpload 回数=" & CType((attempt + 1), String) & "  :rtExec=" & CType(result, String) & "  :StatusCode=" & _lastStatusCode & "： " & remotePath & vbCrLf & _lastError)

        Next

        If (countError And (result < 0)) Then
            _errorTotal = _errorTotal + 1
        End If

        ReportProgress("", label)

        Return result

    End Function

    ''' <summary>
    ''' Downloads a file, joining it from parts when splitting is on. Generation N reads the '_bN'
    ''' copies of the file or of every part. Before any download, every part number from 1 to the
    ''' highest is checked to be present. Returns the part count, or a negative code.
    ''' </summary>
    Public Function DownloadInParts(ByVal remotePath As String, ByVal localPath As String, Optional ByVal generation As Integer = 0, Optional ByRef message As Object = Nothing) As Integer
        '   分割ファイルをダウンロードして結合する

        Application.DoEvents()

        Dim joinedFile As System.IO.FileInfo
        Dim result As Integer
        Dim errorText As String
        Dim localPart As String
        Dim remotePart As String
        Dim partNames() As String
        Dim fileName As String
        Dim entries() As RemoteEntry
        Dim localExtension As String
        Dim localName As String
        Dim localFolder As String
        Dim remoteLocal As String
        Dim remoteExtension As String
        Dim remoteName As String
        Dim remoteFolder As String
        Dim maxPart As Integer
        Dim found As Boolean
        Dim partIndex As Integer
        Dim expectedName As String
        Dim nameIndex As Integer

        ' Whole-file mode: the generation suffix is added to the remote path only, and the local
        ' name stays as given.
        If _settings.SplitSizeMb <= 0 Then
            If generation > 0 Then
                remotePath = remotePath & "_b" & generation.ToString
            End If

            ' 分割不要ファイル
            Return DownloadFile(remotePath, localPath, Nothing, True)
        End If

        localFolder = System.IO.Path.GetDirectoryName(localPath)
        localName = System.IO.Path.GetFileNameWithoutExtension(localPath)
        localExtension = System.IO.Path.GetExtension(localPath)

        remoteLocal = _textUtil.ReplaceText(remotePath, "/", "\")
        remoteFolder = System.IO.Path.GetDirectoryName(remoteLocal)
        remoteName = System.IO.Path.GetFileNameWithoutExtension(remoteLocal)
        remoteExtension = System.IO.Path.GetExtension(remoteLocal)
        remoteFolder = _textUtil.ReplaceText(remoteFolder, "\", "/")

        fileName = remoteName & remoteExtension

        entries = New RemoteEntry() {}
        partNames = New String() {}
        maxPart = 0
        result = 0
        remotePart = ""
        errorText = ""

        ' showProgress True here, so the folder listing may open the progress window even though
        ' the part downloads below pass their own flag.
        result = FetchEntries(remoteFolder, entries, Nothing, True)

        If result < 1 Then
            LogError("FileDownLoad分割 エラー(リスト取得エラー)  " & message)
            Return result
        End If

        ' Only parts of the requested generation count; 0 or less means no such file exists and
        ' nothing is downloaded.
        maxPart = CollectSplitParts(entries, fileName, partNames, generation)

        If maxPart <= 0 Then
            errorText = "FileDownLoad分割 エラー(Get最大分割数) ファイルが存在していなかった。" & vbCrLf & remotePath
            LogError(errorText)

            If Not IsNothing(message) Then
                message = errorText
            End If
            Return -1
        End If

        '   分割ファイルに欠番がないか確認
        For partIndex = 1 To maxPart
            ' Example: highest part 3 with only parts 1 and 3 listed stops with "part missing"
            ' before any download, so a partial file is never joined.
            found = False
            expectedName = fileName & "-s" & _textUtil.bjn("00000" & partIndex.ToString, 3)

            If generation > 0 Then
                expectedName = expectedName & "_b" & generation.ToString
            End If

            For nameIndex = 0 To (partNames.Length - 1)

                If partNames(nameIndex) = expectedName Then
                    found = True
                    Exit For
                End If

            Next

            If Not (found) Then

                errorText = "FileDownLoad分割 エラー(分割ファイルに欠番があります。)" & vbCrLf & "欠番ファイル名=" & expectedName

                If Not IsNothing(message) Then
                    message = errorText
                Else
                    MessageBox.Show(errorText, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If

                LogError("FileDownLoad分割 エラー  " & errorText)

                Return -1

            End If

        Next

        remotePart = ""
        localPart = ""

        ' Remote part names carry the generation suffix, but local parts do not, because the
        ' joiner reads localPath plus the '-s' suffix.
        For partIndex = 1 To maxPart

            remotePart = remotePath & "-s" & _textUtil.bjn("00000" & partIndex.ToString, 3)

            If generation > 0 Then
                remotePart = remotePart & "_b" & generation.ToString
            End If

            localPart = localPath & "-s" & _textUtil.bjn("00000" & partIndex.ToString, 3)

            result = DownloadFile(remotePart, localPart, Nothing, True)

            If result < 1 Then
                Return result
            End If

            If _pauseSeconds > 0 Then
                _textUtil.Sleep(_pauseSeconds * 1000)
            End If

        Next

        ' ファイルを結合する
        result = _fileHelper.btw(localPath, maxPart, message, "-s")

        ' The parts are joined by _fileHelper.btw; a negative result ends with -1 and leaves the
        ' parts on disk.
        If result < 0 Then
            LogError("FileDownLoad分割 エラー（ファイル結合エラー）" & localPath & message)
            Return -1
        End If

        joinedFile = New System.IO.FileInfo(localPath)

        ' A zero-length result triggers one more join after a one-second sleep; its length is not
        ' checked again.
        If joinedFile.Length < 1 Then
            LogError("FileDownLoad分割 エラー（結合サイズゼロ：再挑戦）  " & localPath)
            _textUtil.Sleep(1000)
            result = _fileHelper.btw(localPath, maxPart, message, "-s")

            If result < 0 Then
                LogError("FileDownLoad分割 エラー（ファイル結合エラー２）" & localPath & message)
                Return -1
            End If

        End If

        Return maxPart

    End Function

    ''' <summary>
    ''' Downloads a remote file to the same relative location under localRoot, creating local
    ''' folders first. Example: remote /bk/a/b.txt with root /bk/ and localRoot C:\dst gives
    ''' C:\dst\a\b.txt.
    ''' </summary>
    Public Function DownloadToFolder(ByVal localRoot As String, ByVal remotePath As String, ByVal remoteRoot As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   リモートのフォルダ構成を保ってダウンロードする

        Application.DoEvents()

        remotePath = NormalizePath(remotePath)
        remoteRoot = NormalizeFolderPath(remoteRoot)

        Dim result As Integer
        ' Removes every occurrence of the normalized root text, which ends with '/', so the rest
        ' is relative.
        Dim relative As String = remotePath.Replace(remoteRoot, "")
        Dim localPath As String = localRoot & "\" & relative

        localPath = _fileHelper.NormalizePath(localPath.Replace("/", "\"))

        Dim folder As String = System.IO.Path.GetDirectoryName(localPath)

        ' The trailing backslash makes CreateDirectory build the full folder chain before the file
        ' stream is opened.
        System.IO.Directory.CreateDirectory(folder & "\")

        result = DownloadFile(remotePath, localPath, label, showProgress)

        Return result

    End Function

    ''' <summary>
    ''' Downloads one file with retries whose timeout grows per attempt; only success and 404 end
    ''' the loop early, and a cancel request returns -99999 before an attempt.
    ''' </summary>
    Public Function DownloadFile(ByVal remotePath As String, ByVal localPath As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True) As Integer
        '   ダウンロード　リトライ付き

        Dim result As Integer
        Dim countError As Boolean = True
        Dim timeoutStep As Integer
        Dim baseTimeout As Integer = 0
        Dim baseWait As Integer
        Dim waitStep As Integer
        Dim attempt As Integer

        result = 0
        timeoutStep = 0
        baseWait = 0
        waitStep = 0

        remotePath = NormalizePath(remotePath)

        Application.DoEvents()

        If _attemptCount > 1 Then

            baseTimeout = CInt(_requestTimeoutMs / 5)
            timeoutStep = CInt(_requestTimeoutMs / (_attemptCount - 1))

            ' The wait base is a fifth of _retryWaitMs, shorter than for uploads; with 3000 ms and
            ' 5 attempts the waits are 600, 750, 900, 1050 and 1200 ms.
            baseWait = CInt(_retryWaitMs / 5)
            waitStep = CInt(baseWait / (_attemptCount - 1))

        Else
            baseTimeout = _requestTimeoutMs
            timeoutStep = 0
            baseWait = _retryWaitMs
            waitStep = 0
        End If

        countError = True

        For attempt = 0 To (_attemptCount - 1)

            If IsCancelRequested() Then
                Return -99999
            End If

            ' Each attempt overwrites localPath from scratch, since DownloadFileOnce opens it with
            ' FileMode.Create.
            result = DownloadFileOnce(remotePath, localPath, label, showProgress, baseTimeout + (timeoutStep * attempt))

            If result >= 0 Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            If _lastStatusCode = HttpStatusCode.NotFound Then
                _execCounter = _execCounter + 1
                countError = False
                Exit For
            End If

            _tryCounter = _tryCounter + 1

            ReportProgress("再トライ  待機中。。", label)
            _textUtil.Sleep(baseWait + (waitStep * attempt))
            ReportProgress("", label)

            LogErrorQuiet("★再トライ FileDownload cnt=" & CType((attempt + 1), String) & "  :rtExec=" & CType(result, String) & "  :StatusCode=" & _lastStatusCode & vbCrLf & _lastError)

        Next

        If (countError And (result < 0)) Then
            _errorTotal = _errorTotal + 1
        End If

        ReportProgress("", label)

        Return result

    End Function

    ''' <summary>
    ''' The header's __ suffixes are added only when withTypes is True; data rows are the same in
    ''' both forms. Modified time uses a fixed format and created time the default DateTime text.
    ''' </summary>
    Public Function BuildListingCsv(ByRef entries() As RemoteEntry, Optional ByVal withTypes As Boolean = True) As String
        '           ファイル一覧をCSVにする
        Dim csv As String = ""

        If withTypes Then
            csv = "Dir__L_3,FileName__S,サイズ__C,更新日__D,作成日__D" & vbCrLf
        Else
            csv = "Dir,FileName,サイズ,更新日,作成日" & vbCrLf
        End If

        Dim index As Integer

        For index = 0 To (entries.Length - 1)
            ' Fields are joined with commas without quoting, so a name containing a comma adds a
            ' column in that row.
            csv = csv & entries(index).Kind.ToString & "," & entries(index).Name & "," & entries(index).Size.ToString & "," & entries(index).ModifiedAt.ToString("yyyy/MM/dd HH:mm:ss") & "," & entries(index).CreatedAt.ToString & vbCrLf
        Next

        Return csv

    End Function

    ''' <summary>
    ''' Single-entry form of the listing CSV, with the same header choice and row layout.
    ''' </summary>
    Public Function BuildListingCsv(ByRef entry As RemoteEntry, Optional ByVal withTypes As Boolean = True) As String
        '           ファイル情報をCSVにする
        Dim csv As String = ""

        If withTypes Then
            csv = "Dir__L_3,FileName__S,サイズ__C,更新日__D,作成日__D" & vbCrLf
        Else
            csv = "Dir,FileName,サイズ,更新日,作成日" & vbCrLf
        End If

        csv = csv & entry.Kind.ToString & "," & entry.Name & "," & entry.Size.ToString & "," & entry.ModifiedAt.ToString("yyyy/MM/dd HH:mm:ss") & "," & entry.CreatedAt.ToString & vbCrLf

        Return csv

    End Function

    ''' <summary>
    ''' Adds FullPath, SourcePath and ContentType columns, formats sizes with "#0", and puts a space
    ''' after the comma before each date.
    ''' </summary>
    Public Function BuildDetailedCsv(ByRef entries() As RemoteEntry, Optional ByVal withTypes As Boolean = True) As String
        '           ファイル一覧をパス情報付きのCSVにする
        Dim csv As String = ""

        If withTypes Then
            csv = "Dir__L_3,FileName__S,サイズ__C,更新日,作成日,FullPath__S,OrgFullPath__s,contenttype__S" & vbCrLf
        Else
            csv = "Dir,FileName,サイズ,更新日,作成日,FullPath,OrgFullPath,contenttype" & vbCrLf
        End If

        Dim index As Integer

        For index = 0 To (entries.Length - 1)
            csv = csv & entries(index).Kind.ToString & "," & entries(index).Name & "," & entries(index).Size.ToString("#0") & ", " & entries(index).ModifiedAt.ToString("yyyy/MM/dd HH:mm:ss") & ", " & entries(index).CreatedAt.ToString("yyyy/MM/dd HH:mm:ss") & "," & entries(index).FullPath & "," & entries(index).SourcePath & "," & entries(index).ContentType & vbCrLf
        Next

        Return csv

    End Function

    ''' <summary>
    ''' Lists the root path as a connection test. 1 for any answer that lists or finds no folder, -1
    ''' with the error text otherwise. Dialogs appear only when message is Nothing on entry.
    ''' </summary>
    Protected Function TestConnection(Optional ByRef message As Object = Nothing) As Integer
        '           接続テスト　ルートフォルダの一覧を取得する

        Application.DoEvents()

        Dim showResult As Boolean
        Dim result As Integer
        Dim entries() As RemoteEntry
        Dim folder As String = "/"

        entries = New RemoteEntry(-1) {}

        result = 0
        showResult = False

        '   結果の受け取り先が無い時は画面に表示する
        If Not IsNothing(message) Then
            showResult = False
        Else
            showResult = True
        End If

        ' The caller's variable is set to an empty string before the request, so on success it
        ' holds "" rather than its old value.
        message = ""

        ' No retry wrapper: one failed request counts as a failed connection.
        result = ReadFolderListing(folder, entries, Nothing)

        If result > 0 Then
            message = ""
            If showResult Then
                MessageBox.Show("接続 成功", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If
            Return 1
        End If

        ' A 404 arrives here as 0 through ReadFolderListing, so reaching the server without
        ' finding the folder still counts as connected.
        If result = 0 Then
            message = ""
            If showResult Then
                MessageBox.Show("接続 成功 フォルダが見つかりません。", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If
            Return 1
        End If

        message = _lastError

        If showResult Then
            MessageBox.Show("接続失敗" & vbCrLf & "err=" & message, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Sends one MOVE or COPY request and returns 1 or -1, leaving the status code in
    ''' _lastStatusCode for MoveOrCopyFile to read.
    ''' </summary>
    Protected Function RenameFile(ByVal source As String, ByVal destination As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal method As String = MethodMove) As Integer
        '           MOVE / COPY 命令を送信する

        Application.DoEvents()

        Dim memory As Long
        Dim result As Integer
        Dim startTick As Integer = 0

        result = 0

        memory = 0
        memory = GC.GetTotalMemory(False)

        ' Collecting twice with a finalizer wait between frees objects released by finalizers
        ' before the request; the memory figure itself is not used in this method.
        GC.Collect()

        GC.WaitForPendingFinalizers()

        GC.Collect()

        memory = GC.GetTotalMemory(False)

        ' Both ends are normalized and encoded, then URL-escaped, because the Destination header
        ' needs the same full escaped URL form as the request target.
        source = NormalizeRemotePath(source, True)

        destination = NormalizeRemotePath(destination, True)

        source = EscapeRemoteName(source)

        destination = EscapeRemoteName(destination)

        Dim destinationUrl As String
        Dim sourceUrl As String = BuildFullUrl(source)

        destinationUrl = BuildFullUrl(destination)

        _lastStatusCode = 0

        ReportProgress("ファイル名変更 開始 File= " & DecodeUrlPath(source) & " --> " & DecodeUrlPath(destination), label)

        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Dim errorResponse As System.Net.HttpWebResponse

        Try

            ResetRequestState()

            ' Masking with 2147483647 clears the sign bit so tick values stay non-negative for the
            ' elapsed-time subtraction.
            startTick = Environment.TickCount And 2147483647

            LogDebug("FileMove Src " & sourceUrl, False)

            LogDebug("FileMove Dst " & destinationUrl, False)

            request = DirectCast(WebRequest.Create(sourceUrl), System.Net.HttpWebRequest)

            ' PreAuthenticate lets the framework send known credentials with later requests to the
            ' same server instead of waiting for a challenge each time.
            request.PreAuthenticate = True

            request.Method = method

            ApplyProxySettings(request)
            request.Headers.Add("Destination", destinationUrl)

            ' Overwrite T lets the server replace an existing destination, which RotateBackups
            ' relies on when shifting generations.
            request.Headers.Add("Overwrite", "T")

            request.Timeout = _requestTimeoutMs

            response = DirectCast(request.GetResponse, System.Net.HttpWebResponse)
            _lastStatusCode = response.StatusCode

            response.Close()
            response = Nothing

            _elapsedMs = (Environment.TickCount And 2147483647) - startTick

            ReportProgress("ファイル名変更 成功 File= " & DecodeUrlPath(source) & " --> " & DecodeUrlPath(destination), label)

            result = 1

        Catch webError As System.Net.WebException

            ' Only protocol errors carry an HTTP response; other failures leave _lastStatusCode at
            ' 0, which no retry loop treats as a stop code.
            If webError.Status = WebExceptionStatus.ProtocolError Then
                errorResponse = DirectCast(webError.Response, System.Net.HttpWebResponse)

                _lastStatusCode = errorResponse.StatusCode
                errorResponse.Close()

                _lastError = ("通信エラー(exh) on _FileMove(1) Method=" & method & "  Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(source) & " --> " & DecodeUrlPath(destination) & vbCrLf & webError.Message)

                LogError(_lastError)

            Else
                _lastError = ("通信エラー(exh) on _FileMove(2) Method=" & method & "  Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(source) & " --> " & DecodeUrlPath(destination) & vbCrLf & webError.Message)

                LogError(_lastError)

            End If

            ReportProgress("ファイル名変更 失敗  Code=" & _lastStatusCode.ToString, label)

            result = -1

        Catch ex As Exception

            _lastError = ("通信エラー(ex) on _FileMove(3)" & vbCrLf & "File=" & DecodeUrlPath(source) & " --> " & DecodeUrlPath(destination) & vbCrLf & ex.Message)

            LogError(_lastError)

            ReportProgress("ファイル名変更 失敗  Code=" & _lastStatusCode.ToString, label)

            result = -1

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Sends one DELETE or MKCOL request. Returns 1 on success, 0 for 405, 403 or 404, and also for
    ''' 409 under one service key, and -1 for other failures, which the retry loop treats as
    ''' retryable.
    ''' </summary>
    Protected Function SendFileOperation(ByVal method As String, ByVal path As String, Optional ByRef label As System.Windows.Forms.Label = Nothing) As Integer
        '           DELETE / MKCOL 命令を送信する

        Dim memory As Long
        Dim result As Integer
        Dim startTick As Integer = 0

        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Dim errorResponse As System.Net.HttpWebResponse

        result = 0
        memory = 0

        memory = GC.GetTotalMemory(False)

        GC.Collect()

        GC.WaitForPendingFinalizers()

        GC.Collect()

        memory = GC.GetTotalMemory(False)

        path = NormalizeRemotePath(path, True)

        path = EscapeRemoteName(path)

        Dim url As String

        url = BuildFullUrl(path)

        _lastStatusCode = 0

        ReportProgress("ファイル操作 開始 cnd=" & method & "  File= " & DecodeUrlPath(path), label)

        Try

            ResetRequestState()
            startTick = Environment.TickCount And 2147483647

            LogDebug("FileOperation " & url, False)

            request = DirectCast(WebRequest.Create(url), System.Net.HttpWebRequest)

            request.Method = method

            ApplyProxySettings(request)

            ' Always sends Translate F, whatever value _translateFlag holds.
            request.Headers.Add("Translate: F")

            request.Timeout = _requestTimeoutMs

            response = DirectCast(request.GetResponse, System.Net.HttpWebResponse)
            _lastStatusCode = response.StatusCode

            response.Close()
            response = Nothing

            _elapsedMs = (Environment.TickCount And 2147483647) - startTick

            ReportProgress("ファイル操作 成功 cnd=" & method & "  File= " & DecodeUrlPath(path), label)

            result = 1

        Catch webError As System.Net.WebException

            result = -1

            If (webError.Status = WebExceptionStatus.ProtocolError) Then

                errorResponse = DirectCast(webError.Response, System.Net.HttpWebResponse)

                _lastStatusCode = errorResponse.StatusCode
                errorResponse.Close()

                ' These statuses return 0 without setting _lastError or logging, so callers see
                ' success but can still read the code in _lastStatusCode.
                If errorResponse.StatusCode = HttpStatusCode.MethodNotAllowed Then

                    result = 0

                ElseIf _lastStatusCode = HttpStatusCode.Forbidden Then

                    result = 0

                ElseIf _lastStatusCode = HttpStatusCode.NotFound Then

                    result = 0

                ElseIf (_lastStatusCode = HttpStatusCode.Conflict) And (_serviceName = "4shared") Then

                    result = 0

                Else

                    _lastError = ("通信エラー(exh) on _FileOperation Cmd=" & method & "  Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(path) & vbCrLf & webError.Message)
                    LogError(_lastError)

                    ReportProgress("ファイル操作 通信エラー cnd=" & method & " Code=" & _lastStatusCode.ToString & "  File= " & DecodeUrlPath(path), label)

                    result = -1

                End If

            Else

                _lastError = ("通信エラー(exh) on _FileOperation Cmd=" & method & "  Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(path) & vbCrLf & webError.Message)

                LogError(_lastError)

                ReportProgress("ファイル操作 通信エラー cnd=" & method & " Code=" & _lastStatusCode.ToString & "  File= " & DecodeUrlPath(path), label)

                result = -1

            End If

        Catch ex As Exception

            _lastError = ("通信エラー(ex) on _FileOperation Cmd=" & method & vbCrLf & "File=" & DecodeUrlPath(path) & vbCrLf & ex.Message)

            LogError(_lastError)

            ReportProgress("ファイル操作 通信エラー cnd=" & method & " Code=" & _lastStatusCode.ToString & "  File= " & DecodeUrlPath(path), label)

            result = -1

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Sends PROPFIND with Depth 1 for a folder, parses the XML into entries and sorts them.
    ''' Returns the entry count, 0 for 404 and -1 for other failures.
    ''' </summary>
    Protected Function ReadFolderListing(ByVal path As String, ByRef entries() As RemoteEntry, Optional ByRef label As System.Windows.Forms.Label = Nothing) As Integer
        '           PROPFIND でフォルダ内のファイル一覧を取得する

        Dim memory As Long
        Dim parsedCount As Integer
        Dim result As Integer
        Dim startTick As Integer = 0

        result = 0
        parsedCount = 0
        memory = 0

        Application.DoEvents()

        ' The folder path is normalized with a trailing '/', encoded if enabled, then URL-escaped
        ' before BuildFullUrl adds base and root.
        path = NormalizeFolderPathWithSlash(path, True)
        path = EscapeRemoteName(path)

        Dim url As String = BuildFullUrl(path)

        ' A '/' is appended unless _textUtil.bjn(url, 1) already yields '/'.
        If _textUtil.bjn(url, 1) <> "/" Then
            url = url & "/"
        End If

        _lastStatusCode = 0

        memory = GC.GetTotalMemory(False)

        GC.Collect()

        GC.WaitForPendingFinalizers()

        GC.Collect()

        memory = GC.GetTotalMemory(False)

        Try
            ReportProgress("ファイルリスト 取得開始   Folder= " & DecodeUrlPath(path), label)

            ResetRequestState()
            startTick = Environment.TickCount And 2147483647

            LogDebug("GetFileList " & url, False)

            Dim request As System.Net.HttpWebRequest
            request = DirectCast(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

            request.Method = "PROPFIND"

            ApplyProxySettings(request)

            ' Depth 1 asks for the folder and its direct children only, so each listing is one
            ' level deep.
            request.Headers.Add("Depth", "1")

            request.Timeout = _requestTimeoutMs

            Dim response As System.Net.HttpWebResponse
            response = DirectCast(request.GetResponse, System.Net.HttpWebResponse)
            _lastStatusCode = response.StatusCode

            Dim responseStream As IO.Stream
            responseStream = response.GetResponseStream

            Dim reader As IO.StreamReader
            reader = New IO.StreamReader(responseStream, System.Text.Encoding.UTF8)

            Dim body As String
            body = reader.ReadToEnd()

            reader.Close()
            responseStream.Close()
            response.Close()

            response = Nothing

            _responseBody = body

            ' The escaped, possibly encoded path is passed in; ParseListingXml URL-decodes and
            ' decodes it to match the hrefs in the response.
            parsedCount = ParseListingXml(body, path, entries)

            _elapsedMs = (Environment.TickCount And 2147483647) - startTick
            ReportProgress("ファイルリスト 取得成功   Folder= " & DecodeUrlPath(path), label)

            result = parsedCount

        Catch webError As System.Net.WebException

            If webError.Status = WebExceptionStatus.ProtocolError Then

                Dim errorResponse As System.Net.HttpWebResponse
                errorResponse = DirectCast(webError.Response, System.Net.HttpWebResponse)
                _lastStatusCode = errorResponse.StatusCode
                errorResponse.Close()

                ' 404 becomes 0 without an error message, so a missing folder looks like an empty
                ' one to every caller.
                If _lastStatusCode = HttpStatusCode.NotFound Then

                    result = 0

                Else

                    _lastError = ("通信エラー(exh) on _GetFileList Code=" & _lastStatusCode.ToString & vbCrLf & "Folder=" & DecodeUrlPath(path) & vbCrLf & webError.Message)
                    LogError(_lastError)

                    ReportProgress("ファイルリスト 取得通信エラー " & _lastStatusCode.ToString & " Folder= " & DecodeUrlPath(path), label)

                    result = -1

                End If

            Else

                _lastError = ("通信エラー(exh) on _GetFileList Code=" & _lastStatusCode.ToString & vbCrLf & "Folder=" & DecodeUrlPath(path) & vbCrLf & webError.Message)
                LogError(_lastError)

                ReportProgress("ファイルリスト 取得通信エラー " & _lastStatusCode.ToString & " Folder= " & DecodeUrlPath(path), label)

                result = -1

            End If

        Catch ex As Exception

            _lastError = ("通信エラー(ex) on _GetFileList Code=" & _lastStatusCode.ToString & vbCrLf & "Folder=" & DecodeUrlPath(path) & vbCrLf & ex.Message)

            LogError(_lastError)

            ReportProgress("ファイルリスト 取得通信エラー " & _lastStatusCode.ToString & " Folder= " & DecodeUrlPath(path), label)

            result = -1

        End Try

        '   名前順に並べ替え
        If Not (entries Is Nothing) Then
            ' Sorting runs even after a failure, on whatever the array holds, using each entry's
            ' Name after prefix removal.
            System.Array.Sort(entries, New Comparison(Of RemoteEntry)(Function(x As RemoteEntry, y As RemoteEntry) x.Name.CompareTo(y.Name)))
        End If

        Return result

    End Function

    ''' <summary>
    ''' Sends one PUT of a local file. Returns 1 when every byte was sent and the server answered
    ''' 201 or 204, -9 for a missing or oversized file, -901 for a timeout, -999 for out-of-memory,
    ''' and -1 otherwise. Adds sent bytes to _bytesUploaded on success.
    ''' </summary>
    Protected Function UploadFile(ByVal remotePath As String, ByVal localPath As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByVal timeoutMs As Integer = -1) As Integer
        '           PUT でファイルを送信する

        Dim progressForm As HttpProgressForm
        Dim localInfo As System.IO.FileInfo
        Dim fileStream As System.IO.FileStream
        Dim fileSize As Long
        Dim memory As Long
        Dim requestStream As IO.Stream
        Dim result As Integer
        Dim request As System.Net.HttpWebRequest = Nothing
        Dim response As System.Net.HttpWebResponse = Nothing

        requestStream = Nothing
        progressForm = New HttpProgressForm

        Dim startTick As Integer = 0
        result = 0
        memory = 0
        fileSize = 0
        Dim timeout As Integer = 0

        remotePath = NormalizeRemotePath(remotePath, True)
        remotePath = EscapeRemoteName(remotePath)

        Dim url As String = BuildFullUrl(remotePath)

        _lastStatusCode = 0

        Application.DoEvents()

        memory = GC.GetTotalMemory(False)

        GC.Collect()

        GC.WaitForPendingFinalizers()

        GC.Collect()

        memory = GC.GetTotalMemory(False)

        ' A missing local file returns -9 before any request, which UploadWithRetry treats as
        ' final.
        If System.IO.File.Exists(localPath) = True Then

        Else

            _lastError = "＜＜  エラー  ＞＞    on _FileUpload" & vbCrLf & "アップロード元のファイルが存在していません。" & vbCrLf & vbCrLf & localPath & vbCrLf & vbCrLf & vbCrLf

            LogError(_lastError)

            Return -9

        End If

        localInfo = New System.IO.FileInfo(localPath)

        fileSize = localInfo.Length

        Dim buffer() As Byte
        Dim readCount As Integer
        Dim bufferSize As Integer
        Dim loopCount As Integer
        Dim status As HttpStatusCode
        Dim expectedLength As Long
        Dim sentSize As Long
        Dim errorResponse As System.Net.HttpWebResponse
        Dim position As Integer
        Dim errorMessage As String
        Dim memoryPosition As Integer
        Dim exceptionMessage As String

        ' アップロードするファイルのサイズが大きすぎる時は中止
        If (fileSize / 1024 / 1024) > _maxUploadMb Then

            ' Example: with a 500 MB limit a 600 MB file is refused with -9 and no connection is
            ' made.
            _lastError = "アップロードするファイルのサイズが大きすぎます。" & vbCrLf & vbCrLf & "File  ＝" & localPath & vbCrLf & "サイズ、" & Int(fileSize / 1024 / 1024) & " Mb" & vbCrLf & vbCrLf & "上限は、" & _maxUploadMb & "  Mbです。"

            LogError(_lastError)
            Return -9

        End If

        ' The file stream is opened before the Try, and the Finally closes it on every path once
        ' the request starts.
        fileStream = New System.IO.FileStream(localPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        Try

            If _progressVisible And showProgress Then
                progressForm.Show()
            End If

            ReportProgress("アップロード開始 File= " & DecodeUrlPath(remotePath), label)

            ResetRequestState()
            startTick = Environment.TickCount And 2147483647

            expectedLength = My.Computer.FileSystem.GetFileInfo(localPath).Length

            LogDebug("FileUpload " & url, False)

            request = DirectCast(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

            request.Method = "PUT"

            ApplyProxySettings(request)

            request.Headers.Add("Translate: " & _translateFlag)

            ' Content length is set to the file size and chunking is off, so the server receives a
            ' fixed-length body; sentSize is compared with this value afterwards.
            request.ContentLength = expectedLength

            request.SendChunked = False

            ' With write buffering on, the framework keeps the body in memory until sending, and
            ' the generic catch checks for an out-of-memory message and returns -999.
            request.AllowWriteStreamBuffering = True

            If timeoutMs < 0 Then
                timeoutMs = _requestTimeoutMs
            End If

            '   ファイルサイズに応じたタイムアウト
            timeout = CInt(timeoutMs * (fileSize / 10000000))

            ' Example: base 60000 ms and a 20,000,000-byte file give 120000; a 1 MB file gives
            ' 6000, raised to the 100000 floor; results above 1500000 are capped.
            If timeout < 100000 Then
                timeout = 100000
            End If

            If timeout > 1500000 Then
                timeout = 1500000
            End If

            request.Timeout = timeout

            bufferSize = 32768

            buffer = New Byte(bufferSize - 1) {}

            readCount = 0
            sentSize = 0

            requestStream = request.GetRequestStream()

            loopCount = 0

            ' Reads and writes in 32768-byte blocks until Read returns 0, adding each count to
            ' sentSize.
            Do
                loopCount = loopCount + 1
                readCount = fileStream.Read(buffer, 0, buffer.Length)

                If readCount > 0 Then
                    sentSize = (sentSize + readCount)

                    requestStream.Write(buffer, 0, readCount)
                    ' A progress line every 500 full blocks, about 16 MB, keeps label updates from
                    ' slowing the loop.
                    If loopCount Mod 500 = 0 Then
                        ReportProgress("アップロード 送信中。。 " & CType(sentSize, String) & "/" & CType(expectedLength, String) & "  File= " & remotePath, label)
                    End If
                End If

            Loop Until (readCount <= 0)

            requestStream.Close()
            requestStream.Dispose()

            requestStream = Nothing

            fileStream.Close()
            fileStream.Dispose()

            fileStream = Nothing

            ReportProgress("アップロード リクエスト中。  File= " & DecodeUrlPath(remotePath), label)

            '   サービス毎の送信完了待ち
            Select Case _serviceName
                ' Fixed waits for certain service keys, and otherwise the settings' SlowDelayMs
                ' when strictly between 100 and 10000 ms, run before GetResponse.
                Case "gmx", "mydisk", "goo", "yandex"
                    _textUtil.Sleep(1000)
                Case "4shared"
                    _textUtil.Sleep(3000)
                Case "t-online"
                    _textUtil.Sleep(6000)
                Case Else
                    If _settings.SlowDelayMs > 100 And _settings.SlowDelayMs < 10000 Then
                        _textUtil.Sleep(_settings.SlowDelayMs)
                    End If
            End Select

            response = DirectCast(request.GetResponse, System.Net.HttpWebResponse)

            status = response.StatusCode
            _lastStatusCode = response.StatusCode

            response.Close()

            response = Nothing

            _elapsedMs = (Environment.TickCount And 2147483647) - startTick

            ' Only 201 Created or 204 No Content together with every byte sent count as success;
            ' any other status from a completed request gives -1.
            If (sentSize = expectedLength) AndAlso (status = HttpStatusCode.Created Or status = HttpStatusCode.NoContent) Then
                'ファイル書き込み成功
                ReportProgress("アップロード 成功   File= " & DecodeUrlPath(remotePath), label)
                _bytesUploaded = _bytesUploaded + sentSize

                result = 1

            Else
                _lastError = ("通信エラー1(送信サイズエラー) on _FileUpload   Code=" & status.ToString & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf)

                LogError(_lastError)

                ReportProgress("アップロード送信サイズエラー1 code= " & status.ToString & " File= " & DecodeUrlPath(remotePath), label)

                result = -1
            End If

        Catch webError As System.Net.WebException

            If webError.Status = WebExceptionStatus.ProtocolError Then

                errorResponse = DirectCast(webError.Response, System.Net.HttpWebResponse)
                _lastStatusCode = errorResponse.StatusCode
                errorResponse.Close()

                ' A status that renders as "507" is shown in a dialog even when ShowErrorDialog is
                ' off, because the storage is full and retrying cannot help.
                If _lastStatusCode.ToString = "507" Then

                    '   容量不足
                    _lastError = "オンラインストレージが一杯になりました。3(exh) on _FileUpload " & _serviceName & "  Code=" & _lastStatusCode.ToString & vbCrLf & "ＨＰの管理画面からログインして、ゴミ箱等のファイルを削除して下さい。" & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & webError.Message
                    LogError(_lastError)
                    MessageBox.Show("＜＜ ファイルアップロードエラー 4＞＞ Server= " & _serviceName & vbCrLf & vbCrLf & _lastError, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    result = -1
                Else

                    _lastError = ("通信エラー5(exh) on _FileUpload Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & webError.Message)

                    LogError(_lastError)

                    result = -1

                End If

            Else

                errorMessage = webError.Message

                ' The timeout is recognised by the localized word in the exception message, so
                ' -901 depends on the framework's message language.
                position = errorMessage.IndexOf("タイムアウト")
                If position >= 0 Then

                    _lastError = "通信エラー6 （ファイルアップロード）" & _serviceName & vbCrLf & "タイムアウト。" & vbCrLf & "現在の設定値  =" & request.Timeout & " ms" & vbCrLf & "ファイルサイズ=" & CInt(fileSize / 1024 / 1024) & " Mb" & vbCrLf & "メモリ使用状況=" & memory & " byte" & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & errorMessage

                    LogError(_lastError)

                    ReportProgress("アップロード通信エラー7  タイムアウト  File= " & DecodeUrlPath(remotePath), label)

                    result = -901
                Else
                    ' For one service key, non-protocol failures are not logged here, though the
                    ' result is still -1.
                    Select Case _serviceName
                        Case "t-online"

                        Case Else

                            _lastError = ("通信エラー8(exh) on _FileUpload Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & webError.Message)

                            LogError(_lastError)
                    End Select

                    result = -1

                End If

            End If

            ReportProgress("アップロード通信エラー9  " & _lastStatusCode.ToString & " File= " & DecodeUrlPath(remotePath), label)

        Catch ex As Exception

            exceptionMessage = ex.Message
            ' Out-of-memory is detected from the lower-cased message text, not the exception type,
            ' and the memory figure logged is taken after the failure.
            memoryPosition = exceptionMessage.ToLower.IndexOf("outofmemoryexception")

            memory = GC.GetTotalMemory(False)

            If memoryPosition >= 0 Then

                _lastError = "通信エラーa （ファイルアップロード）" & _serviceName & vbCrLf & "メモリ不足です。" & vbCrLf & "大きすぎるファイルをアップしようとしました。サイズ=" & CInt(fileSize / 1024 / 1024) & " Mb" & vbCrLf & "メモリ使用状況=" & memory & " byte" & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & ex.Message

                LogError(_lastError)

                ReportProgress("アップロード通信エラーb  メモリ不足  File= " & DecodeUrlPath(remotePath), label)

                MessageBox.Show(_lastError, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)

                result = -999
            Else

                _lastError = ("通信エラーc(ex) on _FileUpload " & _serviceName & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & ex.Message)

                LogError(_lastError)

                ReportProgress("アップロード通信エラーd  " & _lastStatusCode.ToString & " File= " & DecodeUrlPath(remotePath), label)

                result = -1
            End If

        Finally

            ' Each stream and the response are closed here whatever happened, so a retry can
            ' reopen the same local file.
            If requestStream IsNot Nothing Then
                requestStream.Close()
                requestStream.Dispose()
                requestStream = Nothing
            End If

            If fileStream IsNot Nothing Then
                fileStream.Close()
                fileStream.Dispose()
                fileStream = Nothing
            End If

            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If

            If request IsNot Nothing Then
                request = Nothing
            End If

        End Try

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Lists the upload folder and compares the uploaded file's listed size with the local size.
    ''' Returns 1 match, -2 size differs, -1 found under the rename prefix, -3 absent, or -9 when
    ''' the folder cannot be listed.
    ''' </summary>
    Protected Function VerifyUploadedFile(ByVal remotePath As String, ByVal localPath As String) As Integer
        '           アップロードしたファイルのサイズを確認する

        Dim renamedName As String
        Dim fileName As String
        Dim entries() As RemoteEntry = New RemoteEntry(-1) {}
        Dim folder As String
        Dim localSize As Long
        Dim logText As String = ""
        Dim localInfo As System.IO.FileInfo
        Dim result As Integer = 0
        Dim index As Integer
        Dim entryName As String

        ' The folder and file name come from remotePath through _textUtil.bjw and bjz, with '/'
        ' added to the folder by EnsureEnding.
        folder = _textUtil.bjw(remotePath, "/")
        folder = _textUtil.EnsureEnding(folder, "/")
        fileName = _textUtil.bjz(remotePath, "/")

        result = FetchEntries(folder, entries, Nothing, False)

        ' A listing of 0 entries also returns -9, since an uploaded file should at least make the
        ' folder non-empty.
        If result < 1 Then
            Return (LocalFileMissingCode)
        End If

        '   現在アップロードしたLocal file sizeを取得
        localInfo = New System.IO.FileInfo(localPath)
        localSize = localInfo.Length

        ' Names are compared lower-cased, so a server that changes letter case still matches.
        For index = 0 To (entries.Length - 1)

            If entries(index).Kind = 1 Then

                entryName = _textUtil.bka(entries(index).Name.Trim.ToLower, "/")

                If entryName = fileName.Trim.ToLower Then

                    ' An exact byte count is required; the mismatch text is added to _lastError
                    ' for the caller's log.
                    If entries(index).Size = localSize Then
                        Return 1
                    End If

                    logText = "_UploadSuccessCheck FileSizeCheckError  WebFilseSize=" & entries(index).Size & "  LocalFileSize=" & localSize

                    AppendError(logText)

                    Return (SizeMismatchCode)

                End If

            End If

        Next

        ' Without a rename prefix there is no other name to look for, so absence is reported as
        ' -3.
        If _renamePrefix.Trim = "" Then
            Return (NotUploadedCode)
        End If

        '   重複ファイルがリネームされていないか確認
        renamedName = _renamePrefix.Trim & fileName

        For index = 0 To (entries.Length - 1)

            If entries(index).Kind = 1 AndAlso entries(index).Name.Trim.ToLower = renamedName.Trim.ToLower Then

                logText = "_UploadSuccessCheck ReNameError  " & entries(index).Name

                AppendError(logText)

                Return (ExecFailureCode)

            End If

        Next

        Return (NotUploadedCode)

    End Function

    ''' <summary>
    ''' Sends one GET and writes the body to localPath. Returns 1 when the received size equals
    ''' Content-Length, when that header is missing, or for two service keys whose length is not
    ''' checked, and -1 otherwise.
    ''' </summary>
    Protected Function DownloadFileOnce(ByVal remotePath As String, ByVal localPath As String, Optional ByRef label As System.Windows.Forms.Label = Nothing, Optional ByVal showProgress As Boolean = True, Optional ByRef timeoutMs As Integer = -1) As Integer
        '           GET でファイルを受信する

        Dim progressForm As HttpProgressForm
        Dim memory As Long
        Dim localCheck As Integer
        Dim responseStream As System.IO.Stream
        Dim result As Integer
        Dim response As System.Net.HttpWebResponse = Nothing

        responseStream = Nothing
        progressForm = New HttpProgressForm
        Dim startTick As Integer = 0
        result = 0
        localCheck = 0
        memory = 0

        remotePath = NormalizeRemotePath(remotePath, True)
        remotePath = EscapeRemoteName(remotePath)

        Dim url As String = BuildFullUrl(remotePath)

        _lastStatusCode = 0

        Application.DoEvents()

        memory = GC.GetTotalMemory(False)

        GC.Collect()

        GC.WaitForPendingFinalizers()

        GC.Collect()

        memory = GC.GetTotalMemory(False)

        localCheck = _fileHelper.bwg(localPath)

        Try

            Dim buffer() As Byte
            Dim readCount As Integer
            Dim bufferSize As Integer
            Dim loopCount As Integer
            Dim contentLength As Long
            Dim fileStream As System.IO.FileStream
            Dim receivedSize As Long
            Dim request As System.Net.HttpWebRequest
            Dim headerIndex As Integer
            Dim errorResponse As System.Net.HttpWebResponse

            If _progressVisible And showProgress Then
                progressForm.Show()
            End If

            ResetRequestState()
            startTick = Environment.TickCount And 2147483647

            ReportProgress("ダウンロード 開始   File= " & DecodeUrlPath(remotePath), label)

            LogDebug("FileDownload " & url, False)

            request = DirectCast(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

            request.Method = "GET"

            ApplyProxySettings(request)

            request.Headers.Add("Translate: F")

            ' The -1 default means "use _requestTimeoutMs"; unlike UploadFile the value is not
            ' scaled by size.
            If timeoutMs < 0 Then
                timeoutMs = _requestTimeoutMs
            End If

            request.Timeout = timeoutMs

            response = DirectCast(request.GetResponse, System.Net.HttpWebResponse)
            _lastStatusCode = response.StatusCode

            bufferSize = 32768

            buffer = New Byte(bufferSize - 1) {}

            readCount = 0
            receivedSize = 0
            contentLength = 0

            Try
                ' A missing or non-numeric Content-Length makes CLng throw; -99 then marks
                ' "unknown" and disables the size check below.
                contentLength = CLng(response.GetResponseHeader("Content-Length"))

            Catch headerError As Exception

                contentLength = -99

            End Try

            '   受信Headerを保存
            _responseHeaderText = ""

            For headerIndex = 0 To response.Headers.Count - 1

                _responseHeaderText = _responseHeaderText & response.Headers.Keys(headerIndex) & ":" & response.Headers(headerIndex) & vbCrLf

            Next

            ' FileMode.Create truncates an existing file, so a retry never appends to a partial
            ' download.
            fileStream = New System.IO.FileStream(localPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            responseStream = response.GetResponseStream

            loopCount = 0
            Do

                loopCount = loopCount + 1
                readCount = responseStream.Read(buffer, 0, buffer.Length)

                If readCount > 0 Then
                    receivedSize = (receivedSize + readCount)

                    ' A progress line every 125 reads, at most about 4 MB between updates.
                    If loopCount Mod 125 = 0 Then
                        ReportProgress("ダウンロード 中。。  " & CType(receivedSize, String) & "/" & CType(contentLength, String) & " File= " & DecodeUrlPath(remotePath), label)
                    End If

                    fileStream.Write(buffer, 0, readCount)

                End If

            Loop Until (readCount <= 0)

            responseStream.Close()
            responseStream.Dispose()

            responseStream = Nothing

            fileStream.Close()
            fileStream.Dispose()

            fileStream = Nothing

            response.Close()

            response = Nothing

            _elapsedMs = (Environment.TickCount And 2147483647) - startTick

            '   Content-Lengthを返さないサービス
            Select Case _serviceName
                ' For these service keys the size check is skipped and the download counts as
                ' successful; Exit Try jumps past the check to the Finally.
                Case "t-online", "powerfolder"

                    ReportProgress("ダウンロード 成功   File= " & DecodeUrlPath(remotePath), label)

                    _bytesDownloaded = _bytesDownloaded + receivedSize
                    result = 1

                    Exit Try

            End Select

            ' Example: 1000 bytes received against a Content-Length of 1200 gives -1 and the
            ' caller retries; with Content-Length unknown, -99, any size is accepted.
            If (receivedSize <> contentLength) And (contentLength >= 0) Then

                _lastError = ("通信エラー1(受信サイズエラー) on _FileDownload   Code=" & _lastStatusCode.ToString & vbCrLf & "受信サイズ=" & receivedSize & vbCrLf & "Content-Length=" & contentLength & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf)

                LogError(_lastError)

                ReportProgress("ダウンロード 失敗1(サイズエラー)  " & _serviceName & " File= " & DecodeUrlPath(remotePath), label)

                result = -1
            Else

                ReportProgress("ダウンロード 成功   File= " & DecodeUrlPath(remotePath), label)

                _bytesDownloaded = _bytesDownloaded + receivedSize
                result = 1

            End If

        Catch webError As System.Net.WebException

            If webError.Status = WebExceptionStatus.ProtocolError Then
                Dim errorResponse As System.Net.HttpWebResponse
                errorResponse = DirectCast(webError.Response, System.Net.HttpWebResponse)
                _lastStatusCode = errorResponse.StatusCode
                errorResponse.Close()

                _lastError = ("通信エラー3(exh) on _FileDownload " & _serviceName & "  Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & webError.Message)

                ' Timeout messages go to the quiet log so retries do not raise dialogs; other
                ' errors use LogError, which may show one.
                If webError.Message.IndexOf("タイムアウト") >= 0 Then
                    LogErrorQuiet(_lastError)
                Else
                    LogError(_lastError)
                End If

            Else

                _lastError = ("通信エラー4(exh) on _FileDownload " & _serviceName & " Code=" & _lastStatusCode.ToString & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & webError.Message)

                If webError.Message.IndexOf("タイムアウト") >= 0 Then
                    LogErrorQuiet(_lastError)
                Else
                    LogError(_lastError)
                End If
            End If

            ReportProgress("ダウンロード 通信エラー5 " & _serviceName & _lastStatusCode.ToString & "  File= " & DecodeUrlPath(remotePath), label)
            result = -1

        Catch ex As Exception

            _lastError = ("通信エラー6(ex) on _FileDownload " & _serviceName & vbCrLf & "File=" & DecodeUrlPath(remotePath) & vbCrLf & ex.Message)
            If ex.Message.IndexOf("タイムアウト") >= 0 Then
                LogErrorQuiet(_lastError)
            Else
                LogError(_lastError)
            End If

            ReportProgress("ダウンロード 通信エラー7 " & _serviceName & "  File= " & DecodeUrlPath(remotePath), label)

            result = -1

        Finally

            If responseStream IsNot Nothing Then
                responseStream.Close()
                responseStream = Nothing
            End If

            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If

        End Try

        progressForm.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Sets credentials and proxy on a request before it is sent; every request method calls it
    ''' right after creating its request.
    ''' </summary>
    Protected Sub ApplyProxySettings(ByRef request As System.Net.HttpWebRequest)
        '           認証情報とProxyの設定

        Dim proxy As System.Net.WebProxy = Nothing

        ' Credentials are attached only when a non-blank user name is set, so anonymous servers
        ' get no Authorization attempt.
        If _settings.UserName.Trim <> "" Then
            request.Credentials = New System.Net.NetworkCredential(_settings.UserName, _settings.Password)
        End If

        ' 0 disables any proxy, 1 takes the system proxy, and any other value builds one from
        ' ProxyHost, or uses none when ProxyHost is blank.
        Select Case _proxyModeSetting
            Case 0
                request.Proxy = Nothing
            Case 1
                request.Proxy = System.Net.WebRequest.GetSystemWebProxy()

            Case Else

                'Proxy設定

                If _settings.ProxyHost.Trim = "" Then
                    request.Proxy = Nothing
                Else

                    ' The bypass list is used only when it is non-empty and its first element is
                    ' non-blank; otherwise the proxy is built from the host alone.
                    If Not (_settings.ProxyBypassList Is Nothing) Then
                        If _settings.ProxyBypassList.Length = 0 OrElse _settings.ProxyBypassList(0).Trim = "" Then

                            If _settings.ProxyBypassList.Length = 0 OrElse _settings.ProxyBypassList(0).Trim = "" Then
                                proxy = New System.Net.WebProxy(_settings.ProxyHost)
                            Else
                                proxy = New System.Net.WebProxy(_settings.ProxyHost, True, _settings.ProxyBypassList)
                            End If

                        Else
                            proxy = New System.Net.WebProxy(_settings.ProxyHost, True, _settings.ProxyBypassList)
                        End If
                    Else

                        proxy = New System.Net.WebProxy(_settings.ProxyHost)

                    End If

                    ' Proxy credentials are set in custom mode even when ProxyUser is blank.
                    proxy.Credentials = New System.Net.NetworkCredential(_settings.ProxyUser, _settings.ProxyPassword)

                    request.Proxy = proxy

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Called at the start of each request so status, body, error and elapsed time describe that
    ''' request only.
    ''' </summary>
    Protected Sub ResetRequestState()
        '           通信状態の初期化

        _lastStatusCode = 0
        _responseBody = ""
        _lastError = ""
        _elapsedMs = 0

    End Sub

    ''' <summary>
    ''' Collects the names of split parts of baseName in the requested generation and returns the
    ''' highest part number among them. Trims entry names in the caller's array in place.
    ''' </summary>
    Protected Function CollectSplitParts(ByRef entries() As RemoteEntry, ByVal baseName As String, ByRef partNames() As String, Optional ByVal generation As Integer = 0) As Integer
        '           分割ファイル名を集めて最大分割番号を返す

        Dim count As Integer
        Dim partBaseName As String
        Dim partNumber As Integer
        Dim partGeneration As Integer
        Dim maxPart As Integer = 0
        Dim index As Integer

        count = 0
        partNumber = 0
        partGeneration = 0

        partBaseName = ""

        baseName = baseName.Trim

        For index = 0 To (entries.Length - 1)

            entries(index).Name = entries(index).Name.Trim

            ' A prefix test with IndexOf = 0 is only a first filter; ParseSplitName decides
            ' whether the name is really a part.
            If entries(index).Name.IndexOf(baseName) = 0 Then

                ' ParseSplitName fills partNumber and partGeneration ByRef; the returned base name
                ' is not used here.
                partBaseName = _pathHelper.ParseSplitName(entries(index).Name, partNumber, partGeneration, "", "")

                If (partNumber > maxPart) And (partGeneration = generation) Then
                    maxPart = partNumber
                End If

                ' Part 0 is not recorded, so the plain unsplit file never appears in partNames.
                If (partNumber > 0) And (partGeneration = generation) Then

                    ' The array grows one slot per part found, which DownloadInParts then searches
                    ' for each expected name.
                    ReDim Preserve partNames(count)
                    partNames(count) = entries(index).Name

                    count = count + 1

                End If

            End If

        Next

        Return maxPart

    End Function

    ''' <summary>
    ''' Appends rather than replaces, so several check failures in one operation are all kept in
    ''' _lastError.
    ''' </summary>
    Protected Sub AppendError(ByVal text As String)
        '           ErrorMessage更新
        _lastError = _lastError & text & vbCrLf

    End Sub

    ''' <summary>
    ''' Updates the caller's label and pumps the message loop so the window stays responsive during
    ''' long transfers.
    ''' </summary>
    Protected Sub ReportProgress(ByVal text As String, ByRef label As System.Windows.Forms.Label)
        '           状況表示

        _progressCounter = _progressCounter + 1

        Application.DoEvents()

        _textUtil.SetLabelText(text, label)

    End Sub

    ''' <summary>
    ''' Writes an error block with timestamp and service key to the log in shift_jis, and shows a
    ''' dialog when ShowErrorDialog is on. The text is decoded ByRef, so a caller passing _lastError
    ''' gets it back decoded.
    ''' </summary>
    Protected Sub LogError(ByRef text As String)
        '           エラーログ記録

        text = DecodeUrlPath(text)

        ' With no log path set, nothing is written; the dialog still depends only on
        ' _showErrorDialog.
        If _logFilePath.Trim <> "" Then
            _fileHelper.AppendText(_logFilePath, "★Err == " & _textUtil.bmfGetTimeStamp & " ==============================" & _serviceName & vbCrLf & text, True, "shift_jis")
        End If

        If _showErrorDialog Then
            MessageBox.Show(_serviceName & vbCrLf & text, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If

    End Sub

    ''' <summary>
    ''' Same log format as LogError, without a dialog; used for retries and upload-check failures.
    ''' </summary>
    Protected Sub LogErrorQuiet(ByRef text As String)
        '           エラーログ記録(警告表示なし)

        text = DecodeUrlPath(text)

        If _logFilePath.Trim <> "" Then
            _fileHelper.AppendText(_logFilePath, "★Err == " & _textUtil.bmfGetTimeStamp & " ==============================" & _serviceName & vbCrLf & text, True, "shift_jis")
        End If

    End Sub

    ''' <summary>
    ''' Logs only when VerboseLogging is on; withStatus adds the current status code and _lastError
    ''' before the text.
    ''' </summary>
    Protected Sub LogDebug(ByVal text As String, Optional ByVal withStatus As Boolean = True)
        '           通信状況の記録
        If _verboseLogging = False Then Return

        Dim message As String = ""

        If withStatus Then
            message = message & "○" & _textUtil.bmfGetTimeStamp & " SatatusCode=" & CType(_lastStatusCode, Integer) & vbCrLf

            message = message & _lastError & vbCrLf

        End If

        message = message & text

        If _logFilePath.Trim <> "" Then
            _fileHelper.AppendText(_logFilePath, message, True, "shift_jis")
        End If

    End Sub

    Protected Function BuildFullUrl(ByVal path As String) As String
        '   returns:絶対URL

        Dim url As String

        url = _textUtil.RemoveSuffix(_settings.BasePath, "/")

        path = path.Replace("\", "/")

        ' This is a plain substring test, so a root text appearing anywhere in the path is enough
        ' to skip adding it.
        If path.IndexOf(_settings.RootFolder) >= 0 Then
            url = url & "/" & path
        Else
            url = url & "/" & EscapeRemoteName(_settings.RootFolder) & "/" & path
        End If

        Return CollapseSlashesCore(url, "/")

    End Function

    ''' <summary>
    ''' Same rule as BuildFullUrl without the base URL or escaping, giving the '/'-rooted form that
    ''' ParseListingXml stores in FullPath.
    ''' </summary>
    Protected Function BuildSearchKey(ByVal path As String) As String
        '   returns:一覧のFullPathと比較する文字列

        Dim key As String

        key = ""

        path = path.Replace("\", "/")

        If path.IndexOf(_settings.RootFolder) >= 0 Then
            key = key & "/" & path
        Else
            key = key & "/" & _settings.RootFolder & "/" & path
        End If

        Return CollapseSlashesCore(key, "/")

    End Function

    ''' <summary>
    ''' Normalizes without encoding, for paths that will be encoded later or compared in plain form.
    ''' </summary>
    Public Function NormalizePath(ByVal path As String) As String

        Return NormalizeRemotePath(path, False)

    End Function

    ''' <summary>
    ''' Turns a local or remote path into a '/'-rooted remote path. Examples: C:\data\f.txt becomes
    ''' /C_drive/data/f.txt, and \\host\share\f becomes /^host/share/f; ToLocalPath reverses both.
    ''' </summary>
    Public Function NormalizeRemotePath(ByVal path As String, Optional ByVal encode As Boolean = True) As String
        '   returns: ドライブ変換　/始まりのパス

        path = path.Trim

        ' A UNC prefix is replaced by '^' before separators are converted, so it does not collapse
        ' into a single '/'.
        If _textUtil.TrimToLength(path, 2) = "\\" Then
            path = "^" & _textUtil.RemovePrefix(path, "\\")
        End If

        path = path.Replace("\", "/")
        ' Only ':' followed by '/' is replaced, so a colon elsewhere in a name is kept.
        path = path.Replace(":/", DriveMarker & "/")

        If _textUtil.TrimToLength(path, 1) <> "/" Then
            path = "/" & path
        End If

        path = CollapseSlashesCore(path, "/").Trim

        ' Encoding runs last, on the final '/'-rooted form, so the codec always sees the same
        ' shape of path.
        If encode AndAlso _pathCodecEnabled Then
            path = _pathCodec.EncodePath(path)
        End If

        Return path

    End Function

    ''' <summary>
    ''' Folder form without encoding, used for cache keys and listing calls before encoding.
    ''' </summary>
    Public Function NormalizeFolderPath(ByVal path As String) As String

        Return NormalizeFolderPathWithSlash(path, False)

    End Function

    ''' <summary>
    ''' Same conversion as NormalizeRemotePath, but also makes the path end with '/', so /a and /a/
    ''' give the same key.
    ''' </summary>
    Public Function NormalizeFolderPathWithSlash(ByVal path As String, Optional ByVal encode As Boolean = True) As String
        '   returns: ドライブ変換　/始まり　/終わりのフォルダパス

        path = path.Trim

        If _textUtil.TrimToLength(path, 2) = "\\" Then
            path = "^" & _textUtil.RemovePrefix(path, "\\")
        End If

        path = path.Replace("\", "/")
        path = path.Replace(":/", DriveMarker & "/")

        If _textUtil.bjn(path, 1) <> "/" Then
            path = path & "/"
        End If

        If _textUtil.TrimToLength(path, 1) <> "/" Then
            path = "/" & path
        End If

        path = CollapseSlashesCore(path, "/").Trim

        If encode AndAlso _pathCodecEnabled Then
            path = _pathCodec.EncodePath(path)
        End If

        Return path

    End Function

    ''' <summary>
    ''' Reverses NormalizeRemotePath: decode if enabled, strip the optional root, drop the leading
    ''' '/', turn '^' back into \\ and the drive marker into ':', and convert to backslashes.
    ''' </summary>
    Public Function ToLocalPath(ByVal path As String, Optional ByVal root As String = "") As String
        '   returns:ローカルのパス

        path = path.Trim

        If _pathCodecEnabled Then
            path = _pathCodec.DecodePath(path)
        End If

        ' Both path and root get a leading '/' before the prefix is removed, so /r/x and r/x are
        ' handled the same way.
        If root <> "" Then

            If _textUtil.TrimToLength(path, 1) <> "/" Then
                path = "/" & path
            End If

            If _textUtil.TrimToLength(root, 1) <> "/" Then
                root = "/" & root
            End If

            path = _textUtil.RemovePrefix(path, root)

        End If

        path = _textUtil.RemovePrefix(path, "/")

        ' Only a leading '^' is turned back into a UNC prefix; a '^' inside a name is left as it
        ' is.
        If _textUtil.TrimToLength(path, 1) = "^" Then
            path = "\\" & _textUtil.RemovePrefix(path, "^")
        End If

        ' The marker is replaced together with its following '/', so a name that merely contains
        ' the marker text is not changed.
        path = path.Replace(DriveMarker & "/", ":/")
        path = path.Replace("/", "\")

        path = _fileHelper.NormalizePath(path).Trim

        Return path

    End Function

    ''' <summary>
    ''' Public access to the separator collapsing, with '/' as the default separator.
    ''' </summary>
    Public Function CollapseSlashes(ByVal text As String, Optional ByVal separator As String = "/") As String
        Return CollapseSlashesCore(text, separator)
    End Function

    Protected Function CollapseSlashesCore(ByVal text As String, Optional ByVal separator As String = "/") As String
        '   連続した区切り文字を１つにする

        Dim doubled As String
        Dim startIndex As Integer
        Dim position As Integer
        Dim head As String
        Dim tail As String

        doubled = separator & separator

        startIndex = 0
        position = 0

        position = text.IndexOf(":" & doubled)

        ' startIndex is the position of ':' plus 2, which keeps the colon and the first separator
        ' in the head.
        If position >= 0 Then
            startIndex = position + 2

        Else

            position = text.IndexOf(doubled)

            If position = 0 Then
                startIndex = 0

            Else

                ' A relative path that contains a separator after its first character gets one
                ' prepended, e.g. a/b becomes /a/b; a text with no separator at all is left
                ' unprefixed.
                If _textUtil.TrimToLength(text, 1) <> separator Then
                    position = text.IndexOf(separator)

                    If position > 0 Then
                        text = separator & text
                    End If

                End If

                startIndex = 0
            End If
        End If

        head = _textUtil.TrimToLength(text, startIndex)

        tail = _textUtil.RemoveLeft(text, startIndex)

        tail = _textUtil.bkh(tail, doubled, separator)

        ' The first call and this loop repeat until the tail holds no doubled separator.
        While tail.IndexOf(doubled) >= 0
            tail = _textUtil.bkh(tail, doubled, separator)
        End While

        Return head & tail

    End Function

    ''' <summary>
    ''' Escapes a path for use in a URL; one service key uses _pathHelper.bym with '/' instead of
    ''' Uri.EscapeUriString.
    ''' </summary>
    Protected Function EscapeRemoteName(ByVal path As String) As String

        Dim service As String = _serviceName

        Select Case service
            Case "Dmy"
                Return _pathHelper.bym(path, "/")
        End Select

        ' EscapeUriString leaves '/' unescaped, so the folder structure survives while spaces and
        ' non-ASCII characters are percent-encoded.
        Return System.Uri.EscapeUriString(path)

    End Function

    ''' <summary>
    ''' Turns an escaped, possibly encoded path back into readable text for messages and logs; it
    ''' calls the cipher even when EncodePaths is off.
    ''' </summary>
    Protected Function DecodeUrlPath(ByVal text As String) As String

        Return (_pathCodec.DecodePath(System.Web.HttpUtility.UrlDecode(text)))

    End Function

    ''' <summary>
    ''' Parses a PROPFIND response into RemoteEntry items, including the folder's own entry. Name is
    ''' made relative to the listed folder, FullPath keeps the decoded href, and Kind, dates, size,
    ''' type and split fields are set. Returns the count, or -1 if the XML cannot be parsed.
    ''' </summary>
    Protected Function ParseListingXml(ByVal body As String, ByVal folder As String, ByRef entries() As RemoteEntry) As Integer
        '   PROPFIND の応答を解析してファイル一覧にする

        Dim result As Integer
        Dim count As Integer = 0
        Dim prefix As String = ""
        Dim total As Integer = 0

        ' The folder arrives escaped and possibly encoded from ReadFolderListing; it is decoded
        ' here so it can be compared with the decoded hrefs.
        folder = System.Web.HttpUtility.UrlDecode(folder)

        If _pathCodecEnabled Then
            folder = _pathCodec.DecodePath(folder)
        End If

        If _textUtil.TrimToLength(folder, 1) <> "/" Then
            folder = "/" & folder
        End If

        Dim basePrefix As String = ""
        Dim listingDocument As System.Xml.XmlDocument
        Dim responses As System.Xml.XmlNodeList
        Dim rootElement As System.Xml.XmlElement
        Dim hrefs As System.Xml.XmlNodeList
        Dim propstats As System.Xml.XmlNodeList
        Dim href As String
        Dim created As String
        Dim length As String
        Dim contentType As String
        Dim modified As String
        Dim hrefElement As System.Xml.XmlElement
        Dim props As System.Xml.XmlNodeList
        Dim propstatElement As System.Xml.XmlElement
        Dim createdList As System.Xml.XmlNodeList
        Dim lengthList As System.Xml.XmlNodeList
        Dim lp1LengthList As System.Xml.XmlNodeList
        Dim typeList2 As System.Xml.XmlNodeList
        Dim typeList As System.Xml.XmlNodeList
        Dim modifiedList As System.Xml.XmlNodeList
        Dim lp1ModifiedList As System.Xml.XmlNodeList
        Dim propElement As System.Xml.XmlElement
        Dim createdElement As System.Xml.XmlElement
        Dim lp1ModifiedElement As System.Xml.XmlElement
        Dim lp1LengthElement As System.Xml.XmlElement
        Dim typeElement As System.Xml.XmlElement
        Dim modifiedElement As System.Xml.XmlElement
        Dim lengthElement As System.Xml.XmlElement
        Dim typeElement2 As System.Xml.XmlElement

        '   一覧のファイル名から取り除く接頭部
        Select Case _serviceName

            ' Each service key decides how basePrefix, the text removed from each href to get a
            ' relative name, is built; some include BasePath or a port because their hrefs are
            ' absolute URLs.
            Case "drivehq"

                If folder.IndexOf(_settings.RootFolder) >= 0 Then
                    basePrefix = folder
                Else
                    basePrefix = _textUtil.RemoveSuffix(_settings.RootFolder, "/") & folder
                End If

                basePrefix = NormalizeFolderPath(basePrefix)

                basePrefix = CollapseSlashes(_settings.BasePath & "/" & basePrefix, "/")

            Case "efolder", "cloudvault"

                basePrefix = _textUtil.RemoveSuffix(_settings.RootFolder, "/") & folder

                basePrefix = NormalizeFolderPath(basePrefix)

                basePrefix = CollapseSlashes(_settings.BasePath & "/" & basePrefix, "/")

            Case "cubby"

                basePrefix = _textUtil.RemoveSuffix(_settings.RootFolder, "/") & folder

                basePrefix = NormalizeFolderPath(basePrefix)

                basePrefix = CollapseSlashes(_settings.BasePath & ":443/" & basePrefix, "/")

            Case Else

                If folder.IndexOf(_settings.RootFolder) >= 0 Then
                    basePrefix = folder
                Else
                    basePrefix = _textUtil.RemoveSuffix(_settings.RootFolder, "/") & folder
                End If

                basePrefix = NormalizeFolderPath(basePrefix)
        End Select

        Try

            listingDocument = New System.Xml.XmlDocument
            ' With no resolver the parser does not fetch DTDs or entities referenced by the
            ' response.
            listingDocument.XmlResolver = Nothing

            listingDocument.LoadXml(body)

            rootElement = listingDocument.DocumentElement

            '   名前空間の接頭辞
            prefix = _textUtil.bjv(rootElement.Name, ":")

            ' If bjv hands back the root name unchanged, the root has no namespace prefix;
            ' otherwise a colon is added and the prefix is put in front of every tag searched
            ' below, since GetElementsByTagName matches qualified names.
            If prefix = rootElement.Name Then
                prefix = ""
            Else
                prefix = prefix & ":"
            End If

            responses = rootElement.GetElementsByTagName(prefix & "response")

            total = responses.Count

            ' Each response element becomes one entry, in document order; only the first href and
            ' the first propstat of each are read.
            For Each node As Object In responses

                href = ""
                created = ""
                modified = ""
                length = ""
                contentType = ""

                hrefs = node.GetElementsByTagName(prefix & "href")

                If hrefs.Count > 0 Then
                    hrefElement = CType(hrefs.Item(0), System.Xml.XmlElement)
                    href = hrefElement.InnerText
                End If

                propstats = node.GetElementsByTagName(prefix & "propstat")

                If propstats.Count > 0 Then

                    propstatElement = CType(propstats.Item(0), System.Xml.XmlElement)

                    props = propstatElement.GetElementsByTagName(prefix & "prop")

                    If props.Count > 0 Then

                        propElement = CType(props.Item(0), System.Xml.XmlElement)

                        ' Tags with the fixed lp1 prefix are read first; the prefixed DAV tags
                        ' below overwrite them when present, so either naming yields a value.
                        createdList = propElement.GetElementsByTagName("lp1:creationdate")

                        If createdList.Count > 0 Then
                            createdElement = CType(createdList.Item(0), System.Xml.XmlElement)
                            created = createdElement.InnerText
                        End If

                        lp1ModifiedList = propElement.GetElementsByTagName("lp1:getlastmodified")

                        If lp1ModifiedList.Count > 0 Then
                            lp1ModifiedElement = CType(lp1ModifiedList.Item(0), System.Xml.XmlElement)
                            modified = lp1ModifiedElement.InnerText
                        End If

                        lp1LengthList = propElement.GetElementsByTagName("lp1:getcontentlength")

                        If lp1LengthList.Count > 0 Then
                            lp1LengthElement = CType(lp1LengthList.Item(0), System.Xml.XmlElement)
                            length = lp1LengthElement.InnerText
                        Else
                            length = ""
                        End If

                        typeList = propElement.GetElementsByTagName(prefix & "getcontenttype")

                        If typeList.Count > 0 Then
                            typeElement = CType(typeList.Item(0), System.Xml.XmlElement)
                            contentType = typeElement.InnerText
                        End If

                        modifiedList = propElement.GetElementsByTagName(prefix & "getlastmodified")

                        If modifiedList.Count > 0 Then
                            modifiedElement = CType(modifiedList.Item(0), System.Xml.XmlElement)
                            modified = modifiedElement.InnerText
                        End If

                        lengthList = propElement.GetElementsByTagName(prefix & "getcontentlength")

                        If lengthList.Count > 0 Then
                            lengthElement = CType(lengthList.Item(0), System.Xml.XmlElement)
                            length = lengthElement.InnerText
                        End If

                        typeList2 = propElement.GetElementsByTagName(prefix & "getcontenttype")

                        If typeList2.Count > 0 Then
                            typeElement2 = CType(typeList2.Item(0), System.Xml.XmlElement)
                            contentType = typeElement2.InnerText
                        End If

                    End If

                End If

                ' The array grows by one per response, so its final length equals the returned
                ' count.
                ReDim Preserve entries(count)

                ResetEntry(entries(count))
                entries(count).Name = System.Web.HttpUtility.UrlDecode(href.Trim)

                If _pathCodecEnabled Then
                    entries(count).Name = _pathCodec.DecodePath(entries(count).Name)
                End If

                ' For two service keys, a ':/' left in the decoded href is reduced to '/'.
                If (_serviceName = "memopal" Or _serviceName = "safecopybackup") Then
                    entries(count).Name = entries(count).Name.Replace(":/", "/")
                End If

                entries(count).FullPath = entries(count).Name

                entries(count).SourcePath = entries(count).Name

                ' An unparseable or missing creation date becomes 1970/01/01 so every entry has a
                ' usable date.
                Try
                    entries(count).CreatedAt = DateTime.Parse(created)
                Catch parseError As Exception
                    entries(count).CreatedAt = DateTime.Parse("1970/01/01 0:0:0")
                End Try

                Try
                    entries(count).ModifiedAt = DateTime.Parse(modified)
                Catch parseError As Exception
                    entries(count).ModifiedAt = DateTime.Parse("1970/01/01 0:0:0")
                End Try

                ' Val turns an empty or non-numeric length into 0, so folders and entries without
                ' a length read as size 0.
                entries(count).Size = CLng(Val(length))

                entries(count).Kind = 0
                entries(count).ContentType = contentType

                '   フォルダ名の最後に"/"を付けないサービス
                Select Case _serviceName

                    ' For these service keys a size-0 entry gets '/' added to Name and FullPath,
                    ' so zero-length entries there are classed as folders.
                    Case "goldenfrog", "goo", "gmx", "cubby", "opendrive"

                        If entries(count).Size = 0 Then

                            If _textUtil.bjn(entries(count).Name, 1) <> "/" Then

                                entries(count).Name &= "/"

                                entries(count).FullPath &= "/"
                            End If
                        End If

                End Select

                '   1:ファイル　2:フォルダ
                If _textUtil.bjn(entries(count).FullPath.Trim, 1) = "/" Then
                    ' Kind comes solely from the href text, not from a resourcetype property: 2
                    ' when bjn(FullPath, 1) gives '/', otherwise 1.
                    entries(count).Kind = 2
                Else
                    entries(count).Kind = 1
                End If

                ' Name becomes relative to the listed folder; FullPath stays the full '/'-rooted
                ' path used by BuildSearchKey comparisons.
                entries(count).Name = _textUtil.RemovePrefix(entries(count).Name, basePrefix)

                Select Case _serviceName
                    Case "drivehq"

                    Case "efolder", "cloudvault"
                        ' For these keys hrefs start with BasePath, which is stripped so FullPath
                        ' has the same form as elsewhere.
                        If entries(count).FullPath.IndexOf(_settings.BasePath) = 0 Then
                            entries(count).FullPath = _textUtil.RemovePrefix(entries(count).FullPath, _settings.BasePath)
                        End If

                    Case "cubby"
                        If entries(count).FullPath.IndexOf(_settings.BasePath) = 0 Then
                            entries(count).FullPath = _textUtil.RemovePrefix(entries(count).FullPath, _settings.BasePath & ":443")
                        End If

                End Select

                If entries(count).Kind = 1 Then
                    ' ParseSplitName gives the base file name and fills PartIndex and the field
                    ' named PartCount from the same ByRef slots that CollectSplitParts reads as
                    ' part number and generation.
                    entries(count).BaseName = _pathHelper.ParseSplitName(entries(count).Name, entries(count).PartIndex, entries(count).PartCount, "", "")

                    ' RootRelativePath is cut from FullPath and BaseName through bjv, then the
                    ' leading '/' plus RootFolder is removed.
                    entries(count).RootRelativePath = _textUtil.bjv(entries(count).FullPath, entries(count).BaseName)
                    entries(count).RootRelativePath = _textUtil.RemovePrefix(entries(count).RootRelativePath, "/" & _settings.RootFolder)
                Else

                    entries(count).BaseName = ""
                    entries(count).PartIndex = 0
                    entries(count).PartCount = 0

                    entries(count).RootRelativePath = _textUtil.RemovePrefix(entries(count).FullPath, "/" & _settings.RootFolder)
                End If

                count = count + 1

            Next

            result = count

        Catch ex As Exception

            result = -1

        End Try

        Return result

    End Function

    ''' <summary>
    ''' A normalized folder counts as existing when any cached path starts with it. Example: with
    ''' /a/b/c/ cached, /a/b/ is found while /a/x/ is not. Empty and '/' always count when caching
    ''' is on.
    ''' </summary>
    Protected Function IsCachedDirectory(ByVal path As String) As Boolean
        '   フォルダー存在確認キャッシュにあるか

        If _listCacheEnabled = False Then
            Return False
        End If

        path = path.Trim

        If path = "" Or path = "/" Then
            Return True
        End If

        path = NormalizeFolderPath(path)

        Dim index As Integer

        For index = 0 To (_directoryCache.Length - 1)

            ' A prefix match suffices because AddDirectoryToCache replaces a parent with its
            ' child, so each entry stands for a whole chain of existing folders.
            If _directoryCache(index).IndexOf(path) = 0 Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Records a folder as existing, replacing its parent's entry if present. Example: adding /a/b/
    ''' when /a/ is cached turns that slot into /a/b/ and returns 1; with no parent entry it is
    ''' appended and 2 is returned; '' or '/' returns 0.
    ''' </summary>
    Protected Function AddDirectoryToCache(ByVal path As String) As Integer
        '   フォルダー存在確認キャッシュに追加

        path = path.Trim

        If path = "" Or path = "/" Then
            Return (0)
        End If

        path = NormalizeFolderPath(path)

        Dim trimmed As String = path

        trimmed = _textUtil.RemovePrefix(trimmed, "/")
        trimmed = _textUtil.RemoveSuffix(trimmed, "/")

        Dim parts() As String = Split(trimmed, "/")
        Dim parent As String = ""
        Dim partIndex As Integer
        Dim cacheIndex As Integer

        '   親フォルダのパス
        For partIndex = 0 To parts.Length - 2
            parent = parent & "/" & parts(partIndex)
        Next

        ' For a one-level path the parent becomes the normalized empty path, so an entry for it is
        ' replaced just as any other parent would be.
        parent = NormalizeFolderPath(parent)

        '   親フォルダの記録があれば置き換える
        For cacheIndex = 0 To (_directoryCache.Length - 1)

            If _directoryCache(cacheIndex) = parent Then
                _directoryCache(cacheIndex) = path
                Return 1
            End If

        Next

        ' Grows the array by one slot and writes the new path into it.
        ReDim Preserve _directoryCache(_directoryCache.Length)

        _directoryCache(_directoryCache.Length - 1) = path

        Return 2

    End Function

    ''' <summary>
    ''' Replaces every cached path under the removed folder with its parent. Example: removing /a/b/
    ''' turns /a/b/c/ into /a/; '' or '/' returns 0 and changes nothing.
    ''' </summary>
    Protected Function RemoveDirectoryFromCache(ByVal path As String) As Integer
        '   フォルダー存在確認キャッシュから削除

        path = path.Trim

        If path = "" Or path = "/" Then
            Return (0)
        End If

        path = NormalizeFolderPath(path)

        Dim trimmed As String = path

        trimmed = _textUtil.RemovePrefix(trimmed, "/")
        trimmed = _textUtil.RemoveSuffix(trimmed, "/")

        Dim parts() As String = Split(trimmed, "/")
        Dim parent As String = ""
        Dim partIndex As Integer
        Dim cacheIndex As Integer

        For partIndex = 0 To parts.Length - 2
            parent = parent & "/" & parts(partIndex)
        Next

        parent = NormalizeFolderPath(parent)

        '   削除したフォルダ以下の記録は親フォルダに置き換える
        For cacheIndex = 0 To (_directoryCache.Length - 1)

            ' Prefix matching catches the folder itself and all folders below it in one pass.
            If _directoryCache(cacheIndex).IndexOf(path) = 0 Then
                _directoryCache(cacheIndex) = parent
            End If

        Next

        Return 1

    End Function

    Protected Class ClientState
        Public Sub New()
        End Sub
    End Class

    '        オンラインストレージ接続情報
    Public Structure ConnectionSettings
        Public DisplayName As String
        ''' <summary>
        ''' Base URL of the WebDAV service; BuildFullUrl puts paths after it, and the service key is
        ''' derived from it when settings are applied.
        ''' </summary>
        Public BasePath As String
        Public Port As Integer
        Public UserName As String
        Public Password As String
        ''' <summary>
        ''' Folder under BasePath that holds all data; added to URLs and search keys when a path
        ''' does not already contain it.
        ''' </summary>
        Public RootFolder As String
        Public BackupSuffix As String
        Public MaxUploadMb As Integer
        ''' <summary>
        ''' Copied into the retry attempt count by ApplySettings, not into the pause between parts.
        ''' </summary>
        Public PauseSeconds As Integer
        Public RetryWaitMs As Integer
        Public TimeoutMs As Integer
        Public RenamePrefix As String
        ''' <summary>
        ''' Copied into _checkRetryCount, the number of upload-and-check rounds per part in
        ''' UploadInParts.
        ''' </summary>
        Public RetryLimit As Integer
        Public ConnectionMode As Integer
        Public RetryCount As Integer
        ''' <summary>
        ''' Above 0, files are stored as '-s' parts; passed to the splitter multiplied by 1000.
        ''' </summary>
        Public SplitSizeMb As Integer
        ''' <summary>
        ''' Extra wait before reading the PUT response for services without a fixed wait; used only
        ''' when strictly between 100 and 10000 ms.
        ''' </summary>
        Public SlowDelayMs As Integer
        Public ProxyMode As Integer
        Public ProxyHost As String
        Public ProxyUser As String
        Public ProxyPassword As String
        Public ProxyBypassList As String()
        ''' <summary>
        ''' Copied into _pathCodecEnabled when settings are applied; CodecKey then builds the
        ''' cipher.
        ''' </summary>
        Public PathCodecEnabled As Boolean
        Public CodecKey As String
    End Structure

    '               ファイル一覧情報
    Public Structure RemoteEntry
        ''' <summary>
        ''' Path relative to the listed folder after the service's prefix is removed; trimmed in
        ''' place by CollectSplitParts and DeleteSplitParts.
        ''' </summary>
        Public Name As String
        ''' <summary>
        ''' Decoded href kept '/'-rooted, compared with BuildSearchKey results to find entries.
        ''' </summary>
        Public FullPath As String
        Public CreatedAt As DateTime
        Public ModifiedAt As DateTime
        Public Size As Long
        ''' <summary>
        ''' Set by ParseListingXml: 2 for an href ending in '/', 1 otherwise; ResetEntry leaves 0.
        ''' </summary>
        Public Kind As Integer
        Public ContentType As String
        ''' <summary>
        ''' Copy of the decoded href taken before any prefix removal.
        ''' </summary>
        Public SourcePath As String
        ''' <summary>
        ''' Base file name from ParseSplitName for files, blank for folders; MoveSplitParts matches
        ''' parts on it.
        ''' </summary>
        Public BaseName As String
        ''' <summary>
        ''' FullPath without the base name and without the leading '/' plus RootFolder.
        ''' </summary>
        Public RootRelativePath As String
        ''' <summary>
        ''' Part number filled by ParseSplitName; 0 for folders.
        ''' </summary>
        Public PartIndex As Integer
        ''' <summary>
        ''' Filled from the second ByRef slot of ParseSplitName, the one CollectSplitParts reads as
        ''' generation; 0 for folders.
        ''' </summary>
        Public PartCount As Integer
    End Structure

End Class
