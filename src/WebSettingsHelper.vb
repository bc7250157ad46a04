''' <summary>
''' Applies ini settings to a WebDavClient and runs a connection test with it. TestConnection
''' rejects a blank URL, builds a client, and applies ConfigureWebSettings before setting the log
''' path and progress flag. That order matters, because the later assignment of ShowProgress
''' replaces the ini value. Success means CheckConnection returned a value above zero, and the
''' result comes back as 1 or -1 with message text.
''' </summary>
Public Module WebSettingsHelper

    Private VERSION_Base As String = "zMiK3CYko4i+Y+HVxcxurtJ4FztCytHv+nmWUyC5yW9bOwmxcvLIkSL/r5W8f7SChBrqRcIomByWG7Mhxgpd1teOP+Hca6MAuDiv8IEdnBhzuTDC78DShTAk="
    Private VERSION_BSE As String = "0PPfXwjN1IrgwSFwORsbhLheJS4VnPlrzrFLh42IpEP6yuD+zkUqjDo4iIZE5sKxPmQaMSrLwrh"

    Private string_ As New BackupSettings
    Private date_ As New FileCollector

    ' *******************************************************************************
    '   機能：Web クライアントに設定値を反映する。
    ' *******************************************************************************
    Public Sub ConfigureWebSettings(ByRef web As WebDavClient)

        ' The counters are reset because each sync builds a new client and configures it once.
        ' The rest copies the current ini settings. LogVerbose is trimmed before conversion;
        ' ProgressDisplay is not.
        web.ErrorCount = 0
        web.BytesUploaded = 0
        web.PauseSeconds = StartupModule.Ini.Settings.WeightTime
        web.VerboseLogging = string_.ToBoolean(StartupModule.Ini.Settings.FtpSysLogFlag.Trim())
        ' ReservedFlag1 is assigned as is, while the two ini strings go through ToBoolean.
        web.ShowErrorDialog = StartupModule.Ini.Settings.ReservedFlag1
        web.ShowProgress = string_.ToBoolean(StartupModule.Ini.Settings.ProcessDisplay)

    End Sub

    ' *******************************************************************************
    '   機能：接続（ログイン）テスト。設定値で接続し、ルートフォルダの一覧を取得する。
    '   戻り値：1 成功、-1 失敗。message に結果の文言を返す（ダイアログは出さない）。
    ' *******************************************************************************
    Public Function TestConnection(ByVal settings As WebDavClient.ConnectionSettings, ByRef message As String, ByVal logFilePath As String, ByVal showProgress As Boolean) As Integer

        ' Starts as an empty string, so CStr at the failure message still yields text if
        ' CheckConnection leaves it unchanged.
        Dim detail As Object = ""

        ' OrElse short-circuits, so Trim is never called on Nothing; a URL of only spaces also
        ' fails.
        If settings.BasePath Is Nothing OrElse settings.BasePath.Trim = "" Then
            message = "接続失敗" & vbCrLf & vbCrLf & "接続先サーバのＵＲＬが、未設定です。"
            Return -1
        End If

        Dim web As New WebDavClient(settings, "", "", "", False)
        ConfigureWebSettings(web)
        web.LogFilePath = logFilePath
        ' Replaces the ini-based ShowProgress set just above by ConfigureWebSettings.
        web.ShowProgress = showProgress

        ' A result of zero is treated as failure, the same as a negative one.
        If web.CheckConnection(detail) > 0 Then
            message = "接続 成功" & vbCrLf & vbCrLf & "URL=" & settings.BasePath
            Return 1
        End If

        message = "接続失敗" & vbCrLf & vbCrLf & "URL=" & settings.BasePath & vbCrLf & "err=" & CStr(detail)
        Return -1

    End Function

End Module
