Imports System.IO
Imports System.Net
Imports System.Threading

<Assembly: Apartment(ApartmentState.STA)>

''' <summary>
''' What StartupModule.Main sets up after its licence check (StartupModule.vb:160-450), in a
''' temporary work folder, with server 0 pointed at the test WebDAV host. Tests begin here.
''' </summary>
Public Module TestHost

    Public ReadOnly DavUrl As String = If(Environment.GetEnvironmentVariable("APPFILESYNC_DAV_URL"), "http://127.0.0.1:18080")
    Public ReadOnly DavUser As String = If(Environment.GetEnvironmentVariable("APPFILESYNC_DAV_USER"), "davuser")
    Public ReadOnly DavPassword As String = If(Environment.GetEnvironmentVariable("APPFILESYNC_DAV_PASSWORD"), "davpass")
    Public Const DataPassword As String = "data-pass-0123"
    Public Const ArchivePassword As String = "arch-pass-4567"

    ''' <summary>The test's own folder (the program's work folder is its "work\").</summary>
    Public TestFolder As String
    ''' <summary>Server 0's RootFolder: a folder on the WebDAV host that only this test uses.</summary>
    Public RemoteRoot As String

    Public Sub StartProgram(Optional ByVal serverCount As Integer = 3)
        Dim files As New FileCollector
        Dim runner As New DbCommandRunner
        Dim errorMessage As String = ""

        TestFolder = Path.Combine(Path.GetTempPath(), "afs_" & Guid.NewGuid().ToString("N").Substring(0, 10))
        RemoteRoot = "t" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Directory.CreateDirectory(TestFolder)
        ' What the program asks the shell to open is recorded here (stubs/shell; ShellRequests reads it).
        Environment.SetEnvironmentVariable("APPFILESYNC_SHELL_LOG", Path.Combine(TestFolder, "shell.log"))

        ConfigSerializer.HasConfigError = False
        StartupModule.MachineName = Environment.MachineName
        ConfigSerializer.InitKey(StartupModule.CryptKey, StartupModule.MachineName + ConnectionDefaults.DefaultPassword)
        StringCipher.Initialize()
        StartupModule.Sync = New SettingsStore(ConnectionDefaults.DefaultUser, StartupModule.MachineName + ConnectionDefaults.DefaultPassword)

        AppGlobals.WorkFolder = Path.Combine(TestFolder, "work") + "\"
        StartupModule.Sync.Initialize(AppGlobals.WorkFolder, "")
        Directory.CreateDirectory(AppGlobals.WorkFolder)
        AppGlobals.IniFilePath = files.NormalizePath(AppGlobals.WorkFolder + "Fonline.ini")
        StartupModule.Ini = New AppConfig(AppGlobals.IniFilePath)
        FileTransferModule.SetUpDnStopFlag(False)
        DbSetup.RegisterDataSource("FonlineDB", "", "")

        ' Main's check for the zip library beside the exe (StartupModule.vb:201).
        AppGlobals.HasZipLibrary = File.Exists(Path.Combine(Path.GetDirectoryName(GetType(StartupModule).Assembly.Location), "DotNetZip.dll"))
        StartupModule.LicenseState = LicenseInfo.PaidLevel
        StartupModule.IsLicensed = True
        AppGlobals.ServerCount = serverCount
        StartupModule.Ini.LoadSettings()
        With StartupModule.Ini.Settings
            .ReservedText1 = "" : .ReservedText2 = "" : .ReservedText3 = ""
            .ReservedNumber1 = 0 : .ReservedFlag1 = False : .ReservedText4 = "None" : .ReservedNumber2 = 1
        End With
        FolderSettings.LoadAllFolders(AppGlobals.IniFilePath)

        AppGlobals.DownloadFolder = files.NormalizePath(AppGlobals.WorkFolder + "BkOnDown\")
        AppGlobals.UploadFolder = files.NormalizePath(AppGlobals.WorkFolder + "BkOnUp\")
        AppGlobals.TempFolder = files.NormalizePath(AppGlobals.WorkFolder + "BkOnTmp\")
        AppGlobals.LogFolder = files.NormalizePath(AppGlobals.WorkFolder + "BkOnLog\")
        AppGlobals.BatchFolder = files.NormalizePath(AppGlobals.WorkFolder + "BkOnBat\")
        AppGlobals.SysLogFile = AppGlobals.LogFolder + "SysLog_t.txt"
        AppGlobals.WebLogFilePath = AppGlobals.LogFolder + "__DebugLog_t.txt"
        AppGlobals.UploadLogFile = AppGlobals.LogFolder + "_UpLoadLog__t.txt"
        AppGlobals.DownloadLogFile = AppGlobals.LogFolder + "_DownLoadLog__t.txt"
        AppGlobals.ErrorCount = 0
        For Each folder In {AppGlobals.DownloadFolder, AppGlobals.UploadFolder, AppGlobals.TempFolder, AppGlobals.LogFolder, AppGlobals.BatchFolder}
            Directory.CreateDirectory(folder)
        Next

        files.CopyIfMissing(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fonline_org.mdb"), AppGlobals.WorkFolder + "Fonline.mdb")
        AppGlobals.MainConnectionString = runner.BuildConnectionString(AppGlobals.WorkFolder + "Fonline.mdb", AppGlobals.MainDbPassword)
        If runner.OpenConnection(AppGlobals.MainConnection, AppGlobals.MainConnectionString, errorMessage) < 1 Then Throw New Exception(errorMessage)
        AppGlobals.RecordStore = New OdbcRecordStore(AppGlobals.MainConnection)
        AppGlobals.DataAccess = New OdbcDataAccess(AppGlobals.MainConnection)
        If AppGlobals.DataAccess.CreateTable() = "" Then PathRegistry.RebuildFileIndex(Nothing)

        files.CopyIfMissing(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BakupLog_org.mdb"), AppGlobals.WorkFolder + "BakupLog.mdb")
        AppGlobals.LogConnectionString = runner.BuildConnectionString(AppGlobals.WorkFolder + "BakupLog.mdb", AppGlobals.LogDbPassword)
        If runner.OpenConnection(AppGlobals.LogConnection, AppGlobals.LogConnectionString, errorMessage) < 1 Then Throw New Exception(errorMessage)
        AppGlobals.LogStore = New OdbcTableAccess(AppGlobals.LogConnection)

        StartupModule.Log = New LogWriter(AppGlobals.SysLogFile, 0)
    End Sub

    ''' <summary>
    ''' Points server <paramref name="index"/> at the WebDAV host and sets the passwords, as the settings window would;
    ''' with <paramref name="makeRoot"/> also makes its RootFolder there, as the user has it on the server beforehand.
    ''' </summary>
    Public Sub UseDavServer(Optional ByVal index As Integer = 0, Optional ByVal save As Boolean = True, Optional ByVal makeRoot As Boolean = False)
        With StartupModule.Ini.Settings
            .Servers(index).DisplayName = "dav" & index
            .Servers(index).BasePath = DavUrl
            .Servers(index).UserName = DavUser
            .Servers(index).Password = DavPassword
            .Servers(index).RootFolder = RemoteRoot
            .UserPassword = DataPassword
            .CopPassword = ArchivePassword
        End With
        If save Then StartupModule.Ini.SaveSettings(Nothing)
        If Not makeRoot Then Return
        Dim request As WebRequest = WebRequest.Create(DavUrl & "/" & RemoteRoot)
        request.Method = "MKCOL"
        request.Credentials = New NetworkCredential(DavUser, DavPassword)
        request.GetResponse().Close()
    End Sub

    Public Sub StopProgram()
        Dim runner As New DbCommandRunner
        Try
            StartupModule.Log.Close()
        Catch
        End Try
        runner.CloseConnection(AppGlobals.MainConnection, Nothing)
        runner.CloseConnection(AppGlobals.LogConnection, Nothing)
        Try
            Directory.Delete(TestFolder, True)
        Catch
        End Try
        Environment.SetEnvironmentVariable("APPFILESYNC_SHELL_LOG", Nothing)
    End Sub

    ''' <summary>Writes a local test file of <paramref name="size"/> bytes (fixed seed) and returns its path.</summary>
    Public Function MakeFile(ByVal relativePath As String, ByVal size As Integer, Optional ByVal seed As Integer = 1) As String
        Dim fullPath As String = Path.Combine(TestFolder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllBytes(fullPath, Content(size, seed))
        Return fullPath
    End Function

    ''' <summary>The bytes of a test file of <paramref name="size"/> bytes from <paramref name="seed"/> (those MakeFile writes).</summary>
    Public Function Content(ByVal size As Integer, Optional ByVal seed As Integer = 1) As Byte()
        Dim data(size - 1) As Byte
        Call New Random(seed).NextBytes(data)
        Return data
    End Function

    ''' <summary>The hrefs that a PROPFIND Depth 1 of <paramref name="remotePath"/> lists (folders end in "/").</summary>
    Public Function DavList(ByVal remotePath As String) As List(Of String)
        Dim request As HttpWebRequest = CType(WebRequest.Create(DavUrl & remotePath), HttpWebRequest)
        request.Method = "PROPFIND"
        request.Headers.Add("Depth", "1")
        request.Credentials = New NetworkCredential(DavUser, DavPassword)
        Dim hrefs As New List(Of String)
        Try
            Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Dim xml As New System.Xml.XmlDocument
                xml.LoadXml(reader.ReadToEnd())
                For Each node As System.Xml.XmlNode In xml.GetElementsByTagName("href", "DAV:")
                    hrefs.Add(Uri.UnescapeDataString(node.InnerText))
                Next
            End Using
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
        End Try
        Return hrefs
    End Function

    ''' <summary>Every file under <paramref name="remotePath"/> on the WebDAV host, recursively, as server paths.</summary>
    Public Function DavFiles(ByVal remotePath As String) As List(Of String)
        Dim result As New List(Of String)
        For Each href In DavList(remotePath)
            If href.TrimEnd("/"c) = remotePath.TrimEnd("/"c) Then Continue For
            If href.EndsWith("/") Then
                result.AddRange(DavFiles(href))
            Else
                result.Add(href)
            End If
        Next
        Return result
    End Function

    Public Function DavGet(ByVal remotePath As String) As Byte()
        Using client As New WebClient()
            client.Credentials = New NetworkCredential(DavUser, DavPassword)
            Return client.DownloadData(DavUrl & remotePath)
        End Using
    End Function

    Public Function RowCount(ByVal connection As System.Data.Odbc.OdbcConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return CInt(Scalar(connection, sql, values))
    End Function

    ''' <summary>The first value that <paramref name="sql"/> returns (Nothing for a statement); its "?" take <paramref name="values"/> in order.</summary>
    Public Function Scalar(ByVal connection As System.Data.Odbc.OdbcConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using command As New System.Data.Odbc.OdbcCommand(sql, connection)
            For Each value In values
                command.Parameters.AddWithValue("@p" & command.Parameters.Count, value)
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The requests that reached the shell stand-in (one line each, tab-separated), once <paramref name="count"/> have arrived (it runs apart from the program).</summary>
    Public Function ShellRequests(ByVal count As Integer) As String()
        Dim log As String = Environment.GetEnvironmentVariable("APPFILESYNC_SHELL_LOG")
        For wait As Integer = 1 To 50
            If File.Exists(log) AndAlso File.ReadAllLines(log).Length >= count Then Exit For
            Thread.Sleep(100)
        Next
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    ''' <summary>The program's WebDAV client for server <paramref name="index"/> in AppGlobals.WebClient, set up as its jobs set it up.</summary>
    Public Sub Connect(ByVal index As Integer)
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(index), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
    End Sub

    ''' <summary>What a run sets before it sends to server <paramref name="index"/>: the server key, work code and lot it logs under, and its client (Connect).</summary>
    Public Sub BeginRun(ByVal index As Integer, Optional ByVal code As String = "0001")
        With StartupModule.Ini.Settings
            .ReservedText1 = New PathBuilder().bzuMakeServerKey(.Servers(index).BasePath) : .ReservedText3 = code : .ReservedNumber1 = 1 : .ReservedText2 = New BackupSettings().bmfGetTimeStamp()
        End With
        Connect(index)
    End Sub

    ''' <summary>Calls the private method <paramref name="name"/> of <paramref name="target"/> (a window's handler or routine).</summary>
    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).Invoke(target, args)
    End Function

    Public Sub SetPrivate(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).SetValue(target, value)
    End Sub

    ''' <summary>Runs handler <paramref name="name"/> of <paramref name="window"/> as its event would, answering its dialogs (DialogAnswerer); returns the message box texts.</summary>
    Public Function RunHandler(ByVal window As Form, ByVal name As String, Optional ByVal sender As Object = Nothing, Optional ByVal answer As DialogResult = DialogResult.OK,
                               Optional ByVal onForm As Action(Of Form) = Nothing, Optional ByVal e As EventArgs = Nothing) As List(Of String)
        Using answerer As New DialogAnswerer(answer, onForm)
            CallPrivate(window, name, sender, If(e, EventArgs.Empty))
            Return answerer.Texts
        End Using
    End Function

    ''' <summary>
    ''' For DialogAnswerer.OnForm: runs <paramref name="steps"/> once, on the first modal T that is <paramref name="ready"/>,
    ''' from the message loop (so that the answerer can still answer the message boxes the steps open).
    ''' </summary>
    Public Function OnceOn(Of T As Form)(ByVal steps As Action(Of T), Optional ByVal ready As Func(Of T, Boolean) = Nothing) As Action(Of Form)
        Dim started As Boolean = False
        Return Sub(shown As Form)
                   If started OrElse Not TypeOf shown Is T OrElse (ready IsNot Nothing AndAlso Not ready(CType(shown, T))) Then Return
                   started = True
                   shown.BeginInvoke(New MethodInvoker(Sub() steps(CType(shown, T))))
               End Sub
    End Function

    ''' <summary>
    ''' New MainForm as StartupModule makes it, brought to the state its Load leaves before the licence check
    ''' (MainForm.vb:232, which ends the process), and shown; it lists <paramref name="folder"/> (Nothing: the
    ''' folder the settings keep, as Load takes it).
    ''' </summary>
    Public Function OpenMainWindow(Optional ByVal folder As String = Nothing) As MainForm
        Dim window As New MainForm
        GetType(Form).GetEvent("Load").RemoveEventHandler(window, [Delegate].CreateDelegate(GetType(EventHandler), window, GetType(MainForm).GetMethod("Frm_MainDownLoad_Load", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)))
        With StartupModule.Ini.Settings
            StartupModule.Sync.LoadFormSettings(window, window.AppName, "FileDownload", 500, 380, 0, 0)
            SetPrivate(window, "wblLog", New OdbcRecordGateway(AppGlobals.LogConnection))
            CallPrivate(window, "cmbWorkInit")
            window.CmbWebServer.SelectedIndex = Math.Max(0, .FileDownloadUrlNo)
            window.CmbProjC.Items.Clear()
            window.CmbProjC.Items.AddRange({"File", "Access", "DB"})
            window.CmbProjC.SelectedIndex = .FileDownloadProjectIndex
            SetPrivate(window, "wgdProgessDialog", True)
            CallPrivate(window, "sbShowFileList", If(folder, StorageSync.NormalizePath(If(.FileDownloadFolder.Trim = "", New FileCollector().ToIndexPath(FolderSettings.FolderSlots(0).FolderPath), .FileDownloadFolder.Trim))))
        End With
        window.Show()
        Application.DoEvents()
        Return window
    End Function

End Module

''' <summary>
''' Base of the test classes: each test begins where Main begins after its licence check (StartProgram) and
''' ends with StopProgram, after the test class's own TearDown.
''' </summary>
Public MustInherit Class ProgramFixture

    <SetUp>
    Public Sub StartTheProgram()
        TestHost.StartProgram()
    End Sub

    <TearDown>
    Public Sub StopTheProgram()
        TestHost.StopProgram()
    End Sub

End Class

''' <summary>Base of the settings window's test classes: the window that OpenWindow shows is disposed after each test.</summary>
Public MustInherit Class SettingsWindowFixture
    Inherits ProgramFixture

    Protected _form As MainForm2

    <TearDown>
    Public Sub CloseWindow()
        If _form IsNot Nothing Then _form.Dispose()
        _form = Nothing
    End Sub

    ''' <summary>Opens the window as the main window's 詳細設定 does; Show runs its Load handler, which fills every tab.</summary>
    Protected Sub OpenWindow()
        _form = New MainForm2()
        _form.Show()
        Application.DoEvents()
    End Sub

End Class

''' <summary>
''' Answers the program's message boxes (and, through <see cref="OnForm"/>, its other modal
''' dialogs) while a job runs, and keeps the texts they showed.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private WithEvents _timer As New System.Windows.Forms.Timer With {.Interval = 150}
    Public ReadOnly Texts As New List(Of String)
    Public Answer As DialogResult
    Public OnForm As Action(Of Form)

    Public Sub New(Optional ByVal answer As DialogResult = DialogResult.OK, Optional ByVal onForm As Action(Of Form) = Nothing)
        Me.Answer = answer
        Me.OnForm = onForm
        _timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        For Each shown As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not shown.Modal OrElse shown.DialogResult <> DialogResult.None Then Continue For
            If shown.GetType().Name = "MessageBoxForm" Then
                Texts.Add(CStr(shown.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(shown)))
                shown.DialogResult = Answer
            ElseIf OnForm IsNot Nothing Then
                OnForm(shown)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
