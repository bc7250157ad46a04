' Shows the saved versions of one remote file and downloads the version the user picks. The caller
' sets _serverIndex and _filePath before showing the form and can read _downloadResult afterwards.
' On Load, the form restores its layout and starts a short one-shot timer. The timer calls
' Table_Set, which fetches the version list and fills FileGrid. ExecuteButton then takes the
' version number from column 0 of the selected row, downloads it, opens the target folder and
' closes the form. OkFlg decides whether closing asks for confirmation.
Option Explicit On

Imports System.IO

Public Class BackFileDownloadForm

    Public _serverIndex As Integer = 0
    Public _filePath As String = ""
    ''' <summary>
    ''' Outcome for the caller: 1 after a successful download, and 0 by default or after Cancel.
    ''' </summary>
    Public _downloadResult As Integer = 0
    Public _assemblyName As String = My.Application.Info.AssemblyName

    Private Const SUB_NAME As String = "DownLoadBackFile"
    Private Const FORM_NAME As String = "過去ファイル  ダウンロード"
    Private Const 調査中 As String = "ただいま、調査中。"

    ''' <summary>
    ''' While True, FormClosing asks the user to confirm. The code clears it after a successful
    ''' download or an empty history so those closes happen without a prompt.
    ''' </summary>
    Private OkFlg As Boolean = True
    Private _backupSettings As New BackupSettings
    Private _gridLoader As New GridPopulator

    Private Sub Frm_DownLoad_backFile_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim n1 As Integer = 0
        Me.Text = "過去ファイル ダウンロード"


        ' Paired with SaveFormSettings in FormClosing under the same assembly name and SUB_NAME
        ' key, so the layout saved at close is restored here.
        Call StartupModule.Sync.LoadFormSettings(Me, _assemblyName, SUB_NAME, 370, 310, 0, 0)

        ' Needed so the form-level KeyDown and KeyPress handlers see keys before the focused
        ' control does.
        Me.KeyPreview = True
        Call ClearStatus()

        TitleLabel.Text = 調査中
        StatusBarLabel.Text = 調査中

        ServerNameLabel.Text = StartupModule.Ini.Settings.Servers(_serverIndex).DisplayName
        DeleteFileLabel.Text = Path.GetFileName(_filePath)

        ' Loading is deferred to the timer so it runs after Load returns, with the "investigating"
        ' text already set.
        PollTimer.Interval = 100
        PollTimer.Start()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PollTimer.Tick
        ' Stopped first so Table_Set runs only once.
        PollTimer.Stop()
        Dim n1 As Integer = Table_Set()
    End Sub

    Private Sub Frm_DownLoad_backFile_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If OkFlg = True Then
            If MessageBox.Show("閉じますか?", "確認", MessageBoxButtons.YesNo) = DialogResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Call StartupModule.Sync.SaveFormSettings(Me, _assemblyName, SUB_NAME)
        Me.Hide()
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        'Enterて、キーでタブを押した事にする
        If e.KeyCode = Keys.Enter Then

            '税源事項",テキストボックス
            Select Case Me.ActiveControl.Name

                Case "txt特記事項xxxx"       'SHIFTEnterで、前に送る
                Case "txt住棟メモxxxxx"

                Case Else
                    ' Shift+Enter gives forward = False, so focus moves back. Plain Enter moves
                    ' forward, skipping to the next enabled tab stop and wrapping around.
                    Dim shiftFlg As Boolean = If(e.Modifiers = Keys.Shift, False, True)
                    Me.SelectNextControl(Me.ActiveControl, shiftFlg, True, True, True)
                    e.Handled = True

            End Select
        End If

    End Sub

    Private Sub Form1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        If e.KeyChar = vbCr Then

            '租税特記事項" ,Enterキーを無効にする
            Select Case Me.ActiveControl.Name

                Case "txt特記事項xxx"           'SHIFT Enter で、前に送る
                Case "txt住棟メモxxx"

                Case Else
                    ' Swallows the Enter character that KeyDown already turned into a focus move,
                    ' so it does not also reach the control.
                    e.Handled = True

            End Select
        End If

    End Sub
    Private Sub DisableCtrl(ByVal kflg As Boolean)

        FileGrid.Enabled = kflg

        ExecuteButton.Enabled = kflg
        CancelButton.Enabled = kflg
    End Sub

    Private Sub ClearStatus()

        StatusBarLabel.Text = ""

    End Sub

    Private Sub btn実行_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click

        Try
            'ダウンロード
            Dim n1 As Integer = FileGrid.CurrentCell.RowIndex
            ' Column 0 holds the version number written by Table_Set. For a row "3,…" this gives
            ' no = 3. A non-numeric cell makes Val return 0.
            Dim no As Integer = CInt(Val(FileGrid(0, n1).Value))
            Dim SendFileName As String = ""
            Dim rt1 As Integer = 0

            Dim LocalFolder As String = ""
            Dim LocalFileName As String = Path.GetFileName(_filePath)
            StatusBarLabel.Text = "ファイルダウンロード中。。" & LocalFileName
            StatusBarLabel.Refresh()

            ' With DownloadDestination 2 and an unmarked path, the file lands beside the original file.
            ' Otherwise it goes to DownloadFolder.
            If StartupModule.Ini.Settings.DownloadDestination = 2 And Not FileTransferModule.HasMarkedPath(_filePath) Then
                LocalFolder = Path.GetDirectoryName(_filePath)
            Else
                LocalFolder = AppGlobals.DownloadFolder
            End If


            rt1 = RemoteFileOps.UploadSingleFile(1, _serverIndex, _filePath, LocalFolder, no, SendFileName, Nothing)

            If rt1 < 0 Then
                StatusBarLabel.Text = "★ ファイルダウンロード失敗。。" & LocalFileName
                MessageBox.Show("ファイルダウンロード 失敗" & vbCrLf & vbCrLf & LocalFileName & vbCrLf & SendFileName, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                StatusBarLabel.Text = "○ ファイルダウンロード完了。。" & LocalFileName
                ' Trailing backslashes are trimmed and the path is wrapped in quotes so Explorer
                ' opens folders whose paths contain spaces.
                System.Diagnostics.Process.Start("EXPLORER.EXE", """" & LocalFolder.TrimEnd("\"c) & """")
                ' Clears the flag so the Close below skips the confirmation prompt.
                OkFlg = False
                _downloadResult = 1


                Me.Close()
            End If

        Catch ex As Exception
            StatusBarLabel.Text = "★ ファイルダウンロード失敗。。" & Path.GetFileName(_filePath)
            MessageBox.Show("ファイルダウンロード 失敗" & vbCrLf & vbCrLf & Path.GetFileName(_filePath) & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        _downloadResult = 0

        Me.Close()

    End Sub

    Private Function Table_Set() As Integer

        Dim rt1 As Integer = 0
        Dim fc1() As RemoteFileOps.RemoteFileInfo

        ReDim fc1(-1)

        DisableCtrl(False)

        TitleLabel.Text = 調査中
        StatusBarLabel.Text = 調査中

        'ファイルの履歴を取得する
        fc1 = RemoteFileOps.ListRemoteFiles(_serverIndex, _filePath, Nothing)

        ' Nothing means the listing failed. The controls are re-enabled and -1 is returned without
        ' touching the grid.
        If fc1 Is Nothing Then
            DisableCtrl(True)
            Return -1
        End If

        '取得した履歴をデータグリッドビューにセットする
        Dim wtsvData As String = ""

        '===============================
        '画面項目
        '===============================
        '履歴No      ,
        '送信日      ,
        '===============================

        wtsvData &= "履歴" & "__L" & "," & "送信日付" & vbCrLf
        ' Builds comma-separated text with a header row, then one line per version: the version
        ' number, then its modified text. ExecuteButton later reads the first field back from
        ' column 0.
        For ii = 0 To fc1.Length - 1
            wtsvData &= fc1(ii).VersionNumber.ToString & "," & fc1(ii).ModifiedText & vbCrLf
        Next
        rt1 = _gridLoader.egrDataGridViewSet(Me.FileGrid, wtsvData, 1, 1, 1, Nothing)

        FileGrid.Font = New Font(StartupModule.Ini.Settings.FontType, CSng(StartupModule.Ini.Settings.FontSize))
        FileGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

        FileGrid.AutoResizeColumns()

        FileGrid.ResumeLayout()
        FileGrid.Refresh()

        ' A history with no rows tells the user there is no past data and closes the form without
        ' the confirmation prompt.
        If FileGrid.Rows.Count > 0 Then
            FileGrid.CurrentCell = FileGrid(0, 0)
            StatusBarLabel.Text = ""
        Else
            StatusBarLabel.Text = "過去データはありません。"
            MessageBox.Show("過去データはありません。", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            OkFlg = False
            rt1 = 0
            Me.Close()
        End If

        TitleLabel.Text = FORM_NAME
        DisableCtrl(True)

        Return 1

    End Function
End Class
