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
        web.ShowErrorDialog = StartupModule.Ini.Settings.ReservedFlag1
        web.ShowProgress = string_.ToBoolean(StartupModule.Ini.Settings.ProcessDisplay)

    End Sub

End Module
