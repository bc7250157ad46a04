''' <summary>
''' プログラム全体の共通値。フォルダ・ファイル名・DB 接続・回数は StartupModule.Main で、
''' WebClient は各処理が WebDAV クライアントを作る所で設定する。
''' </summary>
Public Module AppGlobals

    '// ---- 定数 ------------------------------------------------------------
    Public Const CONサーバー数 As Integer = 3                  '接続設定の数（Settings.Servers の大きさ）。使える数は ServerCount
    Public ReadOnly CONCopy操作パスワード初期値 As String = ConnectionDefaults.DefaultPassword   '圧縮暗号パスワードが空の時の値
    Public Const TitleText As String = "Online Storage Backup"  'タイトル定数（SystemTitle の初期値）
    Public Const OemCode As Integer = 0                         '設定の区分番号（"Fonline" & OemCode）
    Public Const LogKeepDays As Integer = 365                   'dav012 送受信ログを残す日数（ログ表示期間の最大）
    Public Const DateTolerance As Integer = 2                   '更新日時の比較で同じとみなす秒数
    Public Const gs_Setting_Section As String = "sys"           '詳細設定画面の設定項目の区分
    Public Const cyd As String = " "                            '設定シートのパスワード末尾から除く文字
    Public KeySeed As String = ConnectionDefaults.DefaultPassword   '他の PC に渡す設定（移行ファイル・設定シート）の暗号キー元

    '// ---- フォルダ・ファイル ----------------------------------------------
    Public WorkFolder As String = ""          '作業フォルダ（末尾 \）
    Public DownloadFolder As String = ""      'BkOnDown
    Public UploadFolder As String = ""        'BkOnUp
    Public TempFolder As String = ""          'BkOnTmp
    Public LogFolder As String = ""           'BkOnLog
    Public BatchFolder As String = ""         'BkOnBat
    Public PluginFolder As String = ""        'c:\#!（画面操作時のみ）
    Public IniFilePath As String = ""         '設定ファイル Fonline.ini
    Public SysLogFile As String = ""
    Public WebLogFilePath As String = ""      'WebDAV クライアントのログ
    Public UploadLogFile As String = ""       'アップロードログ（WriteLogEntry 1）
    Public DownloadLogFile As String = ""     'ダウンロードログ（WriteLogEntry 1 以外）

    '// ---- DB ----------------------------------------------------------------
    Public MainDbPassword As String = ""
    Public LogDbPassword As String = ""
    Public MainConnectionString As String = ""
    Public LogConnectionString As String = ""
    Public MainConnection As System.Data.Odbc.OdbcConnection   'Fonline.mdb（dav010, dav013）
    Public LogConnection As System.Data.Odbc.OdbcConnection    'BakupLog.mdb（dav011, dav012）
    Public RecordStore As OdbcRecordStore                      'dav010
    Public DataAccess As OdbcDataAccess                        'dav013
    Public LogStore As OdbcTableAccess                         'dav012

    '// ---- WebDAV ------------------------------------------------------------
    Public WebClient As WebDavClient

    '// ---- 起動・処理状況 ----------------------------------------------------
    Public InstanceId As Integer
    Public ServerCount As Integer             '使える接続設定の数（有料版 3、Free 版 1）
    Public HasZipLibrary As Boolean           'DotNetZip.dll（Ionic.Zip）がある
    Public EndMessageFlag As String = ""      '/EM
    Public ErrorCount As Integer              'アップロードのエラー件数
    Public UploadedCount As Integer           'アップロード件数
    Public CurrentUploadName As String = ""   'アップロード中の表示（HostPrefix:件数:ファイル名）
    Public HostPrefix As String = ""          '接続先ホスト名の先頭２文字

End Module
