' Handles the folder-pattern rows, the database maintenance buttons and the path and file decoding
' tools on the main form. Each of the three folder rows is reached by its index (0 to 2) through
' the Get…Box helpers, which find controls by name on the second tab page. LoadSettingsToForm and
' SaveFormToSettings copy those rows to and from the folder settings slots. OnScanButtonClick
' walks a row's folder through ScanFolder and ScanFolderRecursive to fill the file count and size
' boxes. The remaining handlers confirm with the user, call the shared database, sync and cipher
' helpers, and report the result in message boxes and the status bar label.
Option Strict Off
Option Explicit On
Imports System.IO

Partial Public Class MainForm2
    Inherits System.Windows.Forms.Form

	Private Sub OnScanButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _patternInvestigateButton00.Click, _patternInvestigateButton01.Click, _patternInvestigateButton02.Click
		
		Dim num As Integer
		Dim strNo As String
		
		Dim strFolder As String
		Dim strExcMask As String
		Dim strMatchMask As String
		Dim i As Integer
		Dim size As Long
		
		' The row index comes from the clicked button's name: the fixed prefix is cut off and the
		' rest is parsed, so a button named "BtnFBp_調査01" gives "1" and row 1. A name without
		' digits after the prefix makes CInt throw.
		strNo = CType(sender, System.Windows.Forms.Button).Name
		strNo = strNo.Substring("BtnFBp_調査0".Length, strNo.Length - "BtnFBp_調査0".Length)
		num = CInt(strNo)
		
		strFolder = GetFolderBox(num).Text.Trim
		strExcMask = GetExcludeMaskBox(num).Text.Trim
		strMatchMask = GetMatchMaskBox(num).Text.Trim
		
		i = 0
		size = 0
		
		' An empty folder box stops here, before the confirmation dialog and before any disk
		' access.
		If strFolder = "" Then
			Call MessageBox.Show("フォルダが指定されていません。", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return 
		End If
		
		Dim result As Integer = MessageBox.Show("調査には、時間が掛かります。" & vbCrLf & vbCrLf & "よろしいですか？" & vbCrLf & vbCrLf & "調査フォルダ=" & strFolder & vbCrLf, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		If result <> System.Windows.Forms.DialogResult.Yes Then
			Return 
		End If
		
		' The built-in exclusion masks are always applied, and any user masks are appended after a
		' comma to form one comma-separated list.
		If strExcMask = "" Then
			strExcMask = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz"
		Else
			strExcMask = "Thumbs.db,~$*,DotNetZip*.tmp,*.tgz" & "," & strExcMask
		End If
		
		' An empty match mask becomes "*", so every file not excluded is counted.
		If strMatchMask = "" Then
			strMatchMask = "*"
		End If
		
		' i is passed ByRef and comes back holding the number of matched files. The return value
		' is their total size in bytes.
		size = ScanFolder(strFolder, i, strExcMask, strMatchMask, _statusBarLabel)
		
		GetFileCountBox(num).Text = i.ToString("#,0")
		' Bytes are shown in kilobytes, rounded by the "#,0" format. For example, 5,000 bytes is
		' 4.88 KB and shows as "5", and 2,048,000 bytes shows as "2,000".
		GetSizeBox(num).Text = (size / 1024).ToString("#,0")
		
		Dim msg As String
		msg = "調査終了" & vbCrLf & vbCrLf & "ファイル数 = " & CStr(i) & vbCrLf & "サイズ = " & (size / 1024).ToString("#,0") & "kb"
		Call MessageBox.Show(msg, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		_statusBarLabel.Text = CStr(i) & "/" & (size / 1024).ToString("#,0")
		
	End Sub
	
	''' <summary>
	''' Splits both comma-separated mask strings into pattern arrays once, so the recursive walk
	''' does not reparse them for every folder. The matched-file count is returned through file_n
	''' and the byte total as the result.
	''' </summary>
	Public Function ScanFolder(ByVal strFolder As String, ByRef file_n As Integer, ByVal strExclude As String, ByVal strMatch As String, Optional ByRef LblKMB As Label = Nothing) As Long
		Dim di As DirectoryInfo
		Dim file_total As Long
		
		di = New DirectoryInfo(strFolder)
		
		Dim excludeList As String()
		excludeList = _fileCollector.SplitPatterns(strExclude, True)
		
		Dim matchList As String()
		matchList = _fileCollector.SplitPatterns(strMatch, True)
		
		file_total = ScanFolderRecursive(di, file_n, excludeList, matchList)
		
		Return file_total
	End Function
	
	''' <summary>
	''' Counts and sums the files in dirInfo and all its subfolders that pass MatchesPatterns.
	''' file_n is reset to zero on entry, so it reports only this subtree whatever the caller passed
	''' in.
	''' </summary>
	Public Function ScanFolderRecursive(ByVal dirInfo As DirectoryInfo, ByRef file_n As Integer, ByVal strExclude As String(), ByVal strMatch As String(), Optional ByRef LblKMB As Label = Nothing) As Long
		
		Dim file_total As Long
		Dim dirInfoNext As DirectoryInfo
		Dim fileInfo As FileInfo
		Dim dirCount As Integer
		Dim i As Integer
		Dim file_bCount As Integer
		
		file_total = 0
		file_bCount = 0
		i = 0
		dirCount = 0
		' Because of this reset, a caller's running count is replaced, not added to. Subtree
		' counts are added up by the parent through file_bCount below.
		file_n = 0
		
		' Refresh repaints the label at once, because the walk runs on the UI thread and would
		' otherwise show nothing until it ended.
		_statusBarLabel.Text = dirInfo.FullName
		_statusBarLabel.Refresh()
		
		' GetFiles on this folder is outside any Try, so a top folder that cannot be read throws
		' to the caller of ScanFolder.
		For Each fileInfo In dirInfo.GetFiles()
			i = i + 1
			If _fileCollector.MatchesPatterns(fileInfo.Name, strExclude, strMatch, True) Then
				
				file_total = file_total + fileInfo.Length
				file_n = file_n + 1
				' A full path over 250 characters is still counted, but a modal error box appears
				' for each such file, which pauses the scan until it is closed.
				If fileInfo.FullName.Length > 250 Then
					Call MessageBox.Show("ファイル名が長過ぎます。" & vbCrLf & vbCrLf & "フォルダ名込みのフルパスを、" & CStr(250) & " 文字以内に調整して下さい。" & vbCrLf & vbCrLf & fileInfo.FullName, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If
				
			End If
			
			' The progress text shows matched count, files seen and bytes so far. It goes to the
			' optional label, which the recursive calls below do not pass on.
			_backupSettings.SetLabelText("フォルダ調査中 " & CStr(file_n) & "/" & CStr(i) & "/" & CStr(file_total) & ":" & fileInfo.FullName, LblKMB)
			
		Next fileInfo
		
		' file_bCount is reset inside each recursive call, so adding it after each child counts
		' that child's subtree only once. A subfolder that cannot be read is left out.
		For Each dirInfoNext In dirInfo.GetDirectories()
			Try
				file_total = file_total + ScanFolderRecursive(dirInfoNext, file_bCount, strExclude, strMatch)
				file_n = file_n + file_bCount
			Catch ex As UnauthorizedAccessException
			End Try
		Next dirInfoNext
		
		Return file_total
	End Function
	
	''' <summary>
	''' Opens a folder picker for the row named by the clicked button's suffix, parsed the same way
	''' as in OnScanButtonClick. It starts at the row's current folder and writes the result back
	''' only when the user picks OK.
	''' </summary>
	Private Sub OnBrowseButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _patternBrowseButton00.Click, _patternBrowseButton01.Click, _patternBrowseButton02.Click
		
		Dim fbd As FolderBrowserDialog
		Dim num As Integer
		Dim strNo As String
		
		strNo = CType(sender, System.Windows.Forms.Button).Name
		strNo = strNo.Substring("BtnFBp_参照0".Length, strNo.Length - "BtnFBp_参照0".Length)
		num = CInt(strNo)
		
		Dim strInitial As String
		
		strInitial = GetFolderBox(num).Text.Trim
		
		fbd = New FolderBrowserDialog
		
		fbd.Description = "フォルダを指定してください。"
		fbd.RootFolder = System.Environment.SpecialFolder.Desktop
		fbd.SelectedPath = strInitial
		fbd.ShowNewFolderButton = True
		
		If fbd.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
			GetFolderBox(num).Text = fbd.SelectedPath
		End If
		
	End Sub
	
	''' <summary>
	''' Only the first path of a multi-item drop is kept. Dropped files are accepted as well as
	''' folders.
	''' </summary>
	Private Sub OnFolderTextDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _patternFolderTextBox00.DragDrop, _patternFolderTextBox01.DragDrop, _patternFolderTextBox02.DragDrop
		
		Dim obj As TextBox
		
		obj = CType(sender, TextBox)
		
		obj.Text = CStr(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop)(0))
	End Sub
	
	''' <summary>
	''' Without setting Copy here, the DragDrop event would not fire for the text box.
	''' </summary>
	Private Sub OnFolderTextDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _patternFolderTextBox00.DragEnter, _patternFolderTextBox01.DragEnter, _patternFolderTextBox02.DragEnter
		
		If (e.Data.GetDataPresent(DataFormats.FileDrop) = True) Then
			e.Effect = DragDropEffects.Copy
		End If
	End Sub
	
	''' <summary>
	''' Takes the first dropped file and accepts it only if its extension is .bat, compared without
	''' regard to case. "RUN.BAT" is accepted, while "run.cmd" shows an error and leaves the box
	''' unchanged.
	''' </summary>
	Private Sub OnBatFileDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _patternBatFileTextBox00.DragDrop, _patternBatFileTextBox01.DragDrop, _patternBatFileTextBox02.DragDrop
		
		Dim obj As TextBox
		Dim strExt As String
		Dim strFile As String
		
		obj = CType(sender, TextBox)
		strFile = ""
		
		strFile = CStr(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop)(0))
		strExt = Path.GetExtension(strFile)
		
		If strExt.Trim.ToLower = ".bat" Then
			obj.Text = strFile
		Else
			Call MessageBox.Show("ドロップされたファイルは、" & vbCrLf & "バッチファイルでありません。" & vbCrLf & vbCrLf & "File=" & strFile, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End If
	End Sub
	
	Private Sub OnBatFileDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _patternBatFileTextBox00.DragEnter, _patternBatFileTextBox01.DragEnter, _patternBatFileTextBox02.DragEnter
		
		If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
			e.Effect = DragDropEffects.Copy
		End If
	End Sub
	
	''' <summary>
	''' Fills the icon masks and the three folder rows from the settings. An empty include mask is
	''' shown as "*.*", and the stored count and size are formatted with thousands separators.
	''' </summary>
	Private Sub LoadSettingsToForm()
		
		Dim i As Integer
		
		_iconExcMaskTextBox.Text = StartupModule.Ini.Settings.IconExcludeMask
		_iconMatchMaskTextBox.Text = StartupModule.Ini.Settings.IconMatchMask
		
		For i = 0 To 2
			
			GetFolderBox(i).Text = FolderSettings.FolderSlots(i).FolderPath
			GetExcludeMaskBox(i).Text = FolderSettings.FolderSlots(i).ExcludeMask
			GetMatchMaskBox(i).Text = FolderSettings.FolderSlots(i).IncludeMask
			If GetMatchMaskBox(i).Text.Trim = "" Then
				GetMatchMaskBox(i).Text = "*.*"
			End If
			GetBatFileBox(i).Text = FolderSettings.FolderSlots(i).BatchFile
			
			GetFileCountBox(i).Text = FolderSettings.FolderSlots(i).Number.ToString("#,0")
			
			GetSizeBox(i).Text = FolderSettings.FolderSlots(i).Size.ToString("#,0")
			
		Next i
		
	End Sub
	
	''' <summary>
	''' Writes the form back to the settings, reversing LoadSettingsToForm. Folder paths and masks
	''' are stored trimmed and in lower case, and empty include masks become "*.*".
	''' </summary>
	Private Sub SaveFormToSettings()
		
		Dim i As Integer
		
		StartupModule.Ini.Settings.IconExcludeMask = _iconExcMaskTextBox.Text.Trim
		StartupModule.Ini.Settings.IconMatchMask = _iconMatchMaskTextBox.Text.Trim
		If StartupModule.Ini.Settings.IconMatchMask = "" Then
			StartupModule.Ini.Settings.IconMatchMask = "*.*"
		End If
		_iconMatchMaskTextBox.Text = StartupModule.Ini.Settings.IconMatchMask
		
		For i = 0 To 2
			FolderSettings.FolderSlots(i).FolderPath = GetFolderBox(i).Text.Trim.ToLower
			FolderSettings.FolderSlots(i).ExcludeMask = GetExcludeMaskBox(i).Text.Trim.ToLower
			FolderSettings.FolderSlots(i).IncludeMask = GetMatchMaskBox(i).Text.Trim.ToLower
			If FolderSettings.FolderSlots(i).IncludeMask.Trim = "" Then
				FolderSettings.FolderSlots(i).IncludeMask = "*.*"
			End If
			
			' The batch file path is kept only when StartupModule.IsLicensed is true. Otherwise it
			' is stored empty.
			If StartupModule.IsLicensed Then
				FolderSettings.FolderSlots(i).BatchFile = GetBatFileBox(i).Text
			Else
				FolderSettings.FolderSlots(i).BatchFile = ""
			End If
			
			' The separators are stripped before Val, so "1,234" becomes 1234. Val stops at the
			' first character that is not numeric, and text with no number becomes 0. The size box
			' holds kilobytes after a scan, so that is the unit saved.
			FolderSettings.FolderSlots(i).Number = CLng(Val(_backupSettings.ReplaceText(GetFileCountBox(i).Text, ",", "")))
			FolderSettings.FolderSlots(i).Size = CLng(Val(_backupSettings.ReplaceText(GetSizeBox(i).Text, ",", "")))
		Next i
	End Sub
	
	''' <summary>
	''' The row helpers build a control name from a fixed prefix plus "0" and the row index, for
	''' example "TxtFBp_Folder01" for row 1. All of them search only the controls of the second tab
	''' page.
	''' </summary>
	Private Function GetFolderBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_Folder0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetExcludeMaskBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_ExcMask0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetMatchMaskBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_MatchMask0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetBatFileBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_BatFile0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetFileCountBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_number0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetSizeBox(ByVal ID As Integer) As TextBox
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_Size0" & ID.ToString), TextBox)
	End Function
	
	Private Function GetBrowseButton(ByVal ID As Integer) As Button
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_参照0" & ID.ToString), Button)
	End Function
	
	Private Function GetScanButton(ByVal ID As Integer) As Button
		Return CType(_mainTabControl.TabPages(1).Controls.Item("TxtFBp_調査0" & ID.ToString), Button)
	End Function
	
	Private Function GetBatFileLabel(ByVal ID As Integer) As Label
		Return CType(_mainTabControl.TabPages(1).Controls.Item("FBp_BatFile0" & ID.ToString), Label)
	End Function
	
	''' <summary>
	''' Replaces the file management records for the chosen storage with data from the server. The
	''' records under that storage's server key are deleted first, then the folder entries are
	''' synced back, and the elapsed time is reported.
	''' </summary>
	Private Sub OnRestoreFromWebClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _rebuildDav010TableButton.Click
		
		Dim ReStFolder As String
		Dim result As Integer
		Dim StartReStNo As Integer
		Dim SafeWah As Integer
		Dim msg As String
		Dim Wah As Integer
		Dim i As Integer
		Dim sps As String
		
		sps = _backupSettingComboBox.Text
		
		' The storage number in the combo text is 1-based. For example, "2" gives server index 1.
		i = CInt(Val(sps) - 1)
		msg = ""
		StartReStNo = 0
		
		result = MessageBox.Show("Web より、ファイル管理情報を戻しますか？" & vbCrLf & vbCrLf & "注）現在の管理情報は、削除されます。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
		
		' 6 is the value of DialogResult.Yes, so any other answer cancels.
		If result <> 6 Then
			Exit Sub
		End If
		
		ReStFolder = _pathBuilder.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(i).BasePath)
		
		StartReStNo = FileTransferModule.DeleteDavRecords(ReStFolder)
		
		' The mask clears the sign bit, so both tick readings are non-negative. The shown
		' difference is in milliseconds.
		Wah = System.Environment.TickCount And Integer.MaxValue
		
		msg = msg & "/" & StartupModule.Ini.Settings.Servers(i).RootFolder
		
		StartReStNo = FolderSyncService.SyncFolderEntry(i, AppGlobals.MainConnection, msg, _statusBaseLabel, _statusBarLabel, False)
		
		' A negative result from SyncFolderEntry ends the handler without the completion message.
		If StartReStNo < 0 Then
			Exit Sub
		End If
		
		SafeWah = System.Environment.TickCount And Integer.MaxValue
		
		Call MessageBox.Show("DAV010 戻し完了 時間=" & CStr(SafeWah - Wah), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		
	End Sub
	
	''' <summary>
	''' Both combo handlers use SelectedIndex directly as the 0-based server index to show that
	''' server's display name.
	''' </summary>
	Private Sub OnStorageSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _backupSettingComboBox.SelectedIndexChanged
		
		_backupSourceNameTextBox.Text = StartupModule.Ini.Settings.Servers(_backupSettingComboBox.SelectedIndex).DisplayName.Trim
	End Sub
	
	Private Sub OnTargetSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _backupVersionStorageComboBox.SelectedIndexChanged
		
		_backupVersionStorageTextBox.Text = StartupModule.Ini.Settings.Servers(_backupVersionStorageComboBox.SelectedIndex).DisplayName.Trim
	End Sub
	
	''' <summary>
	''' Deletes old history from one storage. A history is removed if it is beyond the chosen
	''' history count or if it was uploaded before the chosen date, and either condition alone is
	''' enough.
	''' </summary>
	Private Sub OnCleanHistoryClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cleanHistoryButton.Click
		
		Dim res As Integer
		Dim j As Integer
		Dim History As Integer
		Dim Storage As Integer
		Dim StorageName As String
		Dim elem As DateTime
		
		History = CInt(Val(_backupVersionComboBox.Text))
		
		elem = New DateTime
		
		j = 0
		
		Storage = CInt(Val(_backupSettingComboBox.Text) - 1)
		StorageName = StartupModule.Ini.Settings.Servers(Storage).DisplayName.Trim
		
		' If reading the date picker throws, a fixed early date is used, so in practice only the
		' history count limits the cleanup.
		Try
			elem = _backupVersionDatePicker.Value
		Catch Excep As Exception
			elem = DateTime.Parse("2001/01/01")
		End Try
		
		res = MessageBox.Show("ストレージの過去履歴を整理します。" & vbCrLf & vbCrLf & "ストレージ名  ：" & CStr(Storage + 1) & " " & StorageName & vbCrLf & "削除履歴： " & CStr(History) & "               注）これより古い履歴は削除" & vbCrLf & "削除日付： " & elem.ToString("yyyy/MM/dd") & " 注）これより古いアップ日付の履歴を削除。" & vbCrLf & vbCrLf & "注意）どちらかの条件が満たされた過去履歴は削除します。" & vbCrLf & vbCrLf & "実行しますか ？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		
		If res <> 6 Then
			Exit Sub
		End If
		
		j = FolderSyncService.SyncFolderByDate(Storage, AppGlobals.MainConnection, "/", History, elem, Nothing, _statusBarLabel)
		
		MessageBox.Show("終了しました。" & vbCrLf, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		
	End Sub
	
	''' <summary>
	''' Clears all records and then optimizes the database. Optimization runs only if the clear
	''' returned a positive value, and each step's failure has its own error message.
	''' </summary>
	Private Sub OnClearDatabaseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearAllTablesButton.Click
		
		Dim res As Integer
		Dim Success As Integer
		
		res = MessageBox.Show("データベースを全てクリアして、" & vbCrLf & "インストール時の状態にしますか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		
		If res <> 6 Then
			Exit Sub
		End If
		
		Success = FileTransferModule.DeleteDavRecords("")
		
		If Success > 0 Then
			Success = FileTransferModule.OptimizeDatabase()
			If Success > 0 Then
				MessageBox.Show("終了しました。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
			Else
				MessageBox.Show("最適化に失敗しました。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
			End If
		Else
			MessageBox.Show("クリアの失敗しました。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
		End If
		
	End Sub
	
	Private Sub OnClearUploadTableClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearUpdateTableButton.Click
		
		Dim mResult As Integer
		
		mResult = ClearUploadTable()
		
	End Sub
	
	''' <summary>
	''' Deletes every row of dav010 after a Yes answer. It returns 0 on No, or the ExecuteSql result
	''' otherwise, and the completion box appears only when that result is 1 or more.
	''' </summary>
	Private Function ClearUploadTable() As Integer
		Dim recordStore As OdbcRecordStore
		Dim s10 As OdbcRecordStore.FileRecord
		Dim result As Integer
		Dim mResult As Integer
		
		mResult = 0
		
		result = MessageBox.Show("アップロード 管理テーブルをクリアしますか？" & vbCrLf & vbCrLf & "注）インストール直後の初期状態に戻ります。" & vbCrLf & "注）サーバのデータ自体は、削除されません。" & vbCrLf & "    サーバにデータが残っていても、運用自体に問題は生じません。" & vbCrLf & "    余分なゴミが、サーバに残るのみです。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
		
		If result <> 6 Then
			Return 0
		End If
		
		recordStore = New OdbcRecordStore(AppGlobals.MainConnection)
		s10 = New OdbcRecordStore.FileRecord
		
		Dim sql As String = ""
		sql = ""
		sql = sql & "Delete from dav010 ; "
		
		mResult = recordStore.ExecuteSql(sql)
		' The store is disposed before the result is checked, so it is released on both the
		' success and the failure path.
		recordStore.Dispose(False)
		
		If mResult < 1 Then
			Return mResult
		End If
		
		MessageBox.Show("完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		
		Return mResult
	End Function
	
	Private Sub OnInfoDialogClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearReservationTableButton.Click
		
		Dim mResult As Integer
		
		mResult = ShowInfoDialog()
		
	End Sub
	
	''' <summary>
	''' Shows the reservation delete form modally on the log connection and disposes it afterward.
	''' It always returns 1.
	''' </summary>
	Private Function ShowInfoDialog() As Integer
		
		Dim deleteForm As ReservationDeleteForm
		deleteForm = New ReservationDeleteForm()
		deleteForm.Connection = AppGlobals.LogConnection
		deleteForm.ShowDialog()
		
		Call deleteForm.Dispose()
		Return 1
	End Function
	
	Private Sub OnClearReceiveLogClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearTransferTableButton.Click
		
		Dim mResult As Integer
		
		mResult = ClearReceiveLog()
		
	End Sub
	
	''' <summary>
	''' Works like ClearUploadTable but on the log connection, and deletes every row of dav012.
	''' </summary>
	Private Function ClearReceiveLog() As Integer
		Dim tableAccess As OdbcTableAccess
		Dim s12 As OdbcTableAccess.StoredRecord
		Dim result As Integer
		Dim mResult As Integer
		
		mResult = 0
		
		result = MessageBox.Show("症受信ログ テーブルをクリアしますか？" & vbCrLf, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
		
		If result <> 6 Then
			Return 0
		End If
		
		tableAccess = New OdbcTableAccess(AppGlobals.LogConnection)
		s12 = New OdbcTableAccess.StoredRecord
		
		Dim sql As String = ""
		sql = ""
		sql = sql & "Delete from dav012 ; "
		
		mResult = tableAccess.ExecuteSql(sql)
		tableAccess.DisposeResources(False)
		
		If mResult < 1 Then
			Return mResult
		End If
		
		MessageBox.Show("完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		
		Return mResult
	End Function
	
	Private Sub OnRestoreItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _organizeDav012Button.Click
		
		' The number of logs to keep is read from the combo text with Val, so text that is not
		' numeric gives 0.
		Dim intNumber As Integer = CInt(Val(_dav012OldComboBox.Text))
		Dim mResult As Integer
		
		mResult = TransferLogQueries.PurgeOldLogsInteractive(intNumber, _statusBarLabel)
		
	End Sub
	
	Private Sub OnRestoreFolderClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _restoreDav013Button.Click
		
		Dim result As Integer
		Dim reNum As Integer
		
		result = MessageBox.Show("フォルダ(dav013)を復元しますか？", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		
		If result <> 6 Then
			Exit Sub
		End If
		
		reNum = 0
		' RebuildFileIndex returns the number of items processed, or a negative value on failure.
		' This picks the success or failure message, and the status label is cleared either way.
		reNum = PathRegistry.RebuildFileIndex(_statusBarLabel)
		
		If reNum >= 0 Then
			Call MessageBox.Show("復元完了。" & vbCrLf & vbCrLf & "処理件数=" & CStr(reNum), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		Else
			Call MessageBox.Show("復元に、失敗しました。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End If
		
		_statusBarLabel.Text = ""
		
	End Sub
	
	Private Sub OnOptimizeClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optimizeAccessButton.Click
		
		Dim Success As Integer
		
		Success = FileTransferModule.OptimizeDatabase()
		If Success > 0 Then
			MessageBox.Show("完了", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
		Else
			MessageBox.Show("最適化に失敗しました。", "", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
		End If
	End Sub
	
	Private Sub OnBlankClick1(ByVal sender As Object, ByVal e As System.EventArgs)
		
	End Sub
	
	Private Sub OnShowPathClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _bNameButton.Click
		
		Call ConvertPathText()
		
	End Sub
	
	''' <summary>
	''' Decodes the source text into a path with a PathCipher keyed by the file password box, then
	''' turns forward slashes into backslashes for display, so "a/b/c" shows as "a\b\c".
	''' </summary>
	Private Sub ConvertPathText()
		
		Dim cipher As PathCipher
		Dim strPath As String
		Dim strSource As String
		
		strSource = _bNameSrcTextBox.Text.Trim
		strPath = ""
		_bNameDstTextBox.Text = ""
		
		cipher = New PathCipher(_hbFilePassWordTextBox.Text.Trim)
		strPath = cipher.DecodePath(strSource)
		strPath = strPath.Replace("/", "\")
		
		_bNameDstTextBox.Text = strPath
		
	End Sub
	
	''' <summary>
	''' Loads a storage's credentials into the decode panel. The show-password box is cleared first
	''' so all three fields start masked. The codec key is filled in only when that server has path
	''' encoding enabled; otherwise the key box is left empty.
	''' </summary>
	Private Sub LoadStorageCredentials(ByVal sender As Object, ByVal e As System.EventArgs) Handles _hbBNameComboBox.SelectedIndexChanged
		
		_hbDispPwCheckBox.Checked = False
		_hbBNameSourceNameTextBox.Text = StartupModule.Ini.Settings.Servers(_hbBNameComboBox.SelectedIndex).DisplayName.Trim
		_hbUserPassWdTextBox.PasswordChar = "*"c
		_hbCopPassWdTextBox.PasswordChar = "*"c
		_hbFilePassWordTextBox.PasswordChar = "*"c
		_hbBarcodeComboBox.SelectedIndex = StartupModule.Ini.Settings.ArchiveMode
		_hbUserPassWdTextBox.Text = StartupModule.Ini.Settings.UserPassword.Trim
		_hbCopPassWdTextBox.Text = StartupModule.Ini.Settings.CopPassword.Trim
		
		If StartupModule.Ini.Settings.Servers(_hbBNameComboBox.SelectedIndex).PathCodecEnabled Then
			_hbFilePassWordTextBox.Text = StartupModule.Ini.Settings.Servers(_hbBNameComboBox.SelectedIndex).CodecKey.Trim
		Else
			_hbFilePassWordTextBox.Text = ""
		End If
		
	End Sub
	
	Private Sub OnPasswordVisibilityToggle(ByVal sender As Object, ByVal e As System.EventArgs) Handles _hbDispPwCheckBox.CheckedChanged
		
		' Turning visibility on unmasks the fields but also empties them, so loaded values are
		' never shown in clear text; the user has to retype them.
		If _hbDispPwCheckBox.Checked Then
			_hbUserPassWdTextBox.PasswordChar = ControlChars.NullChar
			_hbCopPassWdTextBox.PasswordChar = ControlChars.NullChar
			_hbFilePassWordTextBox.PasswordChar = ControlChars.NullChar
			_hbUserPassWdTextBox.Text = ""
			_hbCopPassWdTextBox.Text = ""
			_hbFilePassWordTextBox.Text = ""
		Else
			_hbUserPassWdTextBox.PasswordChar = "*"c
			_hbCopPassWdTextBox.PasswordChar = "*"c
			_hbFilePassWordTextBox.PasswordChar = "*"c
		End If
	End Sub
	
	''' <summary>
	''' Both drop handlers take only the first dropped path. The matching DragEnter handlers allow
	''' the Copy effect so that the drop can happen.
	''' </summary>
	Private Sub OnDroppedPathChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _bNameSrcTextBox.DragDrop
		
		Dim obj As TextBox
		obj = CType(sender, TextBox)
		obj.Text = CStr(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop)(0))
	End Sub
	
	Private Sub OnDroppedPathDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _bNameSrcTextBox.DragEnter
		
		If (e.Data.GetDataPresent(DataFormats.FileDrop) = True) Then
			e.Effect = DragDropEffects.Copy
		End If
	End Sub
	
	Private Sub OnDroppedFileChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _hbFolderTextBox.DragDrop
		
		Dim obj As TextBox
		obj = CType(sender, TextBox)
		obj.Text = CStr(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop)(0))
	End Sub
	
	Private Sub OnDroppedFileDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles _hbFolderTextBox.DragEnter
		
		If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
			e.Effect = DragDropEffects.Copy
		End If
	End Sub
	
	''' <summary>
	''' Runs the full recovery pipeline on a downloaded folder in order: decode the folder names,
	''' decrypt file names if a key is given, list the split pieces, join them, and decode the
	''' joined files. It then removes the "_Work" folder and opens the "_解凍" output folder in
	''' Explorer.
	''' </summary>
	Private Sub OnDecryptClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _hbDecryptButton.Click
		
		Dim strUnpackFolder As String
		Dim decodedFiles() As String, joinedFiles() As String
		Dim chunks() As FileSplitter.FileChunk = New FileSplitter.FileChunk(-1) {}
		Dim strWorkFolder As String
		Dim splitter As FileSplitter
		Dim storageIndex As Integer = _hbBarcodeComboBox.SelectedIndex
		Dim strPassword As String, strCertificate As String, strFolder As String
		Dim strUserName As String = _hbUserPassWdTextBox.Text.Trim
		strPassword = _hbCopPassWdTextBox.Text.Trim
		strCertificate = _hbFilePassWordTextBox.Text.Trim
		strFolder = _hbFolderTextBox.Text.Trim
		Dim strTempFolder As String
		Dim joinMode As Integer
		Dim FileCount As Integer = 0
		
		_hbWorkStepLabel.Text = ""
		
		If strFolder = "" Then
			Call MessageBox.Show("フォルダが指定されていません。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Exit Sub
		End If
		
		splitter = New FileSplitter(storageIndex, strUserName, strPassword, strCertificate, _statusBarLabel)
		
		' An empty result means the folder could not be prepared, and every later step works
		' inside the returned work folder.
		strWorkFolder = splitter.DecodeFolderNames(strFolder)
		If strWorkFolder = "" Then
			Exit Sub
		End If
		
		' File-name decryption is skipped when the key box is empty. A count of 0 warns the user,
		' while a negative count exits without a message.
		If strCertificate <> "" Then
			_hbWorkStepLabel.Text = "ファイル名 復号化中。。"
			FileCount = splitter.DecryptFileNames(strWorkFolder)
			If FileCount < 1 Then
				If FileCount = 0 Then
					Call MessageBox.Show("復号化対象のファイルがありませんでした。", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				End If
				Exit Sub
			End If
		End If
		
		_hbWorkStepLabel.Text = "ファイル名 解析中。。"
		FileCount = splitter.ListSplitFiles(strWorkFolder, chunks)
		If FileCount < 1 Then
			Call MessageBox.Show("対象のファイルがありませんでした。【ファイル名の解析】", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Exit Sub
		End If
		
		_hbWorkStepLabel.Text = "ファイル 結合中。。"
		joinMode = 0
		joinedFiles = New String(-1) {}
		' joinMode starts at 0 and is passed with the chunk list. The joined file paths come back
		' in joinedFiles and feed DecodeFiles.
		FileCount = splitter.CollectJoinTargets(strWorkFolder, chunks, joinMode, joinedFiles)
		
		_hbWorkStepLabel.Text = "ファイル 復号化中。。"
		decodedFiles = New String(-1) {}
		FileCount = splitter.DecodeFiles(strWorkFolder, joinedFiles, decodedFiles)
		
		strTempFolder = _fileCollector.NormalizePath(strWorkFolder & "\_Work")
		' Failures while deleting the temporary folder are ignored, so a locked or missing "_Work"
		' folder does not stop the results from being shown.
		Try
			Directory.Delete(strTempFolder, True)
		Catch ex As Exception
		End Try
		
		strUnpackFolder = _fileCollector.NormalizePath(strWorkFolder & "\_解凍")
		' The path is wrapped in quotes so Explorer opens folders with spaces as one argument.
		Process.Start("EXPLORER.EXE", """" & strUnpackFolder & """")
		
		' The count shown is the one returned by DecodeFiles, the last step.
		_hbWorkStepLabel.Text = "作業完了 件数=" & CStr(FileCount)
		
	End Sub
	
	Private Sub OnOpenSettingsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _testButton.Click
		
		' Opens the default TestForm instance modally, so the main form is blocked until it
		' closes.
		My.Forms.TestForm.ShowDialog()
		
	End Sub
	
	Private Sub OnBlankClick2(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtMemo.TextChanged
		
	End Sub
	
End Class
