' Runs the whole startup sequence of a backup and upload tool. Main derives a machine key, checks
' the license, and parses command-line switches and dropped paths. It then prepares the per-user
' work folder and INI file, opens two Access databases, and dispatches on RunMode: the interactive
' form, a background batch backup, an immediate upload of dropped files, or queuing dropped files
' without uploading. Three start flags (front, back, batch) stored in the INI file under
' AppGlobals.InstanceId are shared between running copies; they refuse a second start and block
' drops while a batch runs. Most paths end with the End statement, usually through
' FinalizeSession, which closes both connections, cleans work folders, compacts oversized
' databases and saves settings.
Imports System.IO
Module StartupModule
    '// ------------------------------------------------------------
    Public Ini As AppConfig
    ''' <summary>
    ''' System log writer, created only after both databases have opened. Code that runs before that
    ''' point in Main writes nothing to it.
    ''' </summary>
    Public Log As LogWriter
    ''' <summary>
    ''' Built from the default user and MachineName plus the default password, the same string that
    ''' seeds CryptKey; Initialize is then called with the work folder.
    ''' </summary>
    Public Sync As SettingsStore
    '// ------------------------------------------------------------
    Public CryptKey As ConfigSerializer.CryptoKey = Nothing
    ''' <summary>
    ''' Set in Main from the license level. True allows three servers; False limits
    ''' AppGlobals.ServerCount to one and blanks the paid-only settings.
    ''' </summary>
    Public IsLicensed As Boolean = False
    Public EditionTitle As String = ""
    ''' <summary>
    ''' Holds -9 until Main reads LicenseInfo.GetLicenseLevel. A value above 0 counts as licensed;
    ''' values above TrialLevel are logged as the paid edition.
    ''' </summary>
    Public LicenseState As Integer = -9
    Public RunMode As Integer = 0
    ''' <summary>
    ''' The numeric order of the four modes is relied on. Main creates the work folders and logs
    ''' settings when RunMode is below ModeDropReserve (modes 1 to 3). It logs folder slots and
    ''' database settings only below ModeDropUpdate (modes 1 and 2).
    ''' </summary>
    Public Const ModeManual As Integer = 1
    Public Const ModeBackground As Integer = 2
    Public Const ModeDropUpdate As Integer = 3
    Public Const ModeDropReserve As Integer = 4
    Public Const ItemLimit As Integer = 9
    Private Common As New BackupSettings
    Private FileOps As New FileCollector
    Private DbRunner As New DbCommandRunner
    Private PathOps As New PathBuilder

    ''' <summary>
    ''' String values stored for every start flag; the duplicate-start and batch-running checks
    ''' compare the INI text with FlagOn.
    ''' </summary>
    Public Const FlagOn As String = "1"
    Public Const FlagOff As String = "0"

    ''' <summary>
    ''' Resolved in Main as the first non-empty of GetMachineKey (trimmed), GetHostName and
    ''' Environment.MachineName. It is concatenated with the default password to seed both CryptKey
    ''' and the SettingsStore.
    ''' </summary>
    Public MachineName As String = ""
    ''' <summary>
    ''' Snapshots of the three INI start flags, read in Main after a first instance has reset them;
    ''' they feed the duplicate-start checks, mode choice and log dump.
    ''' </summary>
    Public FrontModeState As String = "0"
    Public BackModeState As String = "0"
    Public BatModeState As String = "0"

    ''' <summary>
    ''' INI key names for the three start flags, the date of the last trial reminder and the shared
    ''' up/down stop flag handled by FileTransferModule.
    ''' </summary>
    Public Const FrontModeKey As String = "FrontMode"
    Public Const BackModeKey As String = "BackMode"
    Public Const BatModeKey As String = "BatMode"
    Public Const ShiyouMsgDateKey As String = "Shiyou_MsgDate"
    Public Const UpDnStopKey As String = "UpDnStop"
    Private EncodedTag As String = "dJt/sw=="

    Private Const EncodedText1 As String = "KfDcV8oJJrsnU8neE7kFR7zWVNHXE/n7S/3d"
    Private Const EncodedText2 As String = "iM6+1rfUkqvL2LCX"
    ''' <summary>
    ''' Decoded through StringCipher.Decode and shown together in one message box when
    ''' LicenseCheck.Verify(0) fails, just before the process ends.
    ''' </summary>
    Private LicenseMessage1 As String = "NSntYwQBY1lP9OgcycZK8e5YkTb+51vq/WDK5lDaAFD9Hk/tAo1EAPFc/tE="
    Private LicenseMessage2 As String = "Ke7kV5yUIer/R0jfZ6wJD0gnMXTfX/sDC/gqX+/+U+9hYJ6FPr1BN0JQEJjIAE3tDX85OuLJC+BDMjovOHhcKGzIZ7DwAkoFNAHmA+fcQAhm"
    Private LicenseMessage3 As String = "KxvaWc0NJroWV8ntE7biSfS7V/HNE/f0S/y9R+/jO+4NWO0SKe/nJ9T3J74cQvHKTO32TeU4MdTxRNTv"

    Public PendingCheckIndex As Integer = -1
    Public PreviousIndex As Integer = -1

    '// ------------------------------------------------------------
    <STAThread()>
    Public Sub Main()
        Dim tableResult As String
        Dim spanMode As Integer
        Dim isBackground, forceFull, hasCommandLine As Boolean
        Dim args() As String
        Dim zipDllPath As String
        Dim dropFiles() As String
        Dim stopRequest As Boolean
        Dim result As Integer
        Dim copyResult As String
        Dim errorMessage As String
        Dim dateSuffix As String
        Dim sourcePath, destPath As String
        Dim isSingle As Boolean
        Dim isDuplicate As Boolean = False
        Dim processName As String
        Dim argIndex, dropCount As Integer
        Dim arg As String
        Dim answer As DialogResult
        Dim today, lastDate As String
        Dim remainingDays As Integer
        Dim backupFile, note As String
        Dim serverIndex, slotIndex, fileIndex As Integer
        Dim enteredPassword As String
        Dim startTick, elapsed, totalElapsed As Integer
        Dim hostName As String

        ' Defaults before parsing: no switches and no stop request, no dropped files, span mode 1
        ' (on), and no forced full license.
        isBackground = False
        hasCommandLine = False
        stopRequest = False
        dropFiles = New String() {}
        spanMode = 1
        forceFull = False
        errorMessage = ""
        result = 0
        isSingle = False
        ' Cleared here and set again only when the server URL or data password is missing. At the
        ' end of the interactive session SaveSettingsReport is skipped while it is True.
        ConfigSerializer.HasConfigError = False

        ' Example fallback: if GetMachineKey trims to an empty string and GetHostName also returns
        ' an empty string, Environment.MachineName is used. The chosen name changes the cipher
        ' key, so settings encrypted under one name decrypt only with the same name.
        MachineName = Common.GetMachineKey().Trim
        If MachineName = "" Then
            MachineName = Common.GetHostName()
            If MachineName = "" Then
                MachineName = System.Environment.MachineName
            End If
        End If

        ' The key and StringCipher must be ready before the license messages are decoded and
        ' before any stored password is decrypted later in Main.
        ConfigSerializer.InitKey(CryptKey, MachineName + ConnectionDefaults.DefaultPassword)
        StringCipher.Initialize()

        ' InstanceId selects the INI section under which all start flags and the reminder date are
        ' kept, so every flag read and write below uses it.
        AppGlobals.InstanceId = AppGlobals.OemCode

        Sync = New SettingsStore(ConnectionDefaults.DefaultUser, MachineName + ConnectionDefaults.DefaultPassword)

        ' Counts processes sharing this process's name; more than one means another copy is
        ' running. When the name equals the tested literal, neither isDuplicate nor isSingle is
        ' set, so both stay False.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            processName = Process.GetCurrentProcess.ProcessName
            If processName = "Fonline.vshost" Then
            Else
                isDuplicate = True
            End If
        Else
            isSingle = True
        End If

        ' The license is verified before command-line arguments are even read; on failure the
        ' three decoded messages are shown and the process ends.
        If LicenseCheck.Verify(0) = False Then
            MessageBox.Show(StringCipher.Decode(LicenseMessage1) + vbCrLf + vbCrLf + StringCipher.Decode(LicenseMessage2) + vbCrLf + vbCrLf + StringCipher.Decode(LicenseMessage3) + vbCrLf + vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End
        End If

        ' GetCommandLineArgs puts the executable path at index 0, so Length >= 2 means at least
        ' one real argument was given.
        args = System.Environment.GetCommandLineArgs()

        AppGlobals.EndMessageFlag = ""

        If args.Length >= 2 Then

            hasCommandLine = True

            For argIndex = 0 To args.Length - 1

                ' Upper-casing makes switches case-insensitive: "/s", "/S" and "/fs" all request a
                ' stop. The loop starts at index 0, so the executable path is also compared, but
                ' it does not normally equal a switch.
                arg = args(argIndex).ToUpper

                If arg = "/FS" OrElse arg = "/S" Then
                    ' A stop request is handled right after the INI object exists: the user
                    ' confirms, the shared stop flag is set, and the process ends without starting
                    ' any mode.
                    stopRequest = True
                ElseIf arg = "/BK" Then
                    isBackground = True
                ElseIf arg = "/BACKGROUND" Then
                    isBackground = True
                ElseIf arg = "/EM" Then
                    AppGlobals.EndMessageFlag = "1"
                ElseIf arg = "/NM" Then
                    ' スパン処理を止める
                    spanMode = 0
                ElseIf arg = "/FR" Then
                    forceFull = True
                End If
            Next
        End If

        ' Dropped paths are collected only for non-background command-line starts, so a "/BK" run
        ' ignores any paths passed alongside it.
        If hasCommandLine = True And isBackground = False Then
            dropCount = 0

            ' Index 1 onward skips the executable. An argument counts as a dropped path when it
            ' does not start with "/", or when a file or folder by that name exists. Example: args
            ' "/EM" and "C:\a b.txt" yield dropFiles = {"C:\a b.txt"}. Each hit grows the array by
            ' one with ReDim Preserve, and double quotes are stripped.
            For argIndex = 1 To args.Length - 1
                ' An existing file or folder ("/home/...") is a dropped file, not a switch.
                If Common.TrimToLength(args(argIndex), 1) <> "/" OrElse File.Exists(args(argIndex)) OrElse Directory.Exists(args(argIndex)) Then
                    ReDim Preserve dropFiles(dropCount)

                    dropFiles(dropCount) = Common.RemoveChars(args(argIndex), """")

                    dropCount += 1
                End If
            Next
        End If

        ' //////////////////////////////////////////////////////////////////////////////
        ' // 　作業フォルダーの指定を行う。
        AppGlobals.WorkFolder = FileOps.GetAppDataFolder("Fonline", ConnectionDefaults.DefaultUser) + "\"
        result = Sync.Initialize(AppGlobals.WorkFolder, "")

        ' CreateDirectory does nothing when the folder already exists, so this is harmless on
        ' every start after the first.
        Directory.CreateDirectory(AppGlobals.WorkFolder)

        ' // ファイルを物理フォルダーに作成
        AppGlobals.IniFilePath = FileOps.NormalizePath(AppGlobals.WorkFolder + "Fonline.ini")

        ' Ini has to exist before the stop handling and the start-flag reset that follow.
        Ini = New AppConfig(AppGlobals.IniFilePath)

        ' //////////////////////////////////////////////////////////////////////////////////
        ' // 初期化
        ' ////////////////////////////////////////////////////////////////////////////////////

        If stopRequest = True Then

            ' Only the flag is set here. RunBackgroundBackup in the running copy checks
            ' IsUpDnStopEnabled after each server's folder backup and returns -99999 when it is
            ' set, so stopping can take a while.
            answer = MessageBox.Show("Up Down 処理を停止しますか ？" + vbCrLf + vbCrLf + "注）停止するまでには、暫く時間がかかる場合があります。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = DialogResult.Yes Then
                ' // UP/DN　処理を止める。
                Call FileTransferModule.SetUpDnStopFlag(True)
            End If
            End
        End If

        ' Any start that is not a stop request clears the shared stop flag, so an earlier stop
        ' request cannot abort this new run.
        Call FileTransferModule.SetUpDnStopFlag(False)

        ' Runs only when no duplicate was detected. The first copy resets all three start flags; a
        ' second copy leaves them so the checks below see what the running copy has set.
        If isDuplicate = False Or isSingle = True Then
            ' // 全てのスタートフラグを 「立っていない」に初期化
            result = Ini.SetStartMode(AppGlobals.InstanceId, FrontModeKey, FlagOff)
            result = Ini.SetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOff)
            result = Ini.SetStartMode(AppGlobals.InstanceId, BatModeKey, FlagOff)
        End If

        FrontModeState = Ini.GetStartMode(AppGlobals.InstanceId, FrontModeKey, FlagOff)

        BackModeState = Ini.GetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOff)

        BatModeState = Ini.GetStartMode(AppGlobals.InstanceId, BatModeKey, FlagOff)

        ' The optional zip library is detected by file presence next to the executable; the result
        ' is only stored in HasZipLibrary and logged here.
        zipDllPath = Application.StartupPath + "\" + "DotNetZip.dll"

        If File.Exists(zipDllPath) Then
            AppGlobals.HasZipLibrary = True
        Else
            AppGlobals.HasZipLibrary = False
        End If

        ' //////////////////////////////////////////////////////////////////////////////////
        '  //  2重起動チェック
        ' ////////////////////////////////////////////////////////////////////////////////////

        If stopRequest = True Then
            GoTo ModeSelect
        End If

        ' A second background batch is refused only when the batch flag is on and another copy is
        ' running. A batch start with the flag off proceeds even if another copy exists.
        If hasCommandLine = True And isBackground = True And BatModeState = FlagOn And isDuplicate = True Then
            MessageBox.Show("＜＜ ２重起動エラー ＞＞b" + vbCrLf + vbCrLf + "このプログラムは、２重起動出来ません。" + vbCrLf + vbCrLf + "右下のタスクトレイの上矢印アイコンが消えてから、" + vbCrLf + "再度、試みて下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End
        End If

        ' A plain interactive start is refused only when the front flag shows another interactive
        ' session; a second interactive copy started while only a batch runs passes this check.
        If hasCommandLine = False And FrontModeState = FlagOn And isDuplicate = True Then
            MessageBox.Show("＜＜ ２重起動エラー ＞＞s" + vbCrLf + vbCrLf + "このプログラムは、２重起動出来ません。" + vbCrLf + vbCrLf + "", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End
        End If
ModeSelect:

        ' Worked cases: "/BK" gives mode 2. A dropped file gives mode 3 when the back flag is off,
        ' or mode 4 when a drop upload already holds it. "/FR" with anything gives mode 1.
        ' Arguments that are neither "/BK" nor "/FR" still count as a command-line start and
        ' choose a drop mode, possibly with an empty dropFiles array.
        If hasCommandLine = True Then
            ' // コマンドライン起動の場合
            If forceFull = False Then
                If isBackground = True Then
                    RunMode = ModeBackground
                Else
                    If BackModeState = FlagOff Then
                        RunMode = ModeDropUpdate
                    Else
                        RunMode = ModeDropReserve
                    End If
                End If
            Else
                RunMode = ModeManual
            End If
        Else
            ' // コマンドラインで起動していない
            RunMode = ModeManual
        End If

        ' // バッチ処理中に、ドラッグドロップでスタートした場合
        If RunMode = ModeDropUpdate Or RunMode = ModeDropReserve Then
            ' Both drop modes are refused while the batch flag is on, so dropped files never
            ' interleave with a background backup.
            If BatModeState = FlagOn Then
                MessageBox.Show("現在、バッチ処理が動いています。" + vbCrLf + vbCrLf + "バックアップ処理中です。" + vbCrLf + vbCrLf + "その処理が終わってから、ドラッグドロップして下さい。", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End
            End If
        End If

        ' //////////////////////////////////////////////////////////////////////////////////
        '  //  レジストチェック
        ' ////////////////////////////////////////////////////////////////////////////////////

        Call DbSetup.RegisterDataSource("FonlineDB", "", "")

        ' "/FR" replaces the detected level with FullLevel before the licensed test.
        LicenseState = LicenseInfo.GetLicenseLevel()
        If forceFull = True Then
            LicenseState = LicenseInfo.FullLevel
        End If
        If LicenseState > 0 Then
            IsLicensed = True
            If StringCipher.Decode("") = LicenseInfo.GetSerialCode() Or StringCipher.Decode("") = LicenseInfo.GetSerialCode() Then
                IsLicensed = False
            End If
        Else
            ' With level 0 or below, ShowTrialExpired decides: True continues as licensed,
            ' anything else ends the process.
            IsLicensed = False
            IsLicensed = LicenseInfo.ShowTrialExpired("試用期間が過ぎました。", "")
            If IsLicensed = True Then
            Else
                End
            End If
        End If

        ' ServerCount bounds every per-server loop below, including the settings dump, the drop
        ' queueing and RunBackgroundBackup.
        If IsLicensed = True Then
            AppGlobals.ServerCount = 3
        Else
            AppGlobals.ServerCount = 1
        End If

        ' After loading, the reserved fields are cleared so nothing from a previous run survives.
        ' Each mode then stamps ReservedText4 ("Form", "Bat" or "Drop"); the reserve-drop mode
        ' leaves it at "None".
        Ini.LoadSettings()

        Ini.Settings.ReservedText1 = ""
        Ini.Settings.ReservedText2 = ""
        Ini.Settings.ReservedText3 = ""
        Ini.Settings.ReservedNumber1 = 0
        Ini.Settings.ReservedFlag1 = False
        Ini.Settings.ReservedText4 = "None"

        ' ReservedNumber2 carries the span setting: 1 by default, 0 when "/NM" was given.
        Ini.Settings.ReservedNumber2 = spanMode

        ' Folder slots are loaded from the INI and old files cleaned up only when FolderSlotCount
        ' is above zero.
        If FolderSettings.FolderSlotCount > 0 Then
            result = FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)
            Call CleanupHelper.CleanupOldFiles()
        End If

        ' The trial reminder and daily INI backup run only for licensed trial use outside
        ' background mode, and only when the stored date differs from TodayNumber, so they run at
        ' most once per day.
        If IsLicensed = True And LicenseState = LicenseInfo.TrialLevel And RunMode <> ModeBackground Then

            remainingDays = LicenseInfo.GetRemainingDays()

            today = Common.TodayNumber().ToString

            lastDate = Ini.GetStartMode(AppGlobals.InstanceId, ShiyouMsgDateKey, "19120102")

            If today <> lastDate Then
                ' //////////////////////////////////////////////////////////////////////////////////
                ' // 時間がかかるので、日に１回行う。
                ' ////////////////////////////////////////////////////////////////////////////////////
                If remainingDays <= 14 And remainingDays > 7 Then
                    MessageBox.Show("＜＜ ご注意 ＞＞" & vbCrLf & vbCrLf & "試用期間が、残り少なくなってきました。" & vbCrLf & vbCrLf & "残日数= " & remainingDays, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

                If remainingDays <= 7 And remainingDays >= 0 Then
                    note = "注意）試用期間が過ぎたら、使えなくなります。"
                    MessageBox.Show("＜＜ 試用期間終了間際 ＞＞" & vbCrLf & vbCrLf & "もうすぐ、試用期間が終了します。" & vbCrLf & vbCrLf & "残日数= " & remainingDays & vbCrLf & vbCrLf & note, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If

                ' // 　一日に１回、ファイルをバックアップする。
                backupFile = AppGlobals.IniFilePath + "_bk.tmp"

                FileOps.RotateBackups(backupFile, 7)

                Try
                    File.Copy(AppGlobals.IniFilePath, backupFile)
                Catch ex As Exception
                End Try

                ' The date is written only after the reminder and backup, so a run that ends
                ' before this point repeats them on the next start.
                result = Ini.SetStartMode(AppGlobals.InstanceId, ShiyouMsgDateKey, today)
            End If
        End If

        ' All working subfolders sit under WorkFolder; they are only created further down, and
        ' only for modes 1 to 3.
        AppGlobals.DownloadFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "BkOnDown\")

        AppGlobals.UploadFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "BkOnUp\")

        AppGlobals.TempFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "BkOnTmp\")

        AppGlobals.LogFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "BkOnLog\")
        AppGlobals.BatchFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "BkOnBat\")

        ' Every log file name carries the same per-run timestamp suffix, so each run writes its
        ' own set of files.
        dateSuffix = "_" + Common.bmfGetTimeStamp()

        AppGlobals.SysLogFile = AppGlobals.LogFolder + "SysLog" + dateSuffix + ".txt"
        AppGlobals.WebLogFilePath = AppGlobals.LogFolder + "__DebugLog" + dateSuffix + ".txt"
        AppGlobals.UploadLogFile = AppGlobals.LogFolder + "_UpLoadLog_" + dateSuffix + ".txt"
        AppGlobals.DownloadLogFile = AppGlobals.LogFolder + "_DownLoadLog_" + dateSuffix + ".txt"
        ' ErrorCount collects upload errors; the drop upload reads it at the end to choose between
        ' the error box and the optional log view.
        AppGlobals.ErrorCount = 0

        ' A missing server URL, or else a missing data password, forces manual mode and sets
        ' HasConfigError, even for background or drop starts. Only the first missing item is
        ' reported because of the ElseIf.
        If Ini.Settings.Servers(0).BasePath.Trim = "" Then
            ' // エラー時の戻り場所をスタートモードにする
            MessageBox.Show("注意) インストール直後は、必ず表示されます。" + vbCrLf + vbCrLf + "＜＜ 接続環境 設定エラー   ＞＞" + vbCrLf + vbCrLf + "まだ、環境設定が行われていません。" + vbCrLf + "接続先サーバが未設定です。" + vbCrLf + vbCrLf + "まず、環境設定を行って下さい。" + vbCrLf + vbCrLf + "メニューバー --> オプション  -->詳細設定", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            RunMode = ModeManual
            ConfigSerializer.HasConfigError = True
        ElseIf Ini.Settings.UserPassword.Trim = "" Then
            ' // エラー時の戻り場所をスタートモードにする
            MessageBox.Show("＜＜ 接続環境 設定エラー   ＞＞" + vbCrLf + vbCrLf + "まだ、環境設定が行われていません。" + vbCrLf + "データ暗号用パスワードが未設定です。" + vbCrLf + vbCrLf + "まず、環境設定を行って下さい。" + vbCrLf + vbCrLf + "メニューバー --> オプション  -->詳細設定", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            RunMode = ModeManual
            ConfigSerializer.HasConfigError = True
        End If

        ' //////////////////////////////////////////////////////////////////////////////////
        ' // 　必要なフォルダ・ーを作る。
        ' ////////////////////////////////////////////////////////////////////////////////////
        If RunMode < ModeDropReserve Then
            Directory.CreateDirectory(AppGlobals.DownloadFolder)
            Directory.CreateDirectory(AppGlobals.UploadFolder)
            Directory.CreateDirectory(AppGlobals.TempFolder)
            Directory.CreateDirectory(AppGlobals.LogFolder)
            Directory.CreateDirectory(AppGlobals.BatchFolder)

            result = FileOps.DeleteOldFiles(AppGlobals.LogFolder, 7, "*.*")
        End If

        If RunMode = ModeManual Then
            ' The form mode first tries a fixed folder at the drive root. If CheckFolderAccess
            ' returns anything but 0, a subfolder of the work folder is used instead. Creation
            ' errors are ignored in both cases.
            AppGlobals.PluginFolder = "c:\#!"

            Try
                Directory.CreateDirectory(AppGlobals.PluginFolder)
            Catch ex As Exception
            End Try

            If FileOps.CheckFolderAccess(AppGlobals.PluginFolder) = 0 Then
            Else
                AppGlobals.PluginFolder = FileOps.NormalizePath(AppGlobals.WorkFolder + "\#!")

                Try
                    Directory.CreateDirectory(AppGlobals.PluginFolder)
                Catch ex As Exception
                End Try
            End If
        End If

        ' //////////////////////////////////////////////////////////////////////////////////
        ' // Fonline.mdb　ファイルを作る。
        ' ////////////////////////////////////////////////////////////////////////////////////
        sourcePath = ""
        destPath = ""
        copyResult = ""
        ' Each database is copied from its template beside the executable into the work folder by
        ' CopyIfMissing. The work-folder copy is then opened with its own password.
        sourcePath = Application.StartupPath + "\" + "Fonline_org.mdb"
        destPath = AppGlobals.WorkFolder + "Fonline.mdb"

        copyResult = FileOps.CopyIfMissing(sourcePath, destPath)

        AppGlobals.MainConnectionString = DbRunner.BuildConnectionString(destPath, AppGlobals.MainDbPassword)

        result = DbRunner.OpenConnection(AppGlobals.MainConnection, AppGlobals.MainConnectionString, errorMessage)
        ' A result below 1 means the open failed. The process ends with the returned message,
        ' because every mode needs the main database.
        If result < 1 Then
            MessageBox.Show("Fonline.mdb DBのオープンに失敗しました。" + vbCrLf + vbCrLf + "ErMsg=" + errorMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End
        End If

        AppGlobals.RecordStore = New OdbcRecordStore(AppGlobals.MainConnection)
        AppGlobals.DataAccess = New OdbcDataAccess(AppGlobals.MainConnection)
        ' CreateTable returns a string; when it comes back empty, the file index is rebuilt
        ' through PathRegistry.
        tableResult = AppGlobals.DataAccess.CreateTable()
        If tableResult = "" Then
            result = PathRegistry.RebuildFileIndex(Nothing)
        End If
        ' //////////////////////////////////////////////////////////////////////////////////
        ' // Fonline.mdb　ファイルを作る。　終わり
        ' ////////////////////////////////////////////////////////////////////////////////////

        ' //////////////////////////////////////////////////////////////////////////////////
        ' // BakupLog.mdb　ファイルを作る。
        ' ////////////////////////////////////////////////////////////////////////////////////
        sourcePath = Application.StartupPath + "\" + "BakupLog_org.mdb"
        destPath = AppGlobals.WorkFolder + "BakupLog.mdb"

        copyResult = FileOps.CopyIfMissing(sourcePath, destPath)
        AppGlobals.LogConnectionString = DbRunner.BuildConnectionString(destPath, AppGlobals.LogDbPassword)

        result = DbRunner.OpenConnection(AppGlobals.LogConnection, AppGlobals.LogConnectionString, errorMessage)
        ' Opening the log database follows the same rule: any result below 1 ends the process.
        If result < 1 Then
            MessageBox.Show("BakupLog.mdb DBのオープンに失敗しました。" + vbCrLf + vbCrLf + "ErMsg=" + errorMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End
        End If

        AppGlobals.LogStore = New OdbcTableAccess(AppGlobals.LogConnection)
        ' //////////////////////////////////////////////////////////////////////////////////
        ' // BakupLog.mdb　ファイルを作る。　終わり
        ' ////////////////////////////////////////////////////////////////////////////////////

        Log = New LogWriter(AppGlobals.SysLogFile, 0)

        If IsLicensed = True Then
            If LicenseState > LicenseInfo.TrialLevel Then
                EditionTitle = "【有料版(DB対応)】"
            Else
                EditionTitle = "【試用版(DB対応)】"
            End If
        Else
            ' Free edition: the three slot batch files are blanked, and server 0 is forced to one
            ' retry, split size 100000 and codec off. With ServerCount at 1 the extra-server loop
            ' runs from 1 to 0, so it never executes.
            EditionTitle = "【Free版(個人使用限定)】"

            ' //////////////////////////////////////////////////////////////////////////////////
            ' // パラメータの設定
            ' ////////////////////////////////////////////////////////////////////////////////////
            For slotIndex = 0 To 2
                FolderSettings.FolderSlots(slotIndex).BatchFile = ""
            Next slotIndex

            Ini.Settings.Servers(0).RetryCount = 1
            Ini.Settings.Servers(0).SplitSizeMb = 100000
            Ini.Settings.Servers(0).PathCodecEnabled = False

            For serverIndex = 1 To AppGlobals.ServerCount - 1
                Ini.Settings.Servers(serverIndex).BasePath = ""
                Ini.Settings.Servers(serverIndex).RetryCount = 1
                Ini.Settings.Servers(serverIndex).SplitSizeMb = 100000
                Ini.Settings.Servers(serverIndex).PathCodecEnabled = False
            Next serverIndex

            Ini.Settings.AccessDb1 = ""
            Ini.Settings.AccessDb2 = ""
            Ini.Settings.AccessDb3 = ""

            Ini.Settings.SqlBatchFile1 = ""
            Ini.Settings.SqlBatchFile2 = ""
            Ini.Settings.SqlBatchFile3 = ""
            Ini.Settings.SqlBackupFile1 = ""
            Ini.Settings.SqlBackupFile2 = ""
            Ini.Settings.SqlBackupFile3 = ""
            ' //////////////////////////////////////////////////////////////////////////////////
            ' // パラメータの設定、終わり
            ' ////////////////////////////////////////////////////////////////////////////////////
        End If

        Log.WriteLine(EditionTitle)

        ' //////////////////////////////////////////////////////////////////////////////////
        ' // 起動モードの設定
        ' ////////////////////////////////////////////////////////////////////////////////////
        '                                                  //  1, マニュアル操作
        '                                                  //  2, バックグランド  バッチ処理
        '                                                  //  3, ドラッグ・ドロップ 更新処理
        '                                                  //  4，ドラッグ・ドロップ 予約処理
        Select Case RunMode
            Case ModeManual
                Log.WriteLine("＜＜  マニュアル操作、開始  ＞＞")
            Case ModeBackground
                Log.WriteLine("＜＜  バックグランド  バッチ処理、開始  ＞＞")
            Case ModeDropUpdate
                Log.WriteLine("＜＜  ドラッグ・ドロップ 更新処理、開始  ＞＞")
            Case ModeDropReserve
                Log.WriteLine("＜＜  ドラッグ・ドロップ 予約処理、開始  ＞＞")
            Case Else
                Log.WriteLine("＜＜  処理モード選択エラー  ＞＞")
        End Select

        ' The full settings dump is written for modes 1 to 3. Decrypted passwords go through
        ' MaskSecret, so the log shows only whether each one is set; user IDs are written as
        ' decrypted text.
        If RunMode < ModeDropReserve Then
            Log.WriteLine("タイトル定数  =" + AppGlobals.TitleText)
            Log.WriteLine("重複起動FG    =" & isDuplicate)
            Log.WriteLine("BkUpModeFg    =" & isBackground)
            Log.WriteLine("CmdLineFG     =" & hasCommandLine)
            Log.WriteLine("StartModeFront=" + FrontModeState)
            Log.WriteLine("StartModeBack =" + BackModeState)
            Log.WriteLine("StartModeBat  =" + BatModeState)
            Log.WriteLine("WorkFolder    =" + AppGlobals.WorkFolder)
            Log.WriteLine("Folder_log    =" + AppGlobals.LogFolder)
            Log.WriteLine("Folder_Out    =" + AppGlobals.DownloadFolder)
            Log.WriteLine("Folder_In     =" + AppGlobals.UploadFolder)
            Log.WriteLine("Folder_tmp    =" + AppGlobals.TempFolder)
            Log.WriteLine("Folder_bat    =" + AppGlobals.BatchFolder)
            Log.WriteLine("SysLogFile    =" + AppGlobals.SysLogFile)
            Log.WriteLine("DavLogFile    =" + AppGlobals.WebLogFilePath)
            Log.WriteLine("SysPassWord   =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SysPassword)))
            Log.WriteLine("SyncFg        =" + Ini.Settings.SyncEnabled.ToString)
            Log.WriteLine("FontType      =" + Ini.Settings.FontType)
            Log.WriteLine("FontSize      =" + Ini.Settings.FontSize.ToString)
            Log.WriteLine("FontMainFolder=" + Ini.Settings.FontMainFolder.ToString)
            Log.WriteLine("DownLdDst     =" + Ini.Settings.DownloadDestination.ToString)
            Log.WriteLine("D_OPC         =" + Ini.Settings.OpcFlag.ToString)
            Log.WriteLine("DownLdOverWtFG=" + Ini.Settings.DownloadOverwrite.ToString)
            Log.WriteLine("DownLdShiftCnt=" + Ini.Settings.DownloadShiftCount.ToString)
            Log.WriteLine("FileShare     =" + Ini.Settings.FileShareEnabled.ToString)
            Log.WriteLine("UserPassWd    =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.UserPassword)))
            Log.WriteLine("CopPassWd     =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.CopPassword)))
            Log.WriteLine("WeightTime    =" & Ini.Settings.WeightTime & " 秒")
            Log.WriteLine("ProsessDisp   =" + Ini.Settings.ProcessDisplay)
            Log.WriteLine("CmpBcodeFG    =" + Ini.Settings.ArchiveMode.ToString)
            Log.WriteLine("DotNetZipFG   =" + AppGlobals.HasZipLibrary.ToString)
            Log.WriteLine("FTPsysLogFG   =" + Ini.Settings.FtpSysLogFlag)
            Log.WriteLine("WkFolderDellFG=" + Ini.Settings.WorkFolderDeleteFlag)
            Log.WriteLine("CopyEndMsg    =" + Ini.Settings.CopyEndMessage.ToString)
            Log.WriteLine("NoCompressionFg    =" + Ini.Settings.NoCompression.ToString)
            Log.WriteLine("NoCompressExtension=" + Ini.Settings.NoCompressExtensions)
            Log.WriteLine("Timer_Start   =" + Ini.Settings.TimerStart)
            Log.WriteLine("Timer_HH      =" & Ini.Settings.TimerHours)
            Log.WriteLine("Timer_MM      =" & Ini.Settings.TimerMinutes)

            For serverIndex = 0 To AppGlobals.ServerCount - 1
                Log.WriteLine("s_name          =" + Ini.Settings.Servers(serverIndex).DisplayName)
                Log.WriteLine("URL             =" + Ini.Settings.Servers(serverIndex).BasePath)
                Log.WriteLine("BaseFolder      =" + Ini.Settings.Servers(serverIndex).RootFolder)
                Log.WriteLine("Basic_ID        =" + ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.Servers(serverIndex).UserName))
                Log.WriteLine("Basic_PW        =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.Servers(serverIndex).Password)))
                Log.WriteLine("UpLoadMaxSixe   =" + Ini.Settings.Servers(serverIndex).MaxUploadMb.ToString)
                Log.WriteLine("ErrorTryMax     =" + Ini.Settings.Servers(serverIndex).PauseSeconds.ToString)
                Log.WriteLine("ErrorSleep      =" + Ini.Settings.Servers(serverIndex).RetryWaitMs.ToString)
                Log.WriteLine("TimeOut         =" + Ini.Settings.Servers(serverIndex).TimeoutMs.ToString)
                Log.WriteLine("FileNameEncodeFG=" + Ini.Settings.Servers(serverIndex).ConnectionMode.ToString)
                Log.WriteLine("FileBkUpNumber  =" + Ini.Settings.Servers(serverIndex).RetryCount.ToString)
                Log.WriteLine("FileCutSize     =" + Ini.Settings.Servers(serverIndex).SplitSizeMb.ToString)
                Log.WriteLine("DAV_BaseFolder  =" + Ini.Settings.Servers(serverIndex).BackupSuffix)
                Log.WriteLine("FileBcodeFg   =" + Ini.Settings.Servers(serverIndex).PathCodecEnabled.ToString)
                Log.WriteLine("FilePassWord  =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.Servers(serverIndex).CodecKey)))
            Next serverIndex

            Log.WriteLine("proxyFG         =" + Ini.Settings.ProxyFlag.ToString)
            Log.WriteLine("proxy_URL       =" + Ini.Settings.ProxyUrl)
            Log.WriteLine("proxy_ID        =" + ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.ProxyId))
            Log.WriteLine("proxy_PW        =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.ProxyPassword)))
            Log.WriteLine("proxy_Bypass    =" + Ini.Settings.ProxyBypass)

            Log.WriteLine("IconExcMask    =" + Ini.Settings.IconExcludeMask)
            Log.WriteLine("IconMatchMask  =" + Ini.Settings.IconMatchMask)
            Log.WriteLine("IconSet        =" + Ini.Settings.IconSet)
            ' Folder slot details and the Access and SQL Server settings are logged only for modes
            ' 1 and 2; the slot loop is fixed at three slots.
            If RunMode < ModeDropUpdate Then
                For slotIndex = 0 To 2
                    Log.WriteLine(slotIndex.ToString + " FBp_Folder   =" + FolderSettings.FolderSlots(slotIndex).FolderPath)
                    Log.WriteLine(slotIndex.ToString + " FBp_ExcMask  =" + FolderSettings.FolderSlots(slotIndex).ExcludeMask)
                    Log.WriteLine(slotIndex.ToString + " FBp_MatchMask=" + FolderSettings.FolderSlots(slotIndex).IncludeMask)
                    Log.WriteLine(slotIndex.ToString + " FBp_BatFile  =" + FolderSettings.FolderSlots(slotIndex).BatchFile)
                    Log.WriteLine(slotIndex.ToString + " FBp_number   =" & FolderSettings.FolderSlots(slotIndex).Number)
                    Log.WriteLine(slotIndex.ToString + " FBp_Size     =" & FolderSettings.FolderSlots(slotIndex).Size)
                Next slotIndex
                Log.WriteLine("AccessMdb_1   =" + Ini.Settings.AccessDb1)
                Log.WriteLine("AccessMdb_2   =" + Ini.Settings.AccessDb2)
                Log.WriteLine("AccessMdb_3   =" + Ini.Settings.AccessDb3)
                Log.WriteLine("AccessPw_1    =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.AccessPassword1)))
                Log.WriteLine("AccessPw_2    =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.AccessPassword2)))
                Log.WriteLine("AccessPw_3    =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.AccessPassword3)))
                Log.WriteLine("SQLBatFile_1  =" + Ini.Settings.SqlBatchFile1)
                Log.WriteLine("SQLBatFile_2  =" + Ini.Settings.SqlBatchFile2)
                Log.WriteLine("SQLBatFile_3  =" + Ini.Settings.SqlBatchFile3)
                Log.WriteLine("SQLbackupFile_1=" + Ini.Settings.SqlBackupFile1)
                Log.WriteLine("SQLbackupFile_2=" + Ini.Settings.SqlBackupFile2)
                Log.WriteLine("SQLbackupFile_3=" + Ini.Settings.SqlBackupFile3)
                Log.WriteLine("SQLID_1        =" + ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlId1))
                Log.WriteLine("SQLID_2        =" + ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlId2))
                Log.WriteLine("SQLID_3        =" + ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlId3))
                Log.WriteLine("SQLPW_1        =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlPassword1)))
                Log.WriteLine("SQLPW_2        =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlPassword2)))
                Log.WriteLine("SQLPW_3        =" + MaskSecret(ConfigSerializer.DecryptString128Bit(CryptKey, Ini.Settings.SqlPassword3)))
            End If
        End If
        ' //////////////////////////////////////////////////////////////////////////////////
        ' // 起動モードの設定、終わり
        ' ////////////////////////////////////////////////////////////////////////////////////

        Call FileTransferModule.SetUpDnStopFlag(False)

        Select Case RunMode
            ' Interactive mode: proxy settings go to Sync first. ProxyBypass is split into a list
            ' by the helper before it is passed on.
            Case ModeManual

                Ini.Settings.ReservedFlag1 = False
                Ini.Settings.ReservedText4 = "Form"

                ' // 環境更新処理
                Sync.ApplyProxy(Ini.Settings.ProxyFlag, Ini.Settings.ProxyUrl, Ini.Settings.ProxyId, Ini.Settings.ProxyPassword, Common.文字列分離取得(Ini.Settings.ProxyBypass))

                ' When SpSetting is set but differs from SysPassword, the failure counter is set
                ' to 10 with a timestamp and saved, a message is shown, and FinalizeSession ends
                ' the process.
                If Ini.Settings.SpSetting.Trim = "" Then
                    ' // 何もしない
                Else
                    If Ini.Settings.SysPassword.Trim = Ini.Settings.SpSetting.Trim Then
                    Else
                        Ini.Settings.OecCode = 10
                        Ini.Settings.OetSetting = System.DateTime.Now.ToString("yy/MM/dd HH:mm")
                        Call Ini.SaveSettings(Nothing)
                        MessageBox.Show("＜＜ システム不正操作 ＞＞" + vbCrLf + vbCrLf + "システムが不正操作されている可能性があります。" + vbCrLf + vbCrLf + "このシステムは、使用出来ません。" + vbCrLf + "再インストールをお願いします。", "システム不正操作", MessageBoxButtons.OK, MessageBoxIcon.Hand)

                        Call FinalizeSession(False)
                    End If
                End If

                ' // 警告処理
                If Ini.Settings.OecCode >= 3 Then
                    Dim waitForm As New WaitForm
                    waitForm.WaitSeconds = (Ini.Settings.OecCode - 2) * 60
                    waitForm.Message = "不正操作です。暫くお待ち下さい"
                    waitForm.MessageLabel.ForeColor = Common.WarningColor
                    waitForm.ShowDialog()
                    waitForm.Dispose()
                End If

                ' The password prompt appears only when a system password exists and OpcFlag is
                ' on. If a last failure time is recorded, it is shown on the form.
                If Ini.Settings.SysPassword.Trim = "" Then
                Else
                    If Ini.Settings.OpcFlag Then
                        enteredPassword = ""
                        Dim passwordForm As New PasswordForm
                        If Ini.Settings.OetSetting.Trim = "" Then
                        Else
                            passwordForm.FirstDescription = "パスワードを、入力して下さい。"
                            passwordForm.SecondDescription = "前回ログイン失敗：" + Ini.Settings.OetSetting.Trim
                        End If

                        passwordForm.ShowDialog()
                        If passwordForm.IsConfirmed > 0 Then
                            enteredPassword = passwordForm.EnteredPassword.Trim
                            ' The trimmed entry is compared with the upper-cased stored password,
                            ' so it matches only when EnteredPassword arrives in upper case. A
                            ' mismatch raises the counter, records the time and saves before
                            ' FinalizeSession ends the process; the Return after it is never
                            ' reached.
                            If enteredPassword <> Ini.Settings.SysPassword.Trim.ToUpper Then
                                Ini.Settings.OecCode += 1
                                Ini.Settings.OetSetting = System.DateTime.Now.ToString("yy/MM/dd HH:mm")
                                Call Ini.SaveSettings(Nothing)
                                MessageBox.Show("パスワードが違います！", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                passwordForm.Dispose()
                                Call FinalizeSession(False)
                                Return
                            End If
                        Else
                            ' Cancelling the form ends the session without raising the failure
                            ' counter.
                            passwordForm.Dispose()
                            Call FinalizeSession(False)
                            Return
                        End If
                        passwordForm.Dispose()
                    End If
                End If
                ' A successful pass clears the counter and time in memory; FinalizeSession writes
                ' them out when it saves the settings.
                Ini.Settings.OecCode = 0
                Ini.Settings.OetSetting = ""
                Log.WriteEvent("＜＜  画面操作、開始  ＞＞", "", 0)
                Call RenameDesktopShortcuts()
                ' The front flag stays on while the main form is open, so another interactive
                ' start is refused; it is turned off once the form closes, before logs older than
                ' LogKeepDays are purged.
                result = Ini.SetStartMode(AppGlobals.InstanceId, FrontModeKey, FlagOn)
                Try
                    Dim mainWindow As New MainForm
                    mainWindow.ShowDialog()
                    mainWindow.Dispose()
                Catch ex As Exception
                End Try

                result = CInt(TransferLogQueries.PurgeLogsOlderThan(AppGlobals.LogKeepDays))
                result = Ini.SetStartMode(AppGlobals.InstanceId, FrontModeKey, FlagOff)

                ' The settings report is saved only when startup found no configuration error.
                If ConfigSerializer.HasConfigError = False Then
                    result = SettingsReport.SaveSettingsReport()
                End If
                Call FinalizeSession(False)

            Case ModeBackground

                Ini.Settings.ReservedFlag1 = False
                Ini.Settings.ReservedText4 = "Bat"

                ' A stored UserPassword shorter than 10 characters is treated as unset; the batch
                ' is logged, reported and ended before any transfer.
                If Ini.Settings.UserPassword.Length < 10 Then
                    Log.WriteEvent("＜＜  バックグランド  バッチ処理、開始  ＞＞", "", 0)
                    Log.WriteEvent("エラー パスワードが設定されていないので、処理中止。", "", 0)
                    MessageBox.Show("＜＜  Fonline  ＞＞" + vbCrLf + vbCrLf + "エラー" + vbCrLf + "まだ、パスワードが登録されていないので、処理を中止します。" + vbCrLf + vbCrLf + "", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End
                End If

                Log.WriteEvent("＜＜  バックグランド  バッチ処理、開始  ＞＞", "", 0)
                ' RunBackgroundBackup normally ends the process through FinalizeSession. When it
                ' returns -99999 early, the End here closes the process.
                result = RunBackgroundBackup()

                End
            Case ModeDropUpdate

                ' The back flag is raised first, so a drop made while this upload runs chooses
                ' ModeDropReserve and only queues its files.
                result = Ini.SetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOn)

                Ini.Settings.ReservedFlag1 = False
                Ini.Settings.ReservedText4 = "Drop"

                If Ini.Settings.UserPassword.Length < 10 Then
                    Log.WriteEvent("＜＜  ドラッグ・ドロップ 更新処理、開始  ＞＞", "", 0)
                    Log.WriteEvent("エラー パスワードが設定されていないので、処理中止。", "", 0)
                    MessageBox.Show("＜＜  Fonline  ＞＞" + vbCrLf + vbCrLf + "エラー" + vbCrLf + "まだ、パスワードが登録されていないので、処理を中止します。" + vbCrLf + vbCrLf + "", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End
                End If

                Log.WriteEvent("＜＜  ドラッグ・ドロップ 更新処理、開始  ＞＞", "", 0)

                ' The status form is shown fully transparent and not visible; its labels are
                ' passed to the uploader to carry progress text.
                Dim statusForm As TrayStatusForm
                statusForm = New TrayStatusForm
                statusForm.Visible = False
                statusForm.Opacity = 0
                statusForm.Show()

                ' ///////////////////////////////////////////////////////////////////////////
                ' // キューの変更データを取得
                ' ///////////////////////////////////////////////////////////////////////////
                Log.WriteLine("キューに予約データを登録")

                ' Every dropped file is registered for every server before any upload starts. A
                ' negative result from any registration closes the form, clears the back flag and
                ' ends through FinalizeSession.
                For serverIndex = 0 To AppGlobals.ServerCount - 1
                    ' // ドラッグアンドドロップファイルをキューに登録
                    For fileIndex = 0 To dropFiles.Length - 1

                        result = FileUploader.RegisterUploadFile(serverIndex, Ini.Settings.Servers(serverIndex).BasePath, dropFiles(fileIndex), statusForm.LblStatusBar)

                        If result < 0 Then
                            statusForm.Close()
                            statusForm.Dispose()

                            result = Ini.SetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOff)

                            FinalizeSession(True)

                            End
                        End If
                    Next
                Next

                ' // 処理時間の設定
                startTick = System.Environment.TickCount() And &H7FFFFFFF
                AppGlobals.CurrentUploadName = ""
                AppGlobals.UploadedCount = 0
                AppGlobals.HostPrefix = ""

                For serverIndex = 0 To AppGlobals.ServerCount - 1
                    ' HostPrefix keeps the first two characters of the server key; the start line
                    ' is logged only for servers whose key is not empty.
                    hostName = PathOps.bzuMakeServerKey(Ini.Settings.Servers(serverIndex).BasePath).Trim
                    AppGlobals.UploadedCount = 0
                    AppGlobals.HostPrefix = Common.TrimToLength(hostName, 2)

                    If hostName <> "" Then
                        elapsed = (System.Environment.TickCount() And &H7FFFFFFF) - startTick
                        Call FileTransferModule.WriteLogEntry(0, "", "-- Upload Start --- 凡例：○(成功) －(パス)  ★(エラー)  " & hostName & "    " & CInt(elapsed / 1000) & " s", 1)
                    End If

                    ' // drag and dropをリアルタイムでUpdateする。
                    Log.WriteLine("キューのデータをアップする。" & serverIndex)
                    result = FileUploader.UploadWithRetry(serverIndex, Ini.Settings.Servers(serverIndex).BasePath, Ini.Settings.IconExcludeMask, Ini.Settings.IconMatchMask, statusForm.LblStatusFileName, statusForm.LblStatusBar)

                    ' Both the interrupt result (-99999 or lower) and any other negative result
                    ' skip the remaining servers; they differ only by comment.
                    If result <= -99999 Then
                        ' // 中断
                        Exit For
                    ElseIf result < 0 Then
                        Exit For
                    End If
                Next
                statusForm.Close()
                statusForm.Dispose()

                result = Ini.SetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOff)

                totalElapsed = (System.Environment.TickCount() And &H7FFFFFFF) - startTick

                Call FileTransferModule.WriteLogEntry(0, "", "--- End ------- " & CInt(totalElapsed / 1000) & " s/ UP=" & AppGlobals.UploadedCount & "  Err=" & AppGlobals.ErrorCount, 1)
                ' After the back flag is cleared and the total is logged, any counted error opens
                ' the upload log in Explorer and shows a message. With no errors, the log is
                ' opened only when CopyEndMessage is on.
                If AppGlobals.ErrorCount > 0 Then
                    System.Diagnostics.Process.Start("EXPLORER.EXE", """" & AppGlobals.UploadLogFile & """")
                    MessageBox.Show("<< エラー >>" & Ini.Settings.Servers(0).DisplayName & vbCrLf & vbCrLf & "アップデートでエラーが発生しました。" & vbCrLf & vbCrLf & "件数=" & AppGlobals.ErrorCount & vbCrLf & vbCrLf & "注）再度、実行すると、エラーを起したファイルのみ" & vbCrLf & "    アップデートを試みます。", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                ElseIf Ini.Settings.CopyEndMessage = True Then
                    System.Diagnostics.Process.Start("EXPLORER.EXE", """" & AppGlobals.UploadLogFile & """")
                End If

                FinalizeSession(True)

                End
            ' Reserve mode only adds dropped files to the queue for each server; the copy holding
            ' the back flag is the one that uploads.
            Case ModeDropReserve

                If Ini.Settings.UserPassword.Length < 10 Then
                    MessageBox.Show("＜＜  Fonline  ＞＞" + vbCrLf + vbCrLf + "エラー" + vbCrLf + "まだ、パスワードが登録されていないので、処理を中止します。" + vbCrLf + vbCrLf + "", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End
                End If

                Log.WriteEvent("＜＜  ドラッグ・ドロップ 予約処理、開始  ＞＞", "", 0)

                Dim statusForm As TrayStatusForm
                statusForm = New TrayStatusForm
                statusForm.Visible = False
                statusForm.Opacity = 0
                statusForm.Show()

                ' ///////////////////////////////////////////////////////////////////////////
                ' // キューの変更データを取得
                ' ///////////////////////////////////////////////////////////////////////////
                For serverIndex = 0 To AppGlobals.ServerCount - 1
                    ' // ドラッグアンドドロップファイルをキューに登録
                    For fileIndex = 0 To dropFiles.Length - 1

                        result = FileUploader.RegisterUploadFile(serverIndex, Ini.Settings.Servers(serverIndex).BasePath, dropFiles(fileIndex), statusForm.LblStatusBar)

                        If result < 0 Then
                            statusForm.Close()
                            statusForm.Dispose()

                            ' This path closes only the main connection and ends without
                            ' FinalizeSession. Settings are not saved, the start flags stay as
                            ' they are, and work folders are not cleaned.
                            DbRunner.CloseConnection(AppGlobals.MainConnection, Nothing)

                            End
                        End If
                    Next
                Next
                statusForm.Close()
                statusForm.Dispose()

                DbRunner.CloseConnection(AppGlobals.MainConnection, Nothing)

                End
            Case Else
                ' Reached only if RunMode somehow holds a value outside 1 to 4; the mode is shown
                ' and the process ends.
                MessageBox.Show("処理モードエラー" & vbCrLf & vbCrLf & "mode=" & RunMode, "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End
        End Select

        End
    End Sub
    '
    '// ------------------------------------------------------------
    '
    Private Function MaskSecret(value As String) As String
        ' Empty or Nothing gives an empty string; any other value becomes eight asterisks. The log
        ' therefore shows only whether a secret is set, never its length or content.
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        Return "********"
    End Function
    '
    '// ------------------------------------------------------------
    '
    Private Function RunBackgroundBackup() As Integer
        Dim uploadCount As Integer
        Dim statusForm As TrayStatusForm
        Dim result, errorPart, fileCount As Integer
        Dim sizePart, transferPart As Long
        Dim message As String
        Dim showProgress As Boolean
        Dim loginMessage As String = ""
        Dim errorCount As Integer = 0
        errorPart = 0
        Dim startTick As Integer
        Dim totalBytes As Long = 0
        Dim serverIndex As Integer
        Dim folderCount As Integer
        Dim dbMessage As String
        Dim remotePath, localPath As String
        Dim summary As String

        sizePart = 0
        transferPart = 0
        fileCount = 0
        message = ""
        result = 0
        uploadCount = 0

        ' The batch flag is raised before anything else, so drops and a second batch are refused
        ' for the whole run.
        result = Ini.SetStartMode(AppGlobals.InstanceId, BatModeKey, FlagOn)

        Call FileTransferModule.SetUpDnStopFlag(False)

        showProgress = False
        ' Progress display is enabled only when ProcessDisplay trims to exactly "1".
        If Ini.Settings.ProcessDisplay.Trim = "1" Then
            showProgress = True
        Else
            showProgress = False
        End If

        statusForm = New TrayStatusForm
        statusForm.Visible = False
        statusForm.Opacity = 0
        statusForm.Show()

        ' The hidden status form is shown, and the batch pauses here before the license recheck
        ' and the first server.
        Common.Sleep(10000)

        Log.SetMarker("*")
        Call Log.WriteEvent("バックグラウンド バックアップ開始。。", "", 0)

        startTick = System.Environment.TickCount() And &H7FFFFFFF

        ' A failed license recheck ends the process at once; the batch flag raised above is left
        ' on.
        If LicenseCheck.IsValid() = False Then
            End
        End If

        ' Servers with an empty BasePath are skipped. The Reserved fields are rewritten before
        ' each phase: the server key, a different code in ReservedText3 per phase, and a fresh
        ' timestamp for the login test.
        For serverIndex = 0 To AppGlobals.ServerCount - 1
            If Ini.Settings.Servers(serverIndex).BasePath.Trim = "" Then
            Else
                Ini.Settings.ReservedText1 = PathOps.bzuMakeServerKey(Ini.Settings.Servers(serverIndex).BasePath.Trim)
                Ini.Settings.ReservedText3 = "9999"
                Ini.Settings.ReservedNumber1 = 1
                Ini.Settings.ReservedText2 = Common.bmfGetTimeStamp()

                ' //　ログインテスト
                result = WebSettingsHelper.TestConnection(Ini.Settings.Servers(serverIndex), loginMessage, AppGlobals.WebLogFilePath, False)
                ' A failed login test is logged, counted as one error and stops the remaining
                ' servers too; control then falls through to the summary, which reports the error.
                If result < 0 Then
                    message = "＊＊＊＊ Backup OnLine （ＤＢを、オンラインストレージにバックアップ）  ＊＊＊＊" + vbCrLf
                    message = message + "◆★ ログインテスト 失敗 ★◆ URL=" + Ini.Settings.Servers(serverIndex).BasePath.Trim + vbCrLf
                    message = message + "     " + loginMessage
                    Log.WriteError(message)
                    Log.ShowErrors(-1, "")

                    errorCount += 1
                    Exit For
                End If

                Ini.Settings.ReservedText1 = PathOps.bzuMakeServerKey(Ini.Settings.Servers(serverIndex).BasePath.Trim)
                Ini.Settings.ReservedText3 = "0101"
                Ini.Settings.ReservedNumber1 = 1

                ' The per-phase counters are zeroed before each call and their results are added
                ' to the totals afterwards. A result of -99999 or lower returns at once, without
                ' closing the form, clearing the batch flag or calling FinalizeSession.
                sizePart = 0
                errorPart = 0
                transferPart = 0
                fileCount = 0
                result = AccessBackup.UploadAccessBackups(serverIndex, sizePart, transferPart, fileCount, errorPart, loginMessage, statusForm.LblStatusFileName, statusForm.LblStatusBar, showProgress)
                If result <= -99999 Then
                    Return result
                End If
                totalBytes += sizePart
                errorCount += errorPart
                ' For the Access and SQL Server phases, only a positive result adds to
                ' uploadCount; the folder phase below adds its file count instead of its result.
                If result > 0 Then
                    uploadCount += result
                End If

                Ini.Settings.ReservedText1 = PathOps.bzuMakeServerKey(Ini.Settings.Servers(serverIndex).BasePath.Trim)
                Ini.Settings.ReservedText3 = "0102"
                Ini.Settings.ReservedNumber1 = 1
                sizePart = 0
                errorPart = 0
                transferPart = 0
                fileCount = 0
                result = SqlServerBackup.UploadSqlBackups(serverIndex, sizePart, transferPart, fileCount, errorPart, loginMessage, statusForm.LblStatusFileName, statusForm.LblStatusBar, showProgress)
                If result <= -99999 Then
                    Return result
                End If
                totalBytes += sizePart
                errorCount += errorPart
                If result > 0 Then
                    uploadCount += result
                End If

                Ini.Settings.ReservedText1 = PathOps.bzuMakeServerKey(Ini.Settings.Servers(serverIndex).BasePath.Trim)
                Ini.Settings.ReservedText3 = "0001"
                Ini.Settings.ReservedNumber1 = 1
                folderCount = 0
                sizePart = 0
                errorPart = 0
                fileCount = 0
                result = BackupModule.RunFolderBackup(serverIndex, sizePart, transferPart, fileCount, errorPart, loginMessage, folderCount, statusForm.LblStatusFileName, statusForm.LblStatusBar, showProgress, False)
                If result <= -99999 Then
                    Return result
                End If
                totalBytes += sizePart
                errorCount += errorPart
                uploadCount += fileCount

                ' The shared stop flag is checked once per server, after its folder backup; when
                ' it is set the batch returns -99999 and Main ends the process.
                If FileTransferModule.IsUpDnStopEnabled() = True Then
                    ' // 中断
                    Return -99999
                End If

                Ini.Settings.ReservedText3 = "0101"
                dbMessage = ""
                ' The inner BasePath test repeats the outer one, so for every server reached here
                ' the main database itself is uploaded. A fresh WebDavClient is built for it, and
                ' its own byte and error counters are added to the totals.
                If Ini.Settings.Servers(serverIndex).BasePath.Trim = "" Then
                Else
                    AppGlobals.WebClient = New WebDavClient(Ini.Settings.Servers(serverIndex), "", "", "", False)
                    Call WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
                    AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

                    AppGlobals.WebClient.ShowProgress = showProgress
                    ' The remote path is built from the server's BackupSuffix plus a fixed leaf
                    ' name and passed through CollapseSeparators with "/".
                    remotePath = PathOps.CollapseSeparators("/" + Ini.Settings.Servers(serverIndex).BackupSuffix.Trim + "/^~!ac", "/")
                    localPath = AppGlobals.WorkFolder + "Fonline.mdb"
                    sizePart = 0
                    errorPart = 0
                    result = AccessBackup.UploadAccessFile(serverIndex, 0, remotePath, localPath, AppGlobals.MainDbPassword, dbMessage, Nothing)
                    totalBytes += AppGlobals.WebClient.BytesUploaded
                    errorCount += AppGlobals.WebClient.ErrorCount
                    If result > 0 Then
                        uploadCount += result
                    End If
                End If
            End If
        Next
        ' With errors, the report carries counts, bytes and elapsed milliseconds. Without errors,
        ' the summary shows KB and seconds via CLng: 1536000 bytes prints 1,500 Kb and 61500 ms
        ' prints 62 s. The "/EM" switch also shows the summary in a message box.
        If errorCount > 0 Then
            Call Log.Report(3, "バックアップ処理", "エラーが発生しました。エラー件数=" & errorCount & "  件数= " & uploadCount.ToString("n0") & "  UpSize= " & totalBytes.ToString("n0") & " Byte 処理時間=" & ((System.Environment.TickCount() And &H7FFFFFFF) - startTick) & " ms")
            message = "＊＊＊＊ Backup OnLine （ＤＢを、オンラインストレージにバックアップ）  ＊＊＊＊" + vbCrLf
            message += "◆★ バックアップ中に、エラーが発生しました。 ★◆" + vbCrLf
            message = message & "     エラー件数=" & errorCount & vbCrLf
            message += " ◆>   又は  ★★>  で、エラー場所を検索して下さい。 "
            Log.WriteError(message)
            Log.ShowErrors(-1, "")
        Else
            summary = "バックアップ 完了。" & vbCrLf & vbCrLf & "件数= " & uploadCount.ToString("n0") & vbCrLf & "UpSize= " & CLng(totalBytes / 1024).ToString("n0") & " Kb" & vbCrLf & "処理時間= " & CLng(((System.Environment.TickCount() And &H7FFFFFFF) - startTick) / 1000) & " s"
            Call Log.Report(0, "", summary)

            If AppGlobals.EndMessageFlag.Trim = "1" Then
                MessageBox.Show(summary, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

        statusForm.Close()
        statusForm.Dispose()

        ' The batch flag is cleared before FinalizeSession, so its three-flag test can see this
        ' run as finished. FinalizeSession ends the process, so the Return after it is never
        ' reached.
        result = Ini.SetStartMode(AppGlobals.InstanceId, BatModeKey, FlagOff)

        Call FinalizeSession(True)

        Return 1
    End Function
    '// ------------------------------------------------------------
    '
    Public Sub FinalizeSession(Optional fromBatch As Boolean = False)
        Dim frontState, backState, batState As String
        Dim progressForm As New HttpProgressForm
        Dim compactResult As Integer
        Dim isRunning As Boolean = False
        Dim processName As String
        compactResult = 0

        frontState = FlagOff
        backState = FlagOff
        batState = FlagOff

        ' Both connections are closed first, before the database files are measured and compacted
        ' below.
        Call DbRunner.CloseConnection(AppGlobals.MainConnection, Nothing)
        Call DbRunner.CloseConnection(AppGlobals.LogConnection, Nothing)

        ' Another running copy keeps the work folders in place, unless all three start flags read
        ' off. Example: this copy has cleared its flag but another copy's front flag is still on,
        ' so nothing is deleted.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            processName = Process.GetCurrentProcess.ProcessName
            If processName = "Fonline.vshost" Then
            Else
                isRunning = True
            End If
        End If

        frontState = Ini.GetStartMode(AppGlobals.InstanceId, FrontModeKey, FlagOff)
        backState = Ini.GetStartMode(AppGlobals.InstanceId, BackModeKey, FlagOff)
        batState = Ini.GetStartMode(AppGlobals.InstanceId, BatModeKey, FlagOff)
        If frontState = FlagOff And backState = FlagOff And batState = FlagOff Then
            isRunning = False
        End If

        If isRunning = True Then
        Else
            ' With the delete flag at "1", the download, upload and temp folders are removed
            ' recursively and the upload folder is recreated empty. Each step ignores its own
            ' error, so one failure does not stop the rest.
            If Ini.Settings.WorkFolderDeleteFlag.Trim = "1" Then
                Try
                    Call Directory.Delete(AppGlobals.DownloadFolder + "\", True)
                Catch ex As Exception
                End Try
                Try
                    Call Directory.Delete(AppGlobals.UploadFolder + "\", True)
                Catch ex As Exception
                End Try
                Try
                    Call Directory.Delete(AppGlobals.TempFolder + "\", True)
                Catch ex As Exception
                End Try
                Try
                    Directory.CreateDirectory(AppGlobals.UploadFolder + "\")
                Catch ex As Exception
                End Try
            End If
        End If

        ' Each database is compacted only when its file exceeds 500,000,000 bytes. A missing file
        ' makes FileInfo.Length throw, which the Try swallows; a negative compact result is only
        ' reported.
        Try
            Dim mainDbSize As Long = 0
            Dim mainDbPath As String = AppGlobals.WorkFolder + "Fonline.mdb"
            Dim mainDbInfo As New FileInfo(mainDbPath)
            mainDbSize = mainDbInfo.Length
            If mainDbSize > 500000000 Then
                progressForm.StatusTitleLabel.Text = "データ(Access:OnlineBakup) 最適化中。。"
                progressForm.StatusTitleLabel.Refresh()

                Application.DoEvents()

                compactResult = JetDbCompactor.CompactMdbFile(mainDbPath, AppGlobals.MainDbPassword, 3, Nothing)
                If compactResult < 0 Then
                    Call Log.Report(1, "", "Access(OnlineBakup)最適化 失敗")
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            Dim logDbSize As Long = 0
            Dim logDbPath As String = AppGlobals.WorkFolder + "BakupLog.mdb"
            Dim logDbInfo As New FileInfo(logDbPath)
            logDbSize = logDbInfo.Length
            If logDbSize > 500000000 Then
                progressForm.StatusTitleLabel.Text = "データ(Access:BakupLog) 最適化中。。"
                progressForm.StatusTitleLabel.Refresh()

                Application.DoEvents()

                compactResult = JetDbCompactor.CompactMdbFile(logDbPath, AppGlobals.LogDbPassword, 3, Nothing)
                If compactResult < 0 Then
                    Call Log.Report(1, "", "Access(BakupLog)最適化 失敗")
                End If
            End If
        Catch ex As Exception
        End Try

        ' The INI file is copied aside, RotateBackups is run on its path with the count 15, and
        ' the copy is written back. The INI path then exists again before SaveAllFolders and
        ' SaveSettings write to it, in that order.
        File.Copy(AppGlobals.IniFilePath, AppGlobals.IniFilePath + "_bkup", True)
        Call FileOps.RotateBackups(AppGlobals.IniFilePath, 15)
        File.Copy(AppGlobals.IniFilePath + "_bkup", AppGlobals.IniFilePath, True)
        compactResult = FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, Nothing)
        Call Ini.SaveSettings(Nothing)

        ' The closing report is written before the log is closed, and End then stops the process,
        ' so no caller of FinalizeSession runs any further.
        Call Log.Report(0, "", "同期処理 終了")
        Call Log.Close()

        progressForm.Dispose()

        End
    End Sub
    '
    '// ------------------------------------------------------------
    Private Sub RenameDesktopShortcuts()
        ' For the user desktop and then the all-users desktop, an existing shortcut with the old
        ' name is deleted and replaced by one named after the assembly with "_.lnk", pointing at
        ' the executable. Each desktop has its own Try, so a failure on one does not skip the
        ' other.
        Try
            Dim shortcutPath As String
            shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + "\" + "Fonline.lnk"
            If File.Exists(shortcutPath) Then
                Try
                    File.Delete(shortcutPath)
                Catch ex As Exception
                End Try
                Dim exePath As String
                exePath = Application.StartupPath + "\" + My.Application.Info.AssemblyName + ".exe"
                Call FileOps.CreateShortcut(exePath, My.Application.Info.AssemblyName + "_.lnk", 1, "", "", "")
            End If
        Catch ex As Exception
        End Try
        Try
            Dim shortcutPath As String
            shortcutPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) + "\" + "Fonline.lnk"
            If File.Exists(shortcutPath) Then
                Try
                    File.Delete(shortcutPath)
                Catch ex As Exception
                End Try
                Dim exePath As String
                exePath = Application.StartupPath + "\" + My.Application.Info.AssemblyName + ".exe"
                Call FileOps.CreateShortcut(exePath, My.Application.Info.AssemblyName + "_.lnk", 1, "", "", "")
            End If
        Catch ex As Exception
        End Try
    End Sub
End Module
