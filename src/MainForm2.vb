Imports System.Net.FtpWebRequest
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Non-visual components such as the timer and the tooltip are not children of any control, so
    ''' they never appear in a Controls collection.
    ''' </summary>
    Private _components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Every control field is WithEvents, so handler methods marked with Handles in the other part
    ''' of this partial class attach to whatever control the field holds. Assigning a different
    ''' control to a field moves those handlers to it, and setting the field to Nothing detaches
    ''' them.
    ''' </summary>
    Friend WithEvents _mainTabControl As System.Windows.Forms.TabControl
    ''' <summary>
    ''' Each TabPage field, these four and the later login, file-backup-pattern, maintenance and
    ''' user-password pages, is a separate page. A page is shown only while it sits in a
    ''' TabControl's TabPages collection, and its child controls hide along with it whenever another
    ''' tab is selected.
    ''' </summary>
    Friend WithEvents _tabPageConnection As System.Windows.Forms.TabPage
    Friend WithEvents _tabPageFolders As System.Windows.Forms.TabPage
    Friend WithEvents _tabPageEnvironment As System.Windows.Forms.TabPage
    Friend WithEvents _tabPageAccessDb As System.Windows.Forms.TabPage
    ''' <summary>
    ''' A Label only displays text. Setting its Text from a thread other than the UI thread raises
    ''' InvalidOperationException whenever Control.CheckForIllegalCrossThreadCalls is True, which is
    ''' the default under the debugger. Status text written from worker code has to be marshalled
    ''' back to the UI thread with Invoke or BeginInvoke.
    ''' </summary>
    Friend WithEvents _statusBarLabel As System.Windows.Forms.Label
    Friend WithEvents _registerWebSettingsButton As System.Windows.Forms.Button
    Friend WithEvents _ftpListButton As System.Windows.Forms.Button
    Friend WithEvents _titleLabel As System.Windows.Forms.Label
    Friend WithEvents _urlLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A TextBox's Text returns an empty string, not Nothing, when the box is blank. Assigning
    ''' Nothing to Text also reads back as an empty string, so a missing URL reaches any caller as
    ''' empty text.
    ''' </summary>
    Friend WithEvents _urlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _basicPasswordLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A TextBox hides its characters only when UseSystemPasswordChar is True or PasswordChar is
    ''' set. Either way, Text still returns the characters as typed. The same holds for every
    ''' password box in this class, including the proxy, SQL, Access and hb password boxes.
    ''' </summary>
    Friend WithEvents _basicPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _basicIdLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The ID and password boxes pair by name stem: _basicIdTextBox goes with
    ''' _basicPasswordTextBox. The proxy pair and each numbered SQL row follow the same pattern, so
    ''' renaming one half of a pair means renaming the other.
    ''' </summary>
    Friend WithEvents _basicIdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _loginTestButton As System.Windows.Forms.Button
    Friend WithEvents _workFolderLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The folder boxes hold path text only. A TextBox does nothing to check that a folder exists,
    ''' so these boxes can hold relative paths, missing folders or empty text.
    ''' </summary>
    Friend WithEvents _workFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _logFolderLabel As System.Windows.Forms.Label
    Friend WithEvents _logFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _outFolderLabel As System.Windows.Forms.Label
    Friend WithEvents _outFolderTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Each open button matches a folder box by its stem: work, log and out here, and in with
    ''' _openInFolderButton further down. Keep that pairing when adding another folder row.
    ''' </summary>
    Friend WithEvents _openWorkFolderButton As System.Windows.Forms.Button
    Friend WithEvents _openLogFolderButton As System.Windows.Forms.Button
    Friend WithEvents _openOutFolderButton As System.Windows.Forms.Button
    Friend WithEvents _installPathLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The created date and the version are shown as plain text. A value read back from these boxes
    ''' is a string in whatever format was written in, not a DateTime or a Version.
    ''' </summary>
    Friend WithEvents _exeCreatedDateLabel As System.Windows.Forms.Label
    Friend WithEvents _exeVersionLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The install path, executable name and INI file boxes hold separate strings. Changing one box
    ''' does not update the others, so a path shown here and a file name shown beside it can
    ''' disagree if only one is set.
    ''' </summary>
    Friend WithEvents _installPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _exeCreatedDateTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _exeVersionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _exeNameLabel As System.Windows.Forms.Label
    Friend WithEvents _exeNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _iniFileLabel As System.Windows.Forms.Label
    Friend WithEvents _iniFileTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The user name, network and domain boxes are independent text fields. Domain and user name
    ''' are not joined anywhere in these declarations.
    ''' </summary>
    Friend WithEvents _userNameLabel As System.Windows.Forms.Label
    Friend WithEvents _networkLabel As System.Windows.Forms.Label
    Friend WithEvents _userDomainLabel As System.Windows.Forms.Label
    Friend WithEvents _userNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _networkTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _userDomainTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The memory figures exist here only as text. Byte counts above Integer.MaxValue (2147483647),
    ''' which is any amount over about 2 GB, need a Long or ULong once parsed. An Integer overflows
    ''' on them.
    ''' </summary>
    Friend WithEvents _availableVirtualMemoryLabel As System.Windows.Forms.Label
    Friend WithEvents _availableVirtualMemoryTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _availablePhysicalMemoryLabel As System.Windows.Forms.Label
    Friend WithEvents _availablePhysicalMemoryTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _placeholderLabel As System.Windows.Forms.Label
    Friend WithEvents _totalVirtualMemoryTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _totalPhysicalMemoryLabel As System.Windows.Forms.Label
    Friend WithEvents _totalPhysicalMemoryTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _osFullNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _osFullNameLabel As System.Windows.Forms.Label
    Friend WithEvents _osPlatformTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _osVersionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _osVersionLabel As System.Windows.Forms.Label
    Friend WithEvents _computerNameTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The machine and build framework boxes are separate fields. Filling one leaves the other
    ''' unchanged, so two different framework strings can appear side by side.
    ''' </summary>
    Friend WithEvents _machineFrameworkLabel As System.Windows.Forms.Label
    Friend WithEvents _machineFrameworkTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _buildFrameworkLabel As System.Windows.Forms.Label
    Friend WithEvents _buildFrameworkTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread. Its handler may therefore update
    ''' controls directly, but any slow work in it freezes the window for as long as it runs.
    ''' </summary>
    Friend WithEvents _refreshTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' The Access settings come in three numbered rows. The suffix 1 to 3 ties each file box to the
    ''' password box and labels of the same row, so a change to one row's controls has to be matched
    ''' in the other two.
    ''' </summary>
    Friend WithEvents _accessPasswordLabel3 As System.Windows.Forms.Label
    Friend WithEvents _accessPasswordTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _accessFileLabel3 As System.Windows.Forms.Label
    Friend WithEvents _accessMdbTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _accessPasswordLabel2 As System.Windows.Forms.Label
    Friend WithEvents _accessPasswordTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents _accessFileLabel2 As System.Windows.Forms.Label
    Friend WithEvents _accessMdbTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents _accessPasswordLabel1 As System.Windows.Forms.Label
    Friend WithEvents _accessPasswordTextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents _accessFileLabel1 As System.Windows.Forms.Label
    ''' <summary>
    ''' The row-1 Access controls are declared last of the three rows. Field order says nothing
    ''' about row order, so find a row's controls by suffix, not by position in this list.
    ''' </summary>
    Friend WithEvents _accessMdbTextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents _accessTitleLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' One register button serves all three Access rows, unlike the database batch rows below,
    ''' which each have their own set-password button.
    ''' </summary>
    Friend WithEvents _registerDbFileButton As System.Windows.Forms.Button
    ''' <summary>
    ''' The database batch rows use the same numbering. File, batch, ID and password boxes, their
    ''' labels and the set-password button of one row all share the suffix 1, 2 or 3.
    ''' </summary>
    Friend WithEvents _dbFileLabel1 As System.Windows.Forms.Label
    ''' <summary>
    ''' Each database row pairs a backup-file box with a batch-file box of the same suffix. The
    ''' row's ID and password boxes and its set-password button are declared much later, under the
    ''' same suffix.
    ''' </summary>
    Friend WithEvents _sqlBackupFileTextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents _dbBatLabel1 As System.Windows.Forms.Label
    Friend WithEvents _sqlBatFileTextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents _dbTitleLabel As System.Windows.Forms.Label
    Friend WithEvents _dbFileLabel3 As System.Windows.Forms.Label
    Friend WithEvents _sqlBackupFileTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _dbBatLabel3 As System.Windows.Forms.Label
    Friend WithEvents _sqlBatFileTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _dbFileLabel2 As System.Windows.Forms.Label
    Friend WithEvents _sqlBackupFileTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents _dbBatLabel2 As System.Windows.Forms.Label
    Friend WithEvents _sqlBatFileTextBox2 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' A Button raises Click on the UI thread. As with the timer's Tick, long work inside any Click
    ''' handler on this form blocks redraws and input until it returns.
    ''' </summary>
    Friend WithEvents _exitButton As System.Windows.Forms.Button
    ''' <summary>
    ''' The login-password and screen-password buttons are separate controls. Each raises only its
    ''' own Click, so a Handles clause on one does not cover the other.
    ''' </summary>
    Friend WithEvents _loginPasswordButton As System.Windows.Forms.Button
    Friend WithEvents _printScreenButton As System.Windows.Forms.Button
    Friend WithEvents _tabPageLogin As System.Windows.Forms.TabPage
    Friend WithEvents _sysPasswordHintLabel As System.Windows.Forms.Label
    Friend WithEvents _sysPasswordLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The system password box is an ordinary TextBox. Its length is not limited by
    ''' MinPasswordLength or MaxPasswordLength unless MaxLength is set or code checks it. Those
    ''' constants do not apply themselves to any control.
    ''' </summary>
    Friend WithEvents _sysPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _sysPasswordNoteLabel As System.Windows.Forms.Label
    Friend WithEvents _screenPasswordButton As System.Windows.Forms.Button
    Friend WithEvents _screenLockLabel As System.Windows.Forms.Label
    Friend WithEvents _workFolderCleanLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A check box's Checked value is a plain Boolean. Unless ThreeState is turned on, it has no
    ''' third, undecided state.
    ''' </summary>
    Friend WithEvents _deleteWorkFolderCheckBox As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The numbered option labels use suffixes that jump around (90, 61, 33, 17, 14 and so on) and
    ''' follow no order in this list. The suffix only tells fields apart. It gives no position on
    ''' the form.
    ''' </summary>
    Friend WithEvents _optionLabel90 As System.Windows.Forms.Label
    ''' <summary>
    ''' Saving system settings has its own button, separate from the web and local register buttons.
    ''' Each raises only its own Click.
    ''' </summary>
    Friend WithEvents _saveSystemSettingsButton As System.Windows.Forms.Button
    Friend WithEvents _openInFolderButton As System.Windows.Forms.Button
    Friend WithEvents _inFolderLabel As System.Windows.Forms.Label
    Friend WithEvents _inFolderTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The free-soft label and box pair by stem, like the other label and box pairs in this class.
    ''' </summary>
    Friend WithEvents _freeSoftLabel As System.Windows.Forms.Label
    Friend WithEvents _freeSoftTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' This page holds the three file-pattern rows. Their controls are grouped below by suffix 00,
    ''' 01 and 02, not by kind.
    ''' </summary>
    Friend WithEvents _tabPageFileBackupPatterns As System.Windows.Forms.TabPage
    ''' <summary>
    ''' The file-pattern rows use the suffixes 00, 01 and 02. Each row's folder, match mask, exclude
    ''' mask, size, number and batch file boxes and its browse and investigate buttons share one
    ''' suffix, so the three rows have to be kept in step.
    ''' </summary>
    Friend WithEvents _patternInvestigateButton00 As System.Windows.Forms.Button
    Friend WithEvents _patternBrowseButton00 As System.Windows.Forms.Button
    ''' <summary>
    ''' The size and number boxes are text, like the timeout boxes. The unit shown by
    ''' _patternSizeUnitLabel00 lives in a separate Label, so any unit has to be applied by whatever
    ''' reads the digits.
    ''' </summary>
    Friend WithEvents _patternSizeTextBox00 As System.Windows.Forms.TextBox
    Friend WithEvents _patternSizeUnitLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberTextBox00 As System.Windows.Forms.TextBox
    Friend WithEvents _patternNoteLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternMatchMaskLabel00 As System.Windows.Forms.Label
    ''' <summary>
    ''' The match and exclude masks sit in separate boxes, so one row can carry both, only one, or
    ''' neither as empty text.
    ''' </summary>
    Friend WithEvents _patternMatchMaskTextBox00 As System.Windows.Forms.TextBox
    Friend WithEvents _patternExcMaskLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternExcMaskTextBox00 As System.Windows.Forms.TextBox
    Friend WithEvents _patternFolderLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternFolderTextBox00 As System.Windows.Forms.TextBox
    Friend WithEvents _patternBatFileLabel00 As System.Windows.Forms.Label
    Friend WithEvents _patternBatFileTextBox00 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' One register button covers all three pattern rows.
    ''' </summary>
    Friend WithEvents _registerPatternButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Row 02 is declared before row 01. Search by suffix when changing a row, because adjacent
    ''' declarations may belong to different rows.
    ''' </summary>
    Friend WithEvents _patternBatFileLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternBatFileTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternInvestigateButton02 As System.Windows.Forms.Button
    Friend WithEvents _patternBrowseButton02 As System.Windows.Forms.Button
    Friend WithEvents _patternSizeTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternSizeUnitLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternMatchMaskLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternMatchMaskTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternExcMaskLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternExcMaskTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternFolderLabel02 As System.Windows.Forms.Label
    Friend WithEvents _patternFolderTextBox02 As System.Windows.Forms.TextBox
    Friend WithEvents _patternBatFileLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternBatFileTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _patternInvestigateButton01 As System.Windows.Forms.Button
    Friend WithEvents _patternBrowseButton01 As System.Windows.Forms.Button
    Friend WithEvents _patternSizeTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _patternSizeUnitLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternNumberTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _patternMatchMaskLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternMatchMaskTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _patternExcMaskLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternExcMaskTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _patternFolderLabel01 As System.Windows.Forms.Label
    Friend WithEvents _patternFolderTextBox01 As System.Windows.Forms.TextBox
    Friend WithEvents _baseFolderLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The base folder and the dav base folder are two separate text boxes. A value in one is not
    ''' copied into the other by anything in these declarations.
    ''' </summary>
    Friend WithEvents _baseFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _davBaseFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _sourceNameLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The source name box has a companion note label, _sourceNameNoteLabel.
    ''' _backupSourceNameTextBox and _hbBNameSourceNameTextBox further down are further separate
    ''' source-name boxes.
    ''' </summary>
    Friend WithEvents _sourceNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _sourceNameNoteLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A GroupBox passes Enabled and Visible down to its children, so disabling it greys out every
    ''' control inside. The check boxes sharing its stem, _webDetailCheckBox and later
    ''' _localDetailCheckBox, are separate controls, and a GroupBox does not link its state to any
    ''' check box by itself.
    ''' </summary>
    Friend WithEvents _webDetailGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _timeoutLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The unit text sits in its own Label, so the timeout box holds only the number and the unit
    ''' is not part of Text.
    ''' </summary>
    Friend WithEvents _timeoutUnitLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' Timeout, wait and retry values live in these boxes as text only. A number exists only after
    ''' parsing, and an empty box or one containing letters does not parse as an integer.
    ''' </summary>
    Friend WithEvents _timeoutTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _errorSleepLabel As System.Windows.Forms.Label
    Friend WithEvents _errorSleepUnitLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' For example, Integer.TryParse("5", n) returns True with n = 5. Integer.TryParse("5s", n)
    ''' returns False and sets n to 0, so a failed parse looks like zero unless the return value is
    ''' checked.
    ''' </summary>
    Friend WithEvents _errorSleepTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _errorTryMaxLabel As System.Windows.Forms.Label
    Friend WithEvents _errorTryMaxUnitLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The retry maximum has the same label, unit label and box layout as the timeout and error
    ''' sleep rows.
    ''' </summary>
    Friend WithEvents _errorTryMaxTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _webDetailLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The upload size limit is entered as text as well, so the same parsing rule applies: an empty
    ''' box is not a size.
    ''' </summary>
    Friend WithEvents _uploadMaxSizeLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' Integer.Parse("") throws FormatException. A size such as 3000000000 parses as a Long but
    ''' throws OverflowException as an Integer, because it is above 2147483647.
    ''' </summary>
    Friend WithEvents _uploadMaxSizeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _webDetailCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _iconMatchMaskLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The icon match and exclude masks mirror the per-row pattern masks but have no suffix. There
    ''' is one pair for the whole form.
    ''' </summary>
    Friend WithEvents _iconMatchMaskTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _iconExcMaskLabel As System.Windows.Forms.Label
    Friend WithEvents _iconExcMaskTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' One ToolTip component serves every control on the form. Each control's tip text is kept on
    ''' this component, keyed by control.
    ''' </summary>
    Friend WithEvents _toolTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' The maintenance tab groups the table-clearing and optimize buttons. Clearing the
    ''' reservation, update, transfer, management and all-tables data are separate buttons, each
    ''' raising only its own Click.
    ''' </summary>
    Friend WithEvents _tabPageMaintenance As System.Windows.Forms.TabPage
    Friend WithEvents _maintenanceGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _clearReservationTableButton As System.Windows.Forms.Button
    Friend WithEvents _clearUpdateTableButton As System.Windows.Forms.Button
    Friend WithEvents _optimizeAccessButton As System.Windows.Forms.Button
    ''' <summary>
    ''' A combo box reports SelectedIndex -1 when nothing is selected. When its drop-down style
    ''' allows typing, Text can hold input that is not among its Items.
    ''' </summary>
    Friend WithEvents _settingNumberComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _tabPageUserPassword As System.Windows.Forms.TabPage
    Friend WithEvents _userPassWdButton As System.Windows.Forms.Button
    Friend WithEvents _userPassWdLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The user password box is a plain TextBox. It shares the stem UserPassWd with
    ''' _userPassWdButton and with the UserPassWdKey constant at the end of the class.
    ''' </summary>
    Friend WithEvents _userPassWdTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Like _webDetailGroupBox, this group box passes Enabled and Visible to its children.
    ''' _localDetailCheckBox is a separate control.
    ''' </summary>
    Friend WithEvents _localDetailGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _extractToolLabel As System.Windows.Forms.Label
    Friend WithEvents _passwordStrengthLabel As System.Windows.Forms.Label
    Friend WithEvents _encryptionStrengthLabel As System.Windows.Forms.Label
    Friend WithEvents _proxyLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The proxy setting is chosen from a combo box, so SelectedIndex can be -1. The proxy URL, ID,
    ''' password and bypass values below are free text.
    ''' </summary>
    Friend WithEvents _proxyComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _proxyPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents _proxyPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _proxyIdLabel As System.Windows.Forms.Label
    Friend WithEvents _proxyIdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _proxyBypassLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The bypass list is a single text value, and a TextBox does not split it into host names.
    ''' </summary>
    Friend WithEvents _proxyBypassTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _proxyUrlLabel As System.Windows.Forms.Label
    Friend WithEvents _proxyUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _weightTimeLabel As System.Windows.Forms.Label
    Friend WithEvents _weightTimeUnitLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The weight time is text with a unit label beside it, parsed like the timeout box before any
    ''' numeric use.
    ''' </summary>
    Friend WithEvents _weightTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _ftpSysLogLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The FTP system log and process display options are plain Boolean check boxes, each with its
    ''' own label.
    ''' </summary>
    Friend WithEvents _ftpSysLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel61 As System.Windows.Forms.Label
    Friend WithEvents _processDisplayLabel As System.Windows.Forms.Label
    Friend WithEvents _processDisplayCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel33 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel17 As System.Windows.Forms.Label
    ''' <summary>
    ''' Local settings have their own register button, separate from _registerWebSettingsButton.
    ''' </summary>
    Friend WithEvents _registerLocalSettingsButton As System.Windows.Forms.Button
    Friend WithEvents _localDetailCheckBox As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The compress-barcode combo box and _compressBarcodeTextBox share a stem but are separate
    ''' controls. Choosing an item does not change the text box by itself.
    ''' </summary>
    Friend WithEvents _compressBarcodeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _compressBarcodeLabel As System.Windows.Forms.Label
    Friend WithEvents _optionLabel14 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel42 As System.Windows.Forms.Label
    Friend WithEvents _dbDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents _optionLabel53 As System.Windows.Forms.Label
    Friend WithEvents _compressBarcodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _testButton As System.Windows.Forms.Button
    Friend WithEvents _fileCutSizeLabel As System.Windows.Forms.Label
    Friend WithEvents _fileCutSizeUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _urlFileCutSizeMLabel As System.Windows.Forms.Label
    Friend WithEvents _urlFileCutSizeTLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' One cut-size text box is flanked by two labels, _urlFileCutSizeMLabel and
    ''' _urlFileCutSizeTLabel. Only the box holds a value.
    ''' </summary>
    Friend WithEvents _urlFileCutSizeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _bkUpNumberLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The number of backups is picked from a combo box, so the same -1 rule applies when nothing
    ''' is selected.
    ''' </summary>
    Friend WithEvents _urlBkUpNumberComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _clearTransferTableButton As System.Windows.Forms.Button
    Friend WithEvents _openTemplateBatchFolderButton As System.Windows.Forms.Button
    Friend WithEvents _optionLabel50 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel18 As System.Windows.Forms.Label
    ''' <summary>
    ''' The sync, download-overwrite and later copy-end-message check boxes each hold one Boolean. A
    ''' check box does not affect any other control.
    ''' </summary>
    Friend WithEvents _syncCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _downloadOverwriteLabel As System.Windows.Forms.Label
    Friend WithEvents _downloadOverwriteCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _downloadDstLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The download destination is a combo box, so its selection can be -1 or its Text can be
    ''' typed, depending on DropDownStyle.
    ''' </summary>
    Friend WithEvents _downloadDstComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _rebuildDav010TableButton As System.Windows.Forms.Button
    Friend WithEvents _optionLabel77 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel76 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel75 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel74 As System.Windows.Forms.Label
    Friend WithEvents _fontSizeLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A combo box holds the font size as text, but a Font takes a Single. For example, "9"
    ''' converts to 9.0F, while a size of 0 or less makes the Font constructor throw
    ''' ArgumentException.
    ''' </summary>
    Friend WithEvents _fontSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _dbPasswordLabel3 As System.Windows.Forms.Label
    Friend WithEvents _dbIdLabel3 As System.Windows.Forms.Label
    ''' <summary>
    ''' Each numbered SQL row has its own set-password button, ID box and password box under the
    ''' same suffix as the backup and batch boxes declared above.
    ''' </summary>
    Friend WithEvents _setDbPasswordButton3 As System.Windows.Forms.Button
    Friend WithEvents _sqlPasswordTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _sqlIdTextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents _dbPasswordLabel2 As System.Windows.Forms.Label
    Friend WithEvents _dbIdLabel2 As System.Windows.Forms.Label
    Friend WithEvents _setDbPasswordButton2 As System.Windows.Forms.Button
    Friend WithEvents _sqlPasswordTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents _sqlIdTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents _dbPasswordLabel1 As System.Windows.Forms.Label
    Friend WithEvents _dbIdLabel1 As System.Windows.Forms.Label
    Friend WithEvents _setDbPasswordButton1 As System.Windows.Forms.Button
    Friend WithEvents _sqlPasswordTextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents _sqlIdTextBox1 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The backup-setting combo box and _backupSourceNameTextBox sit together. The combo's index
    ''' and the box's text are held apart.
    ''' </summary>
    Friend WithEvents _backupSettingComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _backupSourceNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _backupSourceNameLabel As System.Windows.Forms.Label
    Friend WithEvents _fileBarcodeCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _fileBarcodeLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The file password has its own set button. The copy password (_setCopyPassWdButton) and the
    ''' hb file password are further separate boxes.
    ''' </summary>
    Friend WithEvents _setFilePassWordButton As System.Windows.Forms.Button
    Friend WithEvents _filePassWordLabel As System.Windows.Forms.Label
    Friend WithEvents _filePassWordTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The migration-file button and its label are separate controls. A drop target on the form
    ''' accepts dropped files only when AllowDrop is True on that control.
    ''' </summary>
    Friend WithEvents _createSettingsMigrationFileButton As System.Windows.Forms.Button
    Friend WithEvents _migrationFileLabel As System.Windows.Forms.Label
    Friend WithEvents _fileShareCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _fileShareLabel As System.Windows.Forms.Label
    Friend WithEvents _systemTitleTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _systemTitleLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The backup-version storage, version and date controls work as a set: two combo boxes, a text
    ''' box, three caption labels and _backupVersionDatePicker further down.
    ''' </summary>
    Friend WithEvents _backupVersionStorageComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _backupVersionStorageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _cleanHistoryButton As System.Windows.Forms.Button
    Friend WithEvents _backupVersionStorageLabel As System.Windows.Forms.Label
    Friend WithEvents _backupVersionLabel As System.Windows.Forms.Label
    Friend WithEvents _backupVersionCountLabel As System.Windows.Forms.Label
    Friend WithEvents _backupVersionNameLabel As System.Windows.Forms.Label
    Friend WithEvents _backupVersionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _backupVersionDateLabel As System.Windows.Forms.Label
    Friend WithEvents _dotNetZipLabel As System.Windows.Forms.Label
    Friend WithEvents _optionLabel109 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel108 As System.Windows.Forms.Label
    ''' <summary>
    ''' The dotNetZip text box, its two option labels, the message label and
    ''' _showDotNetZipSiteButton share one stem and are separate controls.
    ''' </summary>
    Friend WithEvents _dotNetZipTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel111 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel112 As System.Windows.Forms.Label
    Friend WithEvents _setCopyPassWdButton As System.Windows.Forms.Button
    Friend WithEvents _copyPassWdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _showDotNetZipSiteButton As System.Windows.Forms.Button
    Friend WithEvents _dotNetZipMessageLabel As System.Windows.Forms.Label
    Friend WithEvents _printSettingsSheetButton As System.Windows.Forms.Button
    Friend WithEvents _makeUpdateFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel115 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel114 As System.Windows.Forms.Label
    Friend WithEvents _bNameDstTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The source and destination B-name boxes sit with _hbBNameComboBox, _hbBNameSourceNameTextBox
    ''' and _bNameButton. Each is a separate control with its own text or index.
    ''' </summary>
    Friend WithEvents _bNameSrcTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _bNameLabel As System.Windows.Forms.Label
    Friend WithEvents _hbBNameComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _hbBNameSourceNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _bNameButton As System.Windows.Forms.Button
    Friend WithEvents _clearWebSettingsButton As System.Windows.Forms.Button
    Friend WithEvents _optionLabel82 As System.Windows.Forms.Label
    ''' <summary>
    ''' The make-folder box supplies a name as text, and _createFolderButton and _deleteFolderButton
    ''' are declared next to it. An empty box gives an empty string, not Nothing.
    ''' </summary>
    Friend WithEvents _makeFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _clearManagementTableButton As System.Windows.Forms.Button
    Friend WithEvents _deleteFolderButton As System.Windows.Forms.Button
    Friend WithEvents _createFolderButton As System.Windows.Forms.Button
    Friend WithEvents _optionLabel67 As System.Windows.Forms.Label
    Friend WithEvents _copyEndMessageCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _proxyTestButton As System.Windows.Forms.Button
    ''' <summary>
    ''' A DateTimePicker always holds a date in Value and can't be empty. The date must stay between
    ''' MinDate and MaxDate, or setting Value throws.
    ''' </summary>
    Friend WithEvents _backupVersionDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents _optionLabel68 As System.Windows.Forms.Label
    ''' <summary>
    ''' The dav012 old-entry combo box sits with _organizeDav012Button. A combo box can report -1
    ''' when nothing is picked.
    ''' </summary>
    Friend WithEvents _dav012OldComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _organizeDav012Button As System.Windows.Forms.Button
    Friend WithEvents _optionLabel84 As System.Windows.Forms.Label
    ''' <summary>
    ''' The open-password check box holds one Boolean. Checking it does not change any text box's
    ''' PasswordChar by itself.
    ''' </summary>
    Friend WithEvents _openPasswordCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel116 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel117 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel121 As System.Windows.Forms.Label
    Friend WithEvents _hbFilePassWordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel120 As System.Windows.Forms.Label
    ''' <summary>
    ''' The three hb password boxes (user, copy and file), _hbBarcodeComboBox, _hbFolderTextBox and
    ''' _hbDecryptButton form one group of separate controls. _hbWorkStepLabel is a label among
    ''' them.
    ''' </summary>
    Friend WithEvents _hbCopPassWdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel119 As System.Windows.Forms.Label
    Friend WithEvents _hbUserPassWdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _hbBarcodeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _optionLabel118 As System.Windows.Forms.Label
    Friend WithEvents _hbDecryptButton As System.Windows.Forms.Button
    Friend WithEvents _optionLabel69 As System.Windows.Forms.Label
    Friend WithEvents _hbFolderTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Toggling a check box does not by itself reveal or hide the hb password boxes. Their masking
    ''' depends only on each box's own PasswordChar or UseSystemPasswordChar.
    ''' </summary>
    Friend WithEvents _hbDispPwCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel70 As System.Windows.Forms.Label
    Friend WithEvents _hbWorkStepLabel As System.Windows.Forms.Label
    Friend WithEvents _optionLabel73 As System.Windows.Forms.Label
    ''' <summary>
    ''' The no-compress extension list is a single text value next to _noCompressionCheckBox. The
    ''' TextBox does not split or validate the list.
    ''' </summary>
    Friend WithEvents _noCompressExtensionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel72 As System.Windows.Forms.Label
    Friend WithEvents _noCompressionCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _optionLabel71 As System.Windows.Forms.Label
    ''' <summary>
    ''' _statusBaseLabel is a separate Label from _statusBarLabel. Text written to one does not
    ''' appear in the other.
    ''' </summary>
    Friend WithEvents _statusBaseLabel As System.Windows.Forms.Label
    Friend WithEvents _fontMainFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel93 As System.Windows.Forms.Label
    ''' <summary>
    ''' Restoring dav013 and clearing all tables are separate buttons, each raising only its own
    ''' Click.
    ''' </summary>
    Friend WithEvents _restoreDav013Button As System.Windows.Forms.Button
    Friend WithEvents _clearAllTablesButton As System.Windows.Forms.Button
    Friend WithEvents _upScCheckComboBox As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' The rn header, bFxC and response sleep time boxes are further free-text fields. The response
    ''' sleep time is parsed like the other wait values before any numeric use.
    ''' </summary>
    Friend WithEvents _rnHeaderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel122 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel94 As System.Windows.Forms.Label
    Friend WithEvents _bFxCTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _optionLabel123 As System.Windows.Forms.Label
    Friend WithEvents _optionLabel124 As System.Windows.Forms.Label
    Friend WithEvents _responseSleepTimeTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' This field is Private and not WithEvents, so no Handles clause can attach to its events. It
    ''' holds Nothing until assigned, and any member access before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private _localSettings As WebDavClient
    ''' <summary>
    ''' Both length limits are Private Const, so their values are compiled into every use inside
    ''' this class. Read as an inclusive range, MinPasswordLength 13 and MaxPasswordLength 14 allow
    ''' exactly two lengths, 13 and 14 characters.
    ''' </summary>
    Private Const MaxPasswordLength As Integer = 14
    Private Const MinPasswordLength As Integer = 13
    ''' <summary>
    ''' Index 0 is the first entry of a list or combo box. A combo box with no items has no index 0,
    ''' and setting SelectedIndex to 0 on it throws an ArgumentOutOfRangeException.
    ''' </summary>
    Private Const DefaultIndex As Integer = 0
    ''' <summary>
    ''' As a Const, the hint text is fixed at compile time. Changing what the hint says means
    ''' editing this line and rebuilding.
    ''' </summary>
    Private Const DropHintText As String = "設定移行ファイルを、ここにドラッグドロップ"
    ''' <summary>
    ''' The string is 14 characters long, the same as MaxPasswordLength.
    ''' </summary>
    Private Const DefaultNumericKey As String = "12345678901234"
    ''' <summary>
    ''' Its four characters fall outside the 13 to 14 range of the length constants, so those limits
    ''' do not describe this value.
    ''' </summary>
    Private Const DefaultPin As String = "1234"
    ''' <summary>
    ''' A Private Const can be used only by code inside this class, which includes both parts of the
    ''' partial class.
    ''' </summary>
    Private Const StoredPhrase As String = "CHANGE_ME_STORED_PHRASE"
    ''' <summary>
    ''' The key text matches the UserPassWd stem of _userPassWdTextBox and _userPassWdButton.
    ''' </summary>
    Private Const UserPassWdKey As String = "UserPassWd"
    ''' <summary>
    ''' Being an Integer constant, it compares only with whole numbers. A dotted version string,
    ''' like one shown in _exeVersionTextBox, does not parse as an Integer.
    ''' </summary>
    Private Const MinimumVersion As Integer = 1
End Class
