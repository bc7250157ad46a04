Imports System.IO

''' <summary>
''' The settings window MainForm2: server settings, passwords, general options and proxy, folder
''' slots, Access/SQL rows, settings export and import. Each job runs through the window's own
''' handler, and the test reads back what it wrote (settings file, WebDAV host).
''' </summary>
<TestFixture>
Public Class SettingsWindowTests
    Inherits SettingsWindowFixture

    ''' <summary>
    ''' NUnit runs the base fixture's SetUp first, so StartProgram has already built fresh settings
    ''' in a new work folder. This SetUp then points server 0 at the WebDAV host and writes the
    ''' settings file, so every test starts from a saved server 0 and saved data and archive
    ''' passwords.
    ''' </summary>
    <SetUp>
    Public Sub SetUp()
        ' makeRoot is left False, so RemoteRoot is not made on the host; the folder test below
        ' makes it itself by creating the path from the top.
        TestHost.UseDavServer(0)
    End Sub

    ''' <summary>Runs a private handler of the window, answering its dialogs; returns the message box texts.</summary>
    Private Function Run(ByVal handler As String, Optional ByVal sender As Object = Nothing, Optional ByVal answer As DialogResult = DialogResult.OK,
                         Optional ByVal onForm As Action(Of Form) = Nothing, Optional ByVal e As EventArgs = Nothing) As List(Of String)
        ' The handler is invoked by reflection with sender and e (EventArgs.Empty when e is
        ' Nothing). Message boxes get the given answer and their texts come back in the order they
        ' appeared. Any other modal dialog is passed to onForm.
        Return TestHost.RunHandler(_form, handler, sender, answer, onForm, e)
    End Function

    ''' <summary>The settings file as the program reads it at its next start.</summary>
    Private Function Saved() As AppConfig.ConfigData
        ' A new AppConfig reads the file from disk instead of using StartupModule.Ini, so the
        ' asserts see only what a handler actually wrote, not values changed in memory.
        Dim ini As New AppConfig(AppGlobals.IniFilePath)
        ini.LoadSettings()
        Return ini.Settings
    End Function

    ''' <summary>
    ''' The drag data holds a single path in FileDrop format, with key state and coordinates zero
    ''' and Copy as both the allowed and the current effect.
    ''' </summary>
    Private Shared Function Drop(ByVal path As String) As DragEventArgs
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {path}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
    End Function

    ''' <summary>
    ''' Types one entry into each password dialog that opens (ImportForm, PasswordForm; PasswordDialog
    ''' takes "current|new") and presses OK; a refused entry leaves the dialog open for the next one.
    ''' </summary>
    Private Shared Function Typing(ByVal ParamArray entries() As String) As Action(Of Form)
        ' The closure captures n, so it counts used entries across every call. DialogAnswerer
        ' calls the lambda on each tick for each open modal dialog, and n carries over between
        ' dialogs opened one after another, as in the import test.
        Dim n As Integer = 0
        Return Sub(shown)
                   ' Nothing is typed while a message box is open. A refusal therefore gets
                   ' answered first, and the next entry goes into the dialog that stayed open. For
                   ' Typing("abc", "Name#Key1"), "abc" is sent, the refusal box is answered, then
                   ' "Name#Key1" is typed on a later tick.
                   If n >= entries.Length OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "MessageBoxForm") Then Return
                   ' Doubling the entry before splitting makes a single entry serve as both parts.
                   ' "web-pass" gives {"web-pass", "web-pass"}, "wrong|Sys#Two" gives entry(0) =
                   ' "wrong" and entry(1) = "Sys#Two", and "|Sys#One" gives an empty current part.
                   Dim entry() As String = (entries(n) & "|" & entries(n)).Split("|"c)
                   Dim ok As Button
                   If TypeOf shown Is ImportForm Then
                       Dim d = CType(shown, ImportForm)
                       ' The import dialog takes the same entry in both its password box and its
                       ' confirmation box.
                       d.PasswordTextBox.Text = entry(0) : d.ConfirmTextBox.Text = entry(0) : ok = d.OkButton
                   ElseIf TypeOf shown Is PasswordDialog Then
                       Dim d = CType(shown, PasswordDialog)
                       ' The first part goes into the current-password box; the second part fills
                       ' both the new box and the confirmation box.
                       d.CurrentTextBox.Text = entry(0) : d.NewTextBox.Text = entry(1) : d.ConfirmTextBox.Text = entry(1) : ok = d.OkButton
                   ElseIf TypeOf shown Is PasswordForm Then
                       CType(shown, PasswordForm).PasswordTextBox.Text = entry(0) : ok = CType(shown, PasswordForm).OkButton
                   Else
                       ' Other dialogs are left alone and use up no entry.
                       Return
                   End If
                   ' The entry counts as used before OK is pressed, so a refused entry is not
                   ' typed again.
                   n += 1
                   ' The click is posted to the message loop rather than run inside the tick, as
                   ' OnceOn does, so the answerer can still answer message boxes the click opens.
                   shown.BeginInvoke(New MethodInvoker(AddressOf ok.PerformClick))
               End Sub
    End Function

    '---------------------------------------------------------------- server settings

    <Test>
    Public Sub ServerSettings_LoadChangeServerAndSave()
        ' These values are changed only in memory and never saved; the window's Load still shows
        ' them, which shows Load reads StartupModule.Ini and not the file.
        StartupModule.Ini.Settings.Servers(1).DisplayName = "second"
        StartupModule.Ini.Settings.Servers(1).BasePath = "http://127.0.0.1:1/dav/"
        StartupModule.Ini.Settings.AccessDb2 = "c:\data\b.mdb"
        StartupModule.Ini.Settings.ProxyUrl = "http://127.0.0.1:3128"
        StartupModule.Ini.Settings.SystemTitle = "Title-1"
        FolderSettings.FolderSlots(0).FolderPath = "c:\docs"
        OpenWindow()

        ' Load fills every tab from the settings.
        Assert.AreEqual(TestHost.DavUrl, _form._urlTextBox.Text)
        ' The base folder box shows RemoteRoot, which UseDavServer stored as server 0's
        ' RootFolder.
        Assert.AreEqual(TestHost.RemoteRoot, _form._baseFolderTextBox.Text)
        Assert.AreEqual("c:\data\b.mdb", _form._accessMdbTextBox2.Text)
        Assert.AreEqual("http://127.0.0.1:3128", _form._proxyUrlTextBox.Text)
        Assert.AreEqual("Title-1", _form._systemTitleTextBox.Text)
        Assert.AreEqual("c:\docs", _form._patternFolderTextBox00.Text)

        ' Changing the server (answered Yes) reloads the server boxes.
        Using New DialogAnswerer(DialogResult.Yes)
            ' Setting SelectedIndex fires the change handler, whose question is answered Yes
            ' inside this Using block; the server boxes then reload from server 1.
            _form._settingNumberComboBox.SelectedIndex = 1
        End Using
        Assert.AreEqual("second", _form._sourceNameTextBox.Text)
        Assert.AreEqual("http://127.0.0.1:1/dav/", _form._urlTextBox.Text)
        ' Answered No, the picked server and its boxes stay.
        Using New DialogAnswerer(DialogResult.No)
            _form._settingNumberComboBox.SelectedIndex = 2
        End Using
        ' Answered No, the handler puts the selection back to the server picked before.
        Assert.AreEqual(1, _form._settingNumberComboBox.SelectedIndex)
        Assert.AreEqual("second", _form._sourceNameTextBox.Text)

        ' Save stores the boxes into the picked server and writes the settings file.
        _form._sourceNameTextBox.Text = "Backup Two"
        _form._urlTextBox.Text = "http://127.0.0.1:2/x"
        _form._baseFolderTextBox.Text = "/base"
        ' The save normalises the boxes: "Backup Two" is stored as "backup two", the URL gains a
        ' trailing "/", and "/base" becomes "base/".
        Run("SaveWebSettings")
        Dim s = Saved()
        Assert.AreEqual("backup two", s.Servers(1).DisplayName)
        Assert.AreEqual("http://127.0.0.1:2/x/", s.Servers(1).BasePath)
        Assert.AreEqual("base/", s.Servers(1).RootFolder)
        ' Server 0 keeps its URL, so the save touches only the picked server.
        Assert.AreEqual(TestHost.DavUrl, s.Servers(0).BasePath)

        ' An empty URL is refused unless confirmed: answered No, nothing is written.
        _form._urlTextBox.Text = ""
        ' The empty URL raises a warning whose answer decides the save; with No it returns without
        ' writing.
        Dim texts = Run("SaveWebSettings", answer:=DialogResult.No)
        StringAssert.Contains("ＵＲＬが、未設定", texts(0))
        Assert.AreEqual("http://127.0.0.1:2/x/", Saved().Servers(1).BasePath)
    End Sub

    <Test>
    Public Sub ServerSettings_ClearResetsDefaultsAndSaves()
        ' Set in memory only, to differ from the defaults that Clear restores.
        StartupModule.Ini.Settings.Servers(0).TimeoutMs = 45000
        StartupModule.Ini.Settings.Servers(0).MaxUploadMb = 9
        OpenWindow()

        ' Answered No, nothing changes.
        Run("ClearWebSettings", answer:=DialogResult.No)
        ' Answered No, the file still holds server 0's URL.
        Assert.AreEqual(TestHost.DavUrl, Saved().Servers(0).BasePath)

        ' Answered Yes, server 0 is reset and written: the timeout goes from 45000 to 300000 and
        ' the upload limit from 9 to 500, next to the other defaults checked below.
        Run("ClearWebSettings", answer:=DialogResult.Yes)
        Dim s = Saved().Servers(0)
        Assert.AreEqual("", s.BasePath)
        Assert.AreEqual("", s.UserName)
        Assert.AreEqual(300000, s.TimeoutMs)
        Assert.AreEqual(500, s.MaxUploadMb)
        Assert.AreEqual(12, s.SplitSizeMb)
        Assert.AreEqual(3, s.RetryCount)
    End Sub

    <Test>
    Public Sub ServerSettings_ConnectionTestUsesTheBoxes()
        OpenWindow()
        StringAssert.StartsWith("接続 成功", Run("OnConnectionTestClick")(0))

        ' A wrong password in the box fails (nothing saved is used), and so does an empty URL.
        _form._basicPasswordTextBox.Text = "wrong"
        ' Only the box holds the wrong password while the saved one is still right, so the failure
        ' shows the test connects with the boxes' values.
        StringAssert.StartsWith("接続失敗", Run("OnConnectionTestClick")(0))
        _form._urlTextBox.Text = ""
        StringAssert.Contains("ＵＲＬが、未設定", Run("OnConnectionTestClick")(0))
    End Sub

    <Test>
    Public Sub ServerSettings_CreateListAndDeleteRemoteFolder()
        OpenWindow()
        ' With no base folder in its box, the folder is made from the top: the server folder first.
        _form._baseFolderTextBox.Text = ""
        ' With the base folder box empty, the typed path must start at RemoteRoot. The handler
        ' creates RemoteRoot, then made, then sub.
        _form._makeFolderTextBox.Text = TestHost.RemoteRoot & "/made/sub"
        StringAssert.StartsWith("フォルダ作成 成功", Run("OnCreateFolderClick")(0))
        ' The base folder box is restored so the listing and deletes below work under RemoteRoot.
        _form._baseFolderTextBox.Text = TestHost.RemoteRoot
        ' DavList lists one level, and a subfolder's href ends in "/".
        CollectionAssert.Contains(TestHost.DavList("/" & TestHost.RemoteRoot & "/made/"), "/" & TestHost.RemoteRoot & "/made/sub/")

        ' The listing of "/" (the server's folder) shows "made/"; picking its row fills the folder box.
        _form._makeFolderTextBox.Text = ""
        Dim pick As Action(Of Form) =
            Sub(shown)
                Dim list = TryCast(shown, ListSelectionForm)
                ' Returning while the grid is still empty lets a later tick try again once the
                ' rows have loaded.
                If list Is Nothing OrElse list.ResultGrid.Rows.Count = 0 Then Return
                For Each row As DataGridViewRow In list.ResultGrid.Rows
                    ' Column 1 holds the name; making the row's first cell current selects that
                    ' row for Confirm.
                    If CStr(row.Cells(1).Value) = "made/" Then list.ResultGrid.CurrentCell = row.Cells(0)
                Next
                list.ConfirmButton.PerformClick()
            End Sub
        ' With the folder box empty, the listing is of the base folder itself.
        Run("OnListFilesClick", onForm:=pick)
        Assert.AreEqual("made/", _form._makeFolderTextBox.Text)

        ' The delete removes made/ together with its sub folder, since made/ is gone from the next
        ' listing.
        StringAssert.StartsWith("フォルダ削除 成功", Run("OnDeleteFolderClick")(0))
        CollectionAssert.DoesNotContain(TestHost.DavList("/" & TestHost.RemoteRoot & "/"), "/" & TestHost.RemoteRoot & "/made/")
        ' A folder that is not there is refused.
        StringAssert.StartsWith("指定されたフォルダは、存在していません", Run("OnDeleteFolderClick")(0))
    End Sub

    '---------------------------------------------------------------- passwords

    <Test>
    Public Sub Passwords_FileNameWebDataArchive()
        OpenWindow()
        ' File name password: at least 5 characters; a shorter one is refused and the dialog stays.
        StringAssert.StartsWith("5 文字以上", Run("OnFileNamePasswordClick", onForm:=Typing("abc", "Name#Key1"))(0))
        ' "abc" was refused; the accepted entry goes both into the box and at once into server 0's
        ' CodecKey in the file.
        Assert.AreEqual("Name#Key1", _form._filePassWordTextBox.Text)
        Assert.AreEqual("Name#Key1", Saved().Servers(0).CodecKey)

        ' Web password: only the box takes it (saved with the server).
        Run("OnWebPasswordClick", onForm:=Typing("web-pass"))
        ' The file still holds the host password, so this handler does not save; the box value is
        ' written only by a server settings save.
        Assert.AreEqual("web-pass", _form._basicPasswordTextBox.Text)
        Assert.AreEqual(TestHost.DavPassword, Saved().Servers(0).Password)

        ' Data password (all kinds of characters) and archive password (at least 10) are saved at once.
        StringAssert.Contains("記号が含まれていません", Run("OnDataPasswordClick", onForm:=Typing("DataPass2024", "Data#Pass2024"))(0))
        ' The first entry has no symbol and is refused; the second is written to the file before
        ' the dialog closes.
        Assert.AreEqual("Data#Pass2024", Saved().UserPassword)
        ' "Arch#1" has 6 characters, below the 10 required; "Arch#Pass2024" has 13.
        StringAssert.StartsWith("10 文字以上", Run("OnArchivePasswordClick", onForm:=Typing("Arch#1", "Arch#Pass2024"))(0))
        Assert.AreEqual("Arch#Pass2024", Saved().CopPassword)
    End Sub

    <Test>
    Public Sub Passwords_SystemPasswordNeedsTheCurrentOne()
        OpenWindow()
        ' The empty current part is accepted here and Sys#One is stored.
        Run("OpenPasswordDialog", onForm:=Typing("|Sys#One"))
        Assert.AreEqual("Sys#One", Saved().SysPassword)
        ' The box shows "1234", not the stored system password.
        Assert.AreEqual("1234", _form._sysPasswordTextBox.Text)

        ' The first pair has a wrong current password and is refused with the dialog kept open;
        ' the second pair gives Sys#One as current and is accepted.
        Dim texts = Run("OpenPasswordDialog", onForm:=Typing("wrong|Sys#Two", "Sys#One|Sys#Two"))
        Assert.AreEqual("現在のパスワードが違います。", texts(0))
        Assert.AreEqual("Sys#Two", Saved().SysPassword)
    End Sub

    '---------------------------------------------------------------- general options and proxy

    <Test>
    Public Sub GeneralOptions_SaveOptions()
        OpenWindow()
        ' Saved as the string "0", not as a Boolean.
        _form._deleteWorkFolderCheckBox.Checked = False
        _form._copyEndMessageCheckBox.Checked = False
        ' Old-version mode turns sync off, picks the second download mode and overwrites downloads.
        _form._fileShareCheckBox.Checked = True
        Assert.IsFalse(_form._syncCheckBox.Enabled)
        ' The text "12pt" is stored as the number 12.
        _form._fontSizeComboBox.Text = "12pt"
        _form._fontMainFolderTextBox.Text = "11"
        _form._openPasswordCheckBox.Checked = True
        Run("SaveOptions")
        Dim s = Saved()
        Assert.AreEqual("0", s.WorkFolderDeleteFlag)
        Assert.IsFalse(s.CopyEndMessage)
        Assert.IsTrue(s.FileShareEnabled)
        Assert.IsFalse(s.SyncEnabled)
        Assert.IsTrue(s.DownloadOverwrite)
        Assert.AreEqual(2, s.DownloadDestination)
        Assert.AreEqual(12, s.FontSize)
        Assert.AreEqual(11, s.FontMainFolder)
        Assert.IsTrue(s.OpcFlag)
    End Sub

    <Test>
    Public Sub GeneralOptions_ProxyAndEncryptionSettings()
        OpenWindow()
        ' Index 0 disables the proxy URL box; index 2 enables it.
        _form._proxyComboBox.SelectedIndex = 0
        Assert.IsFalse(_form._proxyUrlTextBox.Enabled)
        _form._proxyComboBox.SelectedIndex = 2
        Assert.IsTrue(_form._proxyUrlTextBox.Enabled)
        _form._proxyUrlTextBox.Text = "http://127.0.0.1:3128"
        _form._proxyIdTextBox.Text = "pid"
        _form._proxyPasswordTextBox.Text = "ppw"
        _form._proxyBypassTextBox.Text = "localhost"
        ' Stored as "ZIP,7Z,": upper-cased, spaces dropped, with a trailing comma.
        _form._noCompressExtensionTextBox.Text = "zip, 7z"
        _form._systemTitleTextBox.Text = "Office"

        ' The first compression mode cannot be chosen: refused, nothing saved.
        _form._compressBarcodeComboBox.SelectedIndex = 0
        StringAssert.Contains("この設定は選択できません", Run("OnSaveSettingsClick")(0))
        ' The refused save leaves the file's earlier proxy flag 1 in place of the 2 picked.
        Assert.AreEqual(1, Saved().ProxyFlag)

        _form._compressBarcodeComboBox.SelectedIndex = 2
        Run("OnSaveSettingsClick")
        Dim s = Saved()
        Assert.AreEqual(2, s.ProxyFlag)
        Assert.AreEqual("http://127.0.0.1:3128", s.ProxyUrl)
        Assert.AreEqual("pid", s.ProxyId)
        Assert.AreEqual("ppw", s.ProxyPassword)
        Assert.AreEqual("localhost", s.ProxyBypass)
        ' The proxy URL is also copied into server 2's ProxyHost.
        Assert.AreEqual("http://127.0.0.1:3128", s.Servers(2).ProxyHost)
        ' ArchiveMode takes the compression combo's index, 2.
        Assert.AreEqual(2, s.ArchiveMode)
        Assert.AreEqual("ZIP,7Z,", s.NoCompressExtensions)
        Assert.AreEqual("Office", s.SystemTitle)
    End Sub

    <Test>
    Public Sub GeneralOptions_ProxyTestFetchesThroughTheProxy()
        ' The proxy setting points at a proxy on this machine: the test page comes from it.
        Dim proxy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Shared with serve and overwritten by each request it handles, so the later DELETE check
        ' reads the second request.
        Dim requestLine As String = ""
        proxy.Start()
        Dim serve As Action =
            Sub()
                ' Each run of serve accepts exactly one connection, answers with HTTP/1.0 and
                ' closes it.
                Using client = proxy.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream)
                    requestLine = reader.ReadLine()
                    ' The loop skips the headers up to the blank line. If the stream ends first,
                    ' ReadLine returns Nothing, which VB compares as equal to "", so the loop ends
                    ' there too.
                    Do While reader.ReadLine() <> ""
                    Loop
                    Dim reply = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<html>proxy page</html>")
                    stream.Write(reply, 0, reply.Length)
                End Using
            End Sub
        ' The fake proxy runs on a pool thread so the UI thread is free to send the request.
        Dim served = Threading.Tasks.Task.Run(serve)
        OpenWindow()
        _form._proxyComboBox.SelectedIndex = 2
        _form._proxyUrlTextBox.Text = "http://127.0.0.1:" & CType(proxy.LocalEndpoint, Net.IPEndPoint).Port
        Dim texts = Run("ApplyServerSelection")

        ' A request line with an absolute URL shows the request came through the proxy and not
        ' straight to the site.
        StringAssert.StartsWith("GET http://www.yahoo.com/", requestLine)
        StringAssert.Contains("proxy page", File.ReadAllText(AppGlobals.WorkFolder + "ProxyTest.htm"))
        ' Waits for two shell requests: one opening the saved page and one for notepad.
        Dim opened = TestHost.ShellRequests(2)
        CollectionAssert.Contains(opened, "EXPLORER.EXE" & vbTab & AppGlobals.WorkFolder + "ProxyTest.htm")
        Assert.IsTrue(opened.Any(Function(line) line.StartsWith("notepad.exe" & vbTab)))
        Assert.IsFalse(texts.Any(Function(t) t.StartsWith("プロキシテスト エラー")))

        ' Saved with an empty bypass list, the proxy carries the server requests as well.
        served = Threading.Tasks.Task.Run(serve)
        _form._compressBarcodeComboBox.SelectedIndex = 2
        Run("OnSaveSettingsClick")
        ' The URL is changed only in memory after the save, so a request can reach the listener
        ' only through the saved proxy.
        With StartupModule.Ini.Settings.Servers(0)
            .BasePath = "http://dav.example"
            .PauseSeconds = 1
            .RetryWaitMs = 0
        End With
        ' Connect runs ConfigureWebSettings, which is where the saved proxy settings reach the
        ' client.
        TestHost.Connect(0)
        AppGlobals.WebClient.DeleteDirectory("/gone", Nothing, False)
        proxy.Stop()
        ' The DELETE arrived at the listener with the server's absolute URL.
        StringAssert.StartsWith("DELETE http://dav.example/", requestLine)
    End Sub

    <Test>
    Public Sub GeneralOptions_FoldersAndLinksOpenThroughTheShell()
        OpenWindow()
        ' Each handler hands one folder or page to the shell.
        For Each handler In {"OnOpenFirstPathClick", "OnOpenThirdPathClick", "OnOpenSecondPathClick", "OnOpenStorageFolderClick", "OpenProjectPage"}
            Run(handler)
        Next
        ' The order is ignored. The folders are expected without their trailing "\", and
        ' ShellRequests waits until five lines have arrived.
        CollectionAssert.AreEquivalent(
            {AppGlobals.WorkFolder, AppGlobals.LogFolder, AppGlobals.DownloadFolder, AppGlobals.UploadFolder}.Select(Function(f) "EXPLORER.EXE" & vbTab & f.TrimEnd("\"c)).
                Concat({"EXPLORER.EXE" & vbTab & "http://dotnetzip.codeplex.com/"}), TestHost.ShellRequests(5))
    End Sub

    '---------------------------------------------------------------- folder slots

    <Test>
    Public Sub FolderSlots_DropInvestigateAndSave()
        ' Sizes chosen so the scan result can be checked.
        TestHost.MakeFile("slot/a.txt", 2048)
        TestHost.MakeFile("slot/sub/b.txt", 1024)
        TestHost.MakeFile("slot/c.bak", 4096)
        TestHost.MakeFile("slot/Thumbs.db", 100)
        Dim folder As String = Path.Combine(TestHost.TestFolder, "slot")
        OpenWindow()

        ' Investigating an empty slot is refused.
        Assert.AreEqual("フォルダが指定されていません。", Run("OnScanButtonClick", _form._patternInvestigateButton01)(0))

        Run("OnFolderTextDrop", _form._patternFolderTextBox01, e:=Drop(folder))
        Assert.AreEqual(folder, _form._patternFolderTextBox01.Text)
        _form._patternExcMaskTextBox01.Text = "*.bak"
        ' Answered Yes, the scan counts 2 files: a.txt and sub/b.txt. The mask excludes c.bak, and
        ' Thumbs.db is not counted either. The size "3" matches 2048 + 1024 = 3072 bytes, which is
        ' 3 × 1024.
        Run("OnScanButtonClick", _form._patternInvestigateButton01, DialogResult.Yes)
        Assert.AreEqual("2", _form._patternNumberTextBox01.Text)
        Assert.AreEqual("3", _form._patternSizeTextBox01.Text)

        ' Only a batch file is taken by the drop.
        StringAssert.Contains("バッチファイルでありません", Run("OnBatFileDrop", _form._patternBatFileTextBox01, e:=Drop("c:\x\run.cmd"))(0))
        ' The refused drop leaves the box empty.
        Assert.AreEqual("", _form._patternBatFileTextBox01.Text)
        Run("OnBatFileDrop", _form._patternBatFileTextBox01, e:=Drop("c:\x\run.bat"))

        Run("OnRegisterBatchFilesClick")
        ' Reloading from the settings file checks what the register wrote, not the slots in
        ' memory.
        FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)
        ' The folder path is stored lower-cased.
        Assert.AreEqual(folder.ToLower, FolderSettings.FolderSlots(1).FolderPath)
        Assert.AreEqual("*.bak", FolderSettings.FolderSlots(1).ExcludeMask)
        Assert.AreEqual("c:\x\run.bat", FolderSettings.FolderSlots(1).BatchFile)
        Assert.AreEqual(2, FolderSettings.FolderSlots(1).Number)
        Assert.AreEqual(3, FolderSettings.FolderSlots(1).Size)

        ' A typed batch file that is not one is refused by the save.
        _form._patternBatFileTextBox01.Text = "c:\x\run.cmd"
        ' The refusal message ends with "File=" and the typed path, and the slot in the file keeps
        ' its earlier batch file.
        Assert.That(Run("OnRegisterBatchFilesClick")(0), [Does].Contain("バッチファイルでありません").And.EndsWith("File=c:\x\run.cmd"))
        FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)
        Assert.AreEqual("c:\x\run.bat", FolderSettings.FolderSlots(1).BatchFile)
    End Sub

    <Test>
    Public Sub FolderSlots_BrowseTakesThePickedFolder()
        TestHost.MakeFile("tree/sub/x.txt", 10)
        OpenWindow()
        _form._patternFolderTextBox02.Text = Path.Combine(TestHost.TestFolder, "tree")
        Dim target As String = Path.Combine(TestHost.TestFolder, "tree", "sub")
        ' Walks the dialog's folder tree (My Computer, then each node's Tag is its path) down to the target; OK.
        Dim pick As Action(Of Form) =
            Sub(shown)
                ' Returns while the dialog has no tree or no nodes yet, so a later tick retries.
                Dim tree = shown.Controls.OfType(Of TreeView)().FirstOrDefault()
                If tree Is Nothing OrElse tree.Nodes.Count = 0 Then Return
                Dim node As TreeNode = tree.Nodes(0)
                ' Descends at most 30 levels.
                For depth As Integer = 1 To 30
                    node.Expand()
                    ' Keeps the children that are the My Computer node, or whose Tag with one "/"
                    ' appended is a prefix of the target with "/" appended. The appended "/" keeps
                    ' a sibling such as "tree2" from matching "tree".
                    Dim inside = node.Nodes.Cast(Of TreeNode)().Where(Function(n) CStr(n.Tag) = "MyComputer://" OrElse (target & "/").StartsWith(CStr(n.Tag).TrimEnd("/"c) & "/"))
                    If Not inside.Any() Then Exit For
                    ' Of the matching children, the one with the longest Tag is the deepest step
                    ' towards the target.
                    node = inside.OrderByDescending(Function(n) CStr(n.Tag).Length).First()
                Next
                tree.SelectedNode = node
                shown.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            End Sub
        Run("OnBrowseButtonClick", _form._patternBrowseButton02, onForm:=pick)
        Assert.AreEqual(target, _form._patternFolderTextBox02.Text)
    End Sub

    '---------------------------------------------------------------- Access and SQL rows

    <Test>
    Public Sub DatabaseRows_DropsPasswordAndCheck()
        Dim mdb As String = TestHost.MakeFile("db/sales.mdb", 10)
        Dim bat As String = TestHost.MakeFile("db/dump.bat", 10)
        ' This file is never created; the drop takes the path anyway.
        Dim bak As String = Path.Combine(TestHost.TestFolder, "db", "dump.bak")
        OpenWindow()

        Run("DropAccessMdbPath", _form._accessMdbTextBox2, e:=Drop(mdb))
        Run("DropSqlBatPath", _form._sqlBatFileTextBox3, e:=Drop(bat))
        Run("DropSqlBackupPath", _form._sqlBackupFileTextBox3, e:=Drop(bak))
        Assert.AreEqual(mdb, _form._accessMdbTextBox2.Text)
        ' The "|" form leaves the current-password box empty and types Db#Three as the new
        ' password and its confirmation.
        Run("SetDbPassword", _form._setDbPasswordButton3, onForm:=Typing("|Db#Three"))
        Assert.AreEqual("Db#Three", _form._sqlPasswordTextBox3.Text)

        ' The check refuses a file that is no Access database, and saves nothing.
        _form._accessMdbTextBox1.Text = Path.Combine(TestHost.TestFolder, "db", "notes.txt")
        StringAssert.StartsWith("指定されたアクセスファイルが不正です", Run("SaveAllSettings")(0))
        ' The check stops the whole save, so even the filled second Access box is not written.
        Assert.AreEqual("", Saved().AccessDb2)

        ' An empty Access box passes the check.
        _form._accessMdbTextBox1.Text = ""
        Run("SaveAllSettings")
        Dim s = Saved()
        Assert.AreEqual(mdb, s.AccessDb2)
        Assert.AreEqual(bat, s.SqlBatchFile3)
        Assert.AreEqual(bak, s.SqlBackupFile3)
        Assert.AreEqual("Db#Three", s.SqlPassword3)
    End Sub

    '---------------------------------------------------------------- settings export and import

    <Test>
    Public Sub SettingsExport_ThenImportRestoresTheSettings()
        StartupModule.Ini.Settings.SystemTitle = "Exported"
        StartupModule.Ini.Settings.WeightTime = 7
        FolderSettings.FolderSlots(1).FolderPath = "c:\docs"
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)
        OpenWindow()
        ' The export writes the settings file into the download folder and shows its password in
        ' the message text.
        Dim texts = Run("OnExportMigrationClick")
        Dim exportFile As String = AppGlobals.DownloadFolder + "\Fonline_SetFile.txt"
        Assert.IsTrue(File.Exists(exportFile))
        ' The password is the text after "パスワード= " (7 characters) up to the next carriage return.
        Dim password As String = texts(0).Substring(texts(0).IndexOf("パスワード= ") + 7).Split(ChrW(13))(0)

        ' Saved, so that only the import can bring back the exported values.
        StartupModule.Ini.Settings.SystemTitle = "Changed"
        StartupModule.Ini.Settings.WeightTime = 0
        StartupModule.Ini.SaveSettings()
        FolderSettings.FolderSlots(1).FolderPath = ""
        FolderSettings.SaveAllFolders(AppGlobals.IniFilePath)

        ' The import as the settings-file drop runs it (under the transfer key), with its password.
        Dim keyBytes() As Byte = StartupModule.CryptKey.KeyBytes
        CryptoHelper.SetKey(StartupModule.CryptKey, AppGlobals.KeySeed)
        Dim tries As Integer = 0, imported As Integer
        ' One Typing serves both imports. The first ImportForm gets the password with "1" in front
        ' and is refused; the second gets the right one.
        Using answerer As New DialogAnswerer(DialogResult.OK, Typing("1" & password, password))
            Dim importer As New SettingsImporter(AppGlobals.IniFilePath, AppGlobals.KeySeed)
            ' A wrong password makes the import return -1, after its message.
            Assert.AreEqual(-1, importer.ImportSettingsFile(exportFile, "UserPassWd", tries, Nothing))
            Assert.AreEqual("パスワードが違います。", answerer.Texts(0))
            imported = importer.ImportSettingsFile(exportFile, "UserPassWd", tries, Nothing)
        End Using
        ' Reloads the settings the import wrote to the file.
        StartupModule.Ini.LoadSettings()
        StartupModule.CryptKey.KeyBytes = keyBytes
        ' Restores the program's own key before the asserts.
        CryptoHelper.SetKey(StartupModule.CryptKey)
        Assert.That(imported, [Is].GreaterThan(10))
        Assert.AreEqual("Exported", StartupModule.Ini.Settings.SystemTitle)
        Assert.AreEqual(7, StartupModule.Ini.Settings.WeightTime)
        FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)
        Assert.AreEqual("c:\docs", FolderSettings.FolderSlots(1).FolderPath)
    End Sub

End Class
