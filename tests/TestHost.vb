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

    ''' <summary>Points server <paramref name="index"/> at the WebDAV host and sets the passwords, as the settings window would.</summary>
    Public Sub UseDavServer(Optional ByVal index As Integer = 0, Optional ByVal save As Boolean = True)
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
    End Sub

    ''' <summary>Writes a local test file of <paramref name="size"/> bytes (fixed seed) and returns its path.</summary>
    Public Function MakeFile(ByVal relativePath As String, ByVal size As Integer, Optional ByVal seed As Integer = 1) As String
        Dim fullPath As String = Path.Combine(TestFolder, relativePath)
        Dim data(size - 1) As Byte
        Call New Random(seed).NextBytes(data)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllBytes(fullPath, data)
        Return fullPath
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

    Public Function RowCount(ByVal connection As System.Data.Odbc.OdbcConnection, ByVal sql As String) As Integer
        Using command As New System.Data.Odbc.OdbcCommand(sql, connection)
            Return CInt(command.ExecuteScalar())
        End Using
    End Function

End Module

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
