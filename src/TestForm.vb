' A Windows Forms test bench whose buttons each run one helper routine on text-box input and show
' the result in AnsTextBox, BaseTextBox or a message box. The path buttons pass
' PathFileNameTextBox and BaseTextBox to FileTransferModule, and the PathCipher buttons convert
' between PathFileNameTextBox and BaseTextBox using FilePasswordTextBox. The two time buttons
' store instants in the shared fields dtS and dtE, which SecondDiffButton compares with a
' five-second tolerance. The DAV010 button writes StartupModule.Ini.Settings and replaces
' AppGlobals.WebClient before syncing, so it changes shared state beyond this form.
Imports System.Windows.Forms

Public Class TestForm
    Dim settings As New BackupSettings
    Dim fileCollector As New FileCollector
    Dim pathBuilder As New PathBuilder
    Dim pathCipher As PathCipher

    Dim dtS As DateTime
    Dim dtE As DateTime

#Region "Initialization" '==========================================================

    Public Sub New()
        InitializeComponent()
        ' This button has no Handles clause, so this line is the only thing that wires its click.
        AddHandler GetLastFolderButton.Click, AddressOf GetLastFolderButton_Click
    End Sub

#End Region 'Initialization ======================================================
#Region "時間とパスワード" '==========================================================
    Private Sub ShowBusyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowBusyButton.Click
        My.Forms.WaitForm.ShowDialog()
    End Sub
#End Region ' ======================================================


#Region "FilePassword" '==========================================================


    Private Sub FullPathConvertButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullPathConvertButton.Click
        Dim fullPath As String
        fullPath = PathFileNameTextBox.Text.Trim
        AnsTextBox.Text = FileTransferModule.NormalizeDrivePath(fullPath)
    End Sub

    Private Sub GetSubFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetSubFolderButton.Click
        Dim fullPath, basePath As String
        fullPath = PathFileNameTextBox.Text.Trim
        basePath = BaseTextBox.Text.Trim
        AnsTextBox.Text = FileTransferModule.ResolveRemotePath(fullPath, basePath)
    End Sub

    Private Sub GetLastFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim folders() As String
        '最後のフォルダ名（"C:\a\b\c.txt" なら "b"）
        folders = PathFileNameTextBox.Text.Trim.Split("\"c, "/"c)
        ' A path with no separator gives one element and returns an empty string. With a trailing
        ' separator, "C:\a\b\" splits into four elements, the last one empty, so the result is
        ' still "b".
        AnsTextBox.Text = If(folders.Length > 1, folders(folders.Length - 2), "")
    End Sub

    Private Sub MdbUpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MdbUpButton.Click
        Dim ret As Integer
        Dim lbl As Label

        ret = 0
        lbl = Nothing
        ret = OnlineDbUploader.UploadManagementDb(0, lbl)
    End Sub

    Private Sub MdbDownButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MdbDownButton.Click
        Dim ret As Integer
        Dim lbl As Label

        ret = 0
        lbl = Nothing
        ret = OnlineDbUploader.DownloadManagementDb(0, lbl)
    End Sub

    Private Sub WwbToDav010Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WwbToDav010Button.Click
        Dim store As OdbcRecordStore
        Dim ret As Integer
        Dim sql As String
        Dim backupFolder As String

        backupFolder = "/bkup"

        ret = 0
        ' The table is created and emptied before the sync, so the sync refills it from nothing.
        store = New OdbcRecordStore(AppGlobals.MainConnection)
        store.CreateTable()
        sql = "Delete from dav010 "
        ret = store.ExecuteSql(sql)
        ' These settings and the new WebDavClient must be in place before SyncFolderTree runs,
        ' because the sync goes through AppGlobals.WebClient.
        StartupModule.Ini.Settings.ReservedText1 = pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(0).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = "9999"
        StartupModule.Ini.Settings.ReservedNumber1 = 9
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(0), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
        ret = FolderSyncService.SyncFolderTree(0, store, backupFolder, Nothing, StatusLabel, 0, settings.bmfGetTimeStamp)
        ' The store is disposed before the result is checked. A negative result gives no message.
        store.Dispose(False)
        If ret >= 0 Then
            System.Windows.Forms.MessageBox.Show("DAV010 戻し完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub


#End Region ' ======================================================

    Private Sub DecryptFileNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecryptFileNameButton.Click
        Dim fileName, password As String
        fileName = BaseTextBox.Text.Trim
        password = FilePasswordTextBox.Text.Trim
        ' A new cipher is built from the current password on each click. The field keeps only the
        ' last one.
        pathCipher = New PathCipher(password)
        AnsTextBox.Text = pathCipher.DecodePath(fileName)
    End Sub

    Private Sub EncryptFileNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EncryptFileNameButton.Click
        Dim fileName, password As String

        fileName = PathFileNameTextBox.Text.Trim
        password = FilePasswordTextBox.Text.Trim
        pathCipher = New PathCipher(password)
        ' The encoded path goes into BaseTextBox, which the decrypt button reads, so encrypting
        ' and then decrypting sends the round trip to AnsTextBox.
        BaseTextBox.Text = pathCipher.EncodePath(fileName)
    End Sub


#Region "秒差計算" '==========================================================
    Private Sub GetTime1Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetTime1Button.Click
        dtS = DateTime.Now
        Time1Label.Text = dtS.ToString("yyyy/MM/dd HH:mm:ss")
    End Sub
    Private Sub GetTime2Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetTime2Button.Click
        dtE = DateTime.Now
        Time2Label.Text = dtE.ToString("yyyy/MM/dd HH:mm:ss")
    End Sub
    Private Sub SecondDiffButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SecondDiffButton.Click
        ' If either time button was never pressed, that field keeps DateTime's default value.
        MsgBox(CompareWithTolerance(dtS, dtE, 5))
    End Sub

    '秒差（Second）が±HHmm秒以内なら０、それより大きく正なら１、負なら -1 を返す
    Function CompareWithTolerance(ByVal dtS As DateTime, ByVal dtE As DateTime, Optional ByVal HHmm As Integer = 0, _
    Optional ByRef Second As Long = 0) As Integer

        Try
            ' DateDiff returns dtS minus dtE in whole seconds. For example, dtS at 10:00:00 and
            ' dtE at 10:00:08 gives -8, which is beyond 5, so the result is -1. With the buttons
            ' pressed in order, the result is never positive.
            Second = DateAndTime.DateDiff(DateInterval.Second, dtE, dtS, FirstDayOfWeek.Sunday, _
                            Microsoft.VisualBasic.FirstWeekOfYear.Jan1)

            ' The bound is inclusive, so a difference of exactly 5 seconds with HHmm = 5 returns
            ' 0.
            If Math.Abs(Second) <= HHmm Then
                Return 0
            Else
                Return If(Second > 0, 1, -1)
            End If

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("時間差計算エラー (TimeDiff)" & vbNewLine & vbNewLine & _
                ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Only reached after an error. The caller then gets 0, the same as a match within
        ' tolerance, and Second keeps whatever value it had.
        Return 0

    End Function

#End Region ' ======================================================
End Class
