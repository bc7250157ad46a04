Imports System.IO
Imports System.Reflection

''' <summary>
''' 環境設定（AppConfig・FolderSettings）の保存と読込、暗号化されたパスワード、SettingsStore。
''' </summary>
<TestFixture>
Public Class SettingsTests
    Inherits ProgramFixture

    ' 初回起動：設定ファイルに何も無い時、LoadSettings/LoadServer の既定値になる
    <Test>
    Public Sub FirstRunGetsTheDefaults()
        ' With an empty settings file every value below comes from the load defaults.
        With StartupModule.Ini.Settings
            Assert.AreEqual(AppGlobals.TitleText, .SystemTitle)
            Assert.AreEqual(AppGlobals.CONCopy操作パスワード初期値, .CopPassword)
            Assert.AreEqual("", .UserPassword)
            Assert.AreEqual("ZIP,LZH,CAB,JPG,JPEG,PNG,GIF,MP3,MP4,MID,WAV,MOV,MPG,MPEG,AVI,ASF,", .NoCompressExtensions)
            Assert.AreEqual({1, 2, 3, 10}, {.ProxyFlag, .LogDisplayPeriod, .DownloadShiftCount, .FontSize})
            Assert.AreEqual({True, True, False}, {.SyncEnabled, .NoCompression, .DownloadOverwrite})
            ' There is one server entry per CONサーバー数, and every entry gets the same defaults.
            Assert.AreEqual(AppGlobals.CONサーバー数, .Servers.Length)
            For Each server In .Servers
                Assert.AreEqual({"", "", "bkup"}, {server.BasePath, server.Password, server.BackupSuffix})
                Assert.AreEqual({500, 7, 5000, 300000, 5, 1, 3, 15, 0, 1},
                                {server.MaxUploadMb, server.PauseSeconds, server.RetryWaitMs, server.TimeoutMs, server.RetryLimit,
                                 server.ConnectionMode, server.RetryCount, server.SplitSizeMb, server.SlowDelayMs, server.ProxyMode})
            Next
        End With
        Assert.AreEqual("", FolderSettings.FolderSlots(0).FolderPath)
        Assert.AreEqual(0, FolderSettings.FolderSlots(2).Number)
    End Sub

    ' 設定画面の登録と同じ順で保存し、次の起動（新しい AppConfig）で同じ値に戻る。ファイルに平文のパスワードは無い
    <Test>
    Public Sub SavedSettingsLoadBackEqualWithNoPlainPassword()
        ' Collects every plain-text secret; none of them may appear in the written file.
        Dim secrets As New List(Of String)
        With StartupModule.Ini.Settings
            ' Only servers 0 and 1 get their own names, URLs and logins; the others keep their
            ' defaults.
            For i = 0 To 1
                .Servers(i).DisplayName = "srv" & i
                .Servers(i).BasePath = "http://127.0.0.1:1808" & i & "/dav"
                .Servers(i).UserName = "login-id-" & i
                .Servers(i).Password = "Login-Pass-" & i
                .Servers(i).RootFolder = "root" & i
                .Servers(i).RetryCount = 4 + i
                secrets.AddRange({.Servers(i).UserName, .Servers(i).Password})
            Next
            .UserPassword = "data-pass-word" : .CopPassword = "zip-pass-word" : .SysPassword = "sys-pass-word"
            .AccessDb1 = "C:\db\a1.mdb" : .AccessDb2 = "C:\db\a2.accdb" : .AccessDb3 = ""
            .AccessPassword1 = "access-pw-1" : .AccessPassword2 = "access-pw-2"
            .SqlBatchFile1 = "C:\bat\sql1.bat" : .SqlBackupFile1 = "C:\bak\sql1.bak" : .SqlBatchFile3 = "C:\bat\sql3.bat"
            .SqlId1 = "sql-id-1" : .SqlPassword1 = "sql-pw-1" : .SqlId3 = "sql-id-3" : .SqlPassword3 = "sql-pw-3"
            .ProxyFlag = 2 : .ProxyUrl = "http://proxy.local:8080" : .ProxyId = "proxy-id" : .ProxyPassword = "proxy-pw"
            .ProxyBypass = "*.local~!intra*"
            secrets.AddRange({.UserPassword, .CopPassword, .SysPassword, .AccessPassword1, .AccessPassword2, .SqlId1, .SqlPassword1, .SqlPassword3, .ProxyId, .ProxyPassword})
            ' The proxy values are copied into each server the way the settings screen does, with
            ' the bypass text split into a list.
            For i = 0 To AppGlobals.CONサーバー数 - 1
                .Servers(i).ProxyMode = .ProxyFlag : .Servers(i).ProxyHost = .ProxyUrl : .Servers(i).ProxyUser = .ProxyId
                .Servers(i).ProxyPassword = .ProxyPassword : .Servers(i).ProxyBypassList = BackupSettings.文字列分離取得(.ProxyBypass)
            Next
        End With
        For i = 0 To FolderSettings.FolderSlotCount - 1
            With FolderSettings.FolderSlots(i)
                .FolderPath = "C:\data\folder" & i : .IncludeMask = "*.doc;*.xls" & i : .ExcludeMask = "~*" & i
                .Number = 3 + i : .Size = 1000 * (i + 1) : .BatchFile = "C:\bat\pre" & i & ".bat" : .BatchParams = "/q " & i
                .DeleteFlag = (i = 1) : .CheckDate = "2501020304" & i
            End With
        Next
        ' savedSettings is the same object that is saved, while the two arrays are copied, so the
        ' expected values survive FolderSlots being replaced below.
        Dim savedSettings = StartupModule.Ini.Settings
        Dim savedServers = CType(savedSettings.Servers.Clone(), WebDavClient.ConnectionSettings())
        Dim savedFolders = CType(FolderSettings.FolderSlots.Clone(), FolderSettings.FolderConfig())

        ' Folders are saved first and the settings after, the same order as the screen's register
        ' step.
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath, Nothing)
        StartupModule.Ini.SaveSettings(Nothing)

        Dim written As String = File.ReadAllText(AppGlobals.IniFilePath)
        For Each secret In secrets
            StringAssert.DoesNotContain(secret, written)
        Next

        ' A new AppConfig on the same file stands for the next program start.
        Dim reloaded As New AppConfig(AppGlobals.IniFilePath)
        reloaded.LoadSettings()
        ' FolderSlots is replaced with an empty array of FolderSlotCount slots, so the loaded
        ' values can only come from the file.
        FolderSettings.FolderSlots = New FolderSettings.FolderConfig(FolderSettings.FolderSlotCount - 1) {}
        FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)

        AssertFieldsEqual(savedSettings, reloaded.Settings, "Settings")
        ' Both arrays are checked over the same index range of CONサーバー数 entries.
        For i = 0 To AppGlobals.CONサーバー数 - 1
            AssertFieldsEqual(savedServers(i), reloaded.Settings.Servers(i), "Servers(" & i & ")")
            AssertFieldsEqual(savedFolders(i), FolderSettings.FolderSlots(i), "FolderSlots(" & i & ")")
        Next
        ' A clean save and load must leave no config error.
        Assert.IsFalse(ConfigSerializer.HasConfigError)
    End Sub

    ' 別の PC の鍵では復号できない：パスワードは空（暗号文をパスワードとして使わない）、HasConfigError が立つ
    <Test>
    Public Sub PasswordsFromAnotherMachineLoadEmptyAndFlagTheError()
        TestHost.UseDavServer(0)
        ' Resets the key with a different machine prefix, so values encrypted with this machine's
        ' key no longer decrypt.
        ConfigSerializer.InitKey(StartupModule.CryptKey, "OTHER-PC" + ConnectionDefaults.DefaultPassword)

        Dim reloaded As New AppConfig(AppGlobals.IniFilePath)
        reloaded.LoadSettings()

        ' BasePath is stored as plain text and loads back unchanged, while the encrypted values
        ' come back empty and the error flag is set.
        Assert.AreEqual(TestHost.DavUrl, reloaded.Settings.Servers(0).BasePath)
        Assert.AreEqual("", reloaded.Settings.Servers(0).Password)
        Assert.AreEqual("", reloaded.Settings.Servers(0).UserName)
        Assert.AreEqual("", reloaded.Settings.UserPassword)
        Assert.IsTrue(ConfigSerializer.HasConfigError)
    End Sub

    ' 画面の位置・大きさとグリッドの列幅は、次の起動（新しい SettingsStore）でも戻る
    <Test>
    Public Sub WindowAndGridLayoutSurviveARestart()
        Const csv As String = "name,size" & vbCrLf & "a.txt,10" & vbCrLf & "b.txt,20" & vbCrLf
        Dim first As New ListSelectionForm
        ' The answerer sets the window bounds and the width of column 1, then closes, so the
        ' layout gets stored on close.
        Using New DialogAnswerer(DialogResult.OK, Sub(shown)
                                                      shown.Bounds = New Rectangle(40, 50, 610, 420)
                                                      first.ResultGrid.Columns(1).Width = 133
                                                      shown.Close()
                                                  End Sub)
            first.ShowSelection(csv)
        End Using

        ' A new SettingsStore initialised on the work folder stands for the next start and must
        ' read the stored layout back.
        StartupModule.Sync = New SettingsStore(ConnectionDefaults.DefaultUser, StartupModule.MachineName + ConnectionDefaults.DefaultPassword)
        StartupModule.Sync.Initialize(AppGlobals.WorkFolder, "")
        Dim second As New ListSelectionForm
        Dim bounds As Rectangle, width As Integer
        Using New DialogAnswerer(DialogResult.OK, Sub(shown)
                                                      bounds = shown.Bounds
                                                      width = second.ResultGrid.Columns(1).Width
                                                      shown.Close()
                                                  End Sub)
            second.ShowSelection(csv)
        End Using
        Assert.AreEqual(New Rectangle(40, 50, 610, 420), bounds)
        Assert.AreEqual(133, width)
    End Sub

    ''' <summary>
    ''' Compares the public fields of two objects through reflection; Reserved* fields, Servers
    ''' (compared one by one by the caller) and Port are skipped, and String() fields are compared
    ''' element by element.
    ''' </summary>
    Private Shared Sub AssertFieldsEqual(ByVal expected As Object, ByVal actual As Object, ByVal name As String)
        For Each field As FieldInfo In expected.GetType().GetFields()
            If field.Name.StartsWith("Reserved") OrElse field.Name = "Servers" OrElse field.Name = "Port" Then Continue For
            Dim value As Object = field.GetValue(expected)
            If TypeOf value Is String() Then
                CollectionAssert.AreEqual(CType(value, String()), CType(field.GetValue(actual), String()), name & "." & field.Name)
            Else
                Assert.AreEqual(value, field.GetValue(actual), name & "." & field.Name)
            End If
        Next
    End Sub

End Class
