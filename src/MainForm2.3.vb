Partial Public Class MainForm2
    Inherits Form

    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents UnitCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PrimaryNameBox As System.Windows.Forms.TextBox
    Friend WithEvents FirstActionButton As System.Windows.Forms.Button
    Friend WithEvents SecondActionButton As System.Windows.Forms.Button
    Friend WithEvents FirstInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FirstInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthActionButton As System.Windows.Forms.Button
    Friend WithEvents FifthActionButton As System.Windows.Forms.Button
    Friend WithEvents SecondInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SixthActionButton As System.Windows.Forms.Button
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents ThirdInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SeventhActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FifthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SixthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SeventhInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SecondInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents EighthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents NinthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdCombo As System.Windows.Forms.ComboBox
    Friend WithEvents TenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents EighthActionButton As System.Windows.Forms.Button
    Friend WithEvents EleventhInfoLabel As System.Windows.Forms.Label
    Friend WithEvents DropTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TwelfthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents ThirteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FifthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents FifteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents FourthFlagCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SixteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SeventeenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents SixthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents EighteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents NinthActionButton As System.Windows.Forms.Button
    Friend WithEvents TenthActionButton As System.Windows.Forms.Button
    Friend WithEvents FourthCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SeventhInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents NineteenthInfoLabel As System.Windows.Forms.Label
    Friend WithEvents TwentiethInfoLabel As System.Windows.Forms.Label
    Friend WithEvents EighthInfoBox As System.Windows.Forms.TextBox
    Friend WithEvents TwentyFirstInfoLabel As System.Windows.Forms.Label
    Friend WithEvents TwentySecondInfoLabel As System.Windows.Forms.Label
    Friend WithEvents NinthInfoBox As System.Windows.Forms.TextBox

    Private Sub LoadScreen(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' This is the inclusive upper bound of the split-count list: 0 to 9 gives ten choices when
        ' licensed, and 0 to 1 gives two otherwise.
        Dim li_Max_File_Size As Integer = 09
        Dim ld_action_start_time As DateTime
        Dim li_status As Integer = 0

        _backupSettings.SetupForm(Me)

        MainTabControl.TabIndex = 1
        Button026.Visible = False

        ' Everything is shown first. The unlicensed branch then hides its controls again.
        Call SetControlsVisible(True)

        If StartupModule.IsLicensed = True Then
            ComboBox033.Enabled = True
            TextBox031.Enabled = True
            CheckBox068.Enabled = True
            TextBox072.Enabled = True
            Button070.Enabled = True
            TextBox031.Visible = True
            Label030.Visible = True
            Label029.Visible = True
            li_Max_File_Size = 09

        Else
            Call SetControlsVisible(False)
            ComboBox033.Enabled = True
            TextBox031.Enabled = False
            ' Unlicensed use gets a fixed split size and an empty option, whatever the settings
            ' file holds.
            TextBox031.Text = (100000L).ToString()
            CheckBox068.Enabled = False
            TextBox072.Enabled = False
            CheckBox068.Checked = False
            TextBox072.Text = ""
            Button070.Enabled = False
            TextBox031.Visible = False
            Label030.Visible = False
            Label029.Visible = False
            li_Max_File_Size = 01
        End If

        ComboBox033.Items.Clear()
        ' The bound is inclusive, so li_Max_File_Size = 9 adds "0" through "9".
        For li_cnt As Integer = 0 To li_Max_File_Size Step 1
            ComboBox033.Items.Add(li_cnt.ToString)
        Next

        '-------------------------------------------------
        '環境設定【一般設定】 情報表示
        '-------------------------------------------------
        If StartupModule.Ini.Settings.Cls_Kankyou_Plus.Trim <> "" Then
            TextBoxThirtyEight.Text = "1234"
        Else
            TextBoxThirtyEight.Text = ""
        End If
        '「環境設定」を表示時のキー情報で更新
        _pendingText = StartupModule.Ini.Settings.Cls_Kankyou_Plus.Trim

        SecondFlagCheckBox.Checked = StartupModule.Ini.Settings.ShowSyouriJikan_Print

        TextBox077.Text = StartupModule.Ini.Settings.Kankyou_Jyugyo_Time
        '設定項目
        If StartupModule.Ini.Settings.Hozon_Name_Mode.Trim() = "1" Then
            CheckBoxOne.Checked = True
        Else
            CheckBoxOne.Checked = False
        End If
        FlagCheckBox.Checked = StartupModule.Ini.Settings.Backup_Flag

        CheckBox038.Checked = StartupModule.Ini.Settings.ThreadFlg
        CheckBox040.Checked = StartupModule.Ini.Settings.Kankyou_Harituke_Flag
        ' Kankyou_Harituke_Month is 1-based and the item list is 0-based, so month 1 selects index
        ' 0. A stored month of 0, or one beyond the item count, throws
        ' ArgumentOutOfRangeException.
        ComboBox042.Text = ComboBox042.Items.Item(StartupModule.Ini.Settings.Kankyou_Harituke_Month - 1).ToString
        ComboBox042.SelectedIndex = StartupModule.Ini.Settings.Kankyou_Harituke_Month - 1

        ComboBox049.Text = StartupModule.Ini.Settings.PDFPrintOK_Mode.ToString
        SixthInfoBox.Text = StartupModule.Ini.Settings.PrintAllOK_Mode.ToString


        ' Visibility set here is decided again by UpdateButtonVisibility further down. That call
        ' also requires a nonblank key and Setup_Mode "SetData", so the value left by that call is
        ' the one that counts.
        If StartupModule.LicenseState >= LicenseInfo.Trial Then
            Button073.Visible = True
        Else
            Button073.Visible = False
        End If
        '分割チェック状態
        CheckBox075.Checked = StartupModule.Ini.Settings.DocBunkatuOK_Mode

        TextBox091.Visible = True
        TextBox091.Text = "アップデートファイル、Ionic.Zip.dll(DotNetZip)、設定移行ファイル  を、ここにドラッグ・ドロップ"

        If AppGlobals.gbls_Use_Zip_Dll = False Then
            Label097.Visible = False
            Button096.Visible = False
        Else
            Label097.Visible = True
            Button096.Visible = True
            Label097.Text = "Zip圧縮には、DotNetZip を使用しています。"
        End If

        'コンボボックスのセット
        ComboBox01.Items.Clear()
        ComboBox065.Items.Clear()
        ComboBox079.Items.Clear()
        UnitCombo.Items.Clear()

        ' The shown numbers run from 1 to gi_juutou_max while SelectedIndex runs from 0. With
        ' gi_juutou_max = 3 the items are "1","2","3" at indexes 0 to 2.
        For li_cnt1 As Integer = 0 To AppGlobals.gi_juutou_max - 1 Step 1
            ComboBox01.Items.Add((li_cnt1 + 1).ToString)
            ComboBox065.Items.Add((li_cnt1 + 1).ToString)
            ComboBox079.Items.Add((li_cnt1 + 1).ToString)
            UnitCombo.Items.Add((li_cnt1 + 1).ToString)
        Next

        ' This needs gi_juutou_max of at least 1; an empty list makes index 0 throw.
        ComboBox01.SelectedIndex = 0
        ComboBox065.SelectedIndex = 0
        ComboBox079.SelectedIndex = 0

        TextBox066.Text = StartupModule.Ini.Settings.Kankyou_Juutou_Name(0).JyutyuName.Trim
        PrimaryNameBox.Text = StartupModule.Ini.Settings.Kankyou_Juutou_Name(0).JyutyuName.Trim

        ' This has to run after the license branch and after ComboBox033 is filled, because it
        ' loads entry 0 and then reapplies the unlicensed limits.
        Call LoadItemDetails(StartupModule.Ini, ComboBox01.SelectedIndex)

        '環境設定表示
        Call LoadExtraSettings(StartupModule.Ini)

        GroupBox01.Visible = False
        CheckBox01.Checked = False
        GroupBox03.Visible = False
        CheckBox018.Checked = False

        Call UpdateButtonVisibility()

        TextBoxThirtyOne.Text = StartupModule.Ini.Settings.HonKankei_P1
        TextBoxTwentyNine.Text = StartupModule.Ini.Settings.HonKankei_P2
        TextBoxTwentySeven.Text = StartupModule.Ini.Settings.HonKankei_P3
        TextBoxThirty.Text = StartupModule.Ini.Settings.HonKankei_P4
        TextBoxTwentyEight.Text = StartupModule.Ini.Settings.HonKankei_P5
        TextBoxTwentyFive.Text = StartupModule.Ini.Settings.HonKankei_P6
        TextBoxThirtyThree.Text = StartupModule.Ini.Settings.KankyouHozen_P7
        TextBoxThirtySeven.Text = StartupModule.Ini.Settings.Guidance_P8
        TextBoxThirtyFive.Text = StartupModule.Ini.Settings.ToRorensyou_P9
        TextBoxThirtyTwo.Text = StartupModule.Ini.Settings.Rent_P10
        TextBoxThirtySix.Text = StartupModule.Ini.Settings.ToRorensei_P11
        TextBoxThirtyFour.Text = StartupModule.Ini.Settings.EigyouIkou_P12

        TextBox064.Text = StartupModule.Ini.Settings.Toukyu1
        TextBox059.Text = StartupModule.Ini.Settings.Toukyu2
        TextBox054.Text = StartupModule.Ini.Settings.Toukyu3
        TextBox063.Text = StartupModule.Ini.Settings.Toukyu4
        TextBox058.Text = StartupModule.Ini.Settings.Toukyu5
        TextBox053.Text = StartupModule.Ini.Settings.Toukyu6


        TextBoxFour.Text = AppGlobals.gs_ShareFolder_Master
        TextBoxSix.Text = AppGlobals.gs_ShareFolder_Drill_Master
        TextBox01.Text = AppGlobals.gs_ShareFolder_Juutou_Name

        TextBoxFive.Text = AppGlobals.gs_ShareFolder_Setei_Master
        ' Modes 0 to 3 have a description, and any other value leaves the box empty.
        Select Case StartupModule.Ini.Settings.Supliment_ZIP_Mode
            Case 0 : TextBox025.Text = "なし"
            Case 1 : TextBox025.Text = "無限鍵暗号"
            Case 2 : TextBox025.Text = "圧縮・暗号化には、DotNetZip  256bitAES Zip64(4G越え) を使用"
            Case 3 : TextBox025.Text = "[ 無限鍵暗号 ]、[ DotNetZip 256bitAES Zip64(4G越え) ]  ２重暗号を使用"
            Case Else : TextBox025.Text = ""
        End Select

        EighthInfoBox.Text = ArchiveApi.GetVersionString()

        Dim li_ver As Version = My.Application.Info.Version

        Dim ld_updatetime As DateTime = System.IO.File.GetLastWriteTime( _
                            System.Windows.Forms.Application.ExecutablePath)

        Dim ls_path As String
        Dim ls_filename As String
        Dim ls_exe As String
        ls_path = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        ls_filename = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        ls_exe = System.IO.Path.GetExtension(Application.ExecutablePath)

        TextBoxTen.Text = ls_filename + ls_exe
        TextBoxNine.Text = li_ver.Major & ". " & li_ver.Minor & ". " & li_ver.Build & ". " & li_ver.Revision

        ' This is the executable's last write time in local time, formatted with the current
        ' culture.
        TextBoxEight.Text = ld_updatetime.ToString()
        TextBoxSeven.Text = System.Windows.Forms.Application.StartupPath

        TextBoxEleven.Text = AppGlobals.gs_ShareFolder_Drill_Pass

        'ユーザー名
        TextBoxTwelve.Text = System.Windows.Forms.SystemInformation.UserName
        'ユーザードメイン
        TextBoxFourteen.Text = System.Windows.Forms.SystemInformation.UserDomainName
        'コンピュータ名
        TextBoxTwentyTwo.Text = System.Windows.Forms.SystemInformation.ComputerName
        'ネットワーク
        TextBoxThirteen.Text = CStr(System.Windows.Forms.SystemInformation.Network)
        'アセンブリのランタイムバージョン
        TextBoxTwentyFour.Text = _
            System.Reflection.Assembly.GetExecutingAssembly().ImageRuntimeVersion

        'インストールされている.NET Frameworkのランタイムバージョン
        TextBoxTwentyThree.Text = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()

        '名称取得
        TextBoxTwenty.Text = My.Computer.Info.OSPlatform
        TextBoxTwentyOne.Text = My.Computer.Info.OSVersion
        TextBoxNineteen.Text = My.Computer.Info.OSFullName

        '-----容量情報
        TextBoxEighteen.Text = Format(My.Computer.Info.TotalPhysicalMemory, "#,##0")
        TextBoxSeventeen.Text = Format(My.Computer.Info.TotalVirtualMemory, "#,##0")
        TextBoxSixteen.Text = Format(My.Computer.Info.AvailablePhysicalMemory, "#,##0")
        TextBoxFifteen.Text = Format(My.Computer.Info.AvailableVirtualMemory, "#,##0")

        TextBox02.Text = StartupModule.EditionTitle
        ' Only the exact Trial state gets the suffix, while other checks here use Trial or above.
        If StartupModule.LicenseState = LicenseInfo.Trial Then
            TextBox02.Text = TextBox02.Text & "  試用期間中"
        End If

        ld_action_start_time = System.DateTime.Today
        ' AddMonths clamps to the end of a shorter month, so a day 31 lands on the target month's
        ' last day.
        ld_action_start_time = ld_action_start_time.AddMonths(-3)
        StartDatePicker.Value = ld_action_start_time

        ComboBox086.Text = "99"

        ' A missing key reads as "0". Writing it straight back stores the value in normalised
        ' form, creating the key if it was absent.
        Dim lb_makeUpDateFile As Boolean = StartupModule.Ini.ParseDigitFlag(StartupModule.Ini.ReadValueOrDefault(AppGlobals.gs_Setting_Section, "MakeUpDateFile", "0"))
        CheckBox099.Visible = lb_makeUpDateFile
        li_status = StartupModule.Ini.WriteSectionValue(AppGlobals.gs_Setting_Section, "MakeUpDateFile", StartupModule.Ini.FormatBool(lb_makeUpDateFile), "")

        ThirdFlagCheckBox.Checked = False
        PrimaryNameBox.Text = ""
        FourthInfoBox.Text = ""
        ThirdInfoBox.Text = ""
        SecondInfoBox.Text = ""
        DropTextBox.Text = ""
        ThirteenthInfoLabel.Text = ""
        TextBox103.Text = ""
        TextBox102.Text = ""
        UnitCombo.SelectedIndex = 0

        Call LoadSettingsToForm()
        ' This is cleared as the last step, after every control has been filled.
        _isReady = False
    End Sub

    Private Sub UpdateButtonVisibility()
        ' Both sides of And are always evaluated. Button098 needs a nonblank key and Setup_Mode
        ' "SetData".
        If Not (StartupModule.Ini.Settings.Cls_Kankyou_Plus.Trim = "") And StartupModule.Ini.Settings.Setup_Mode = "SetData" Then
            Button098.Visible = True
            Button073.Visible = True
        Else
            Button098.Visible = False
            Button073.Visible = False
        End If
        ' This is checked after the block above so a license below Trial hides Button073 whatever
        ' that block decided.
        If StartupModule.LicenseState < LicenseInfo.Trial Then
            Button073.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The settings entry at index is shown field by field. The index must lie inside
    ''' Kankyou_Juutou_Name.
    ''' </summary>
    Private Sub LoadItemDetails(ByRef config As AppConfig, ByVal index As Integer)
        TextBox23.Text = config.Settings.Kankyou_Juutou_Name(index).JyutyuName.Trim
        TextBoxOne.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Text1
        TextBox21.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Text2
        TextBoxThree.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Text3
        TextBoxTwo.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Text4
        TextBox27.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Count1.ToString
        TextBox26.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Count2.ToString
        TextBox25.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Count3.ToString
        TextBox24.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Count4.ToString
        NinthInfoBox.Text = config.Settings.Kankyou_Juutou_Name(index).Response_Sleep_Time.ToString
        SeventhInfoBox.Text = config.Settings.Kankyou_Juutou_Name(index).Rn_Header.Trim
        FourthCombo.Text = config.Settings.Kankyou_Juutou_Name(index).UpSc_Check.ToString
        ComboBox033.Text = config.Settings.Kankyou_Juutou_Name(index).Split_Count.ToString
        TextBox031.Text = config.Settings.Kankyou_Juutou_Name(index).Split_Size.ToString
        CheckBox068.Checked = config.Settings.Kankyou_Juutou_Name(index).Option_Flag
        TextBox072.Text = config.Settings.Kankyou_Juutou_Name(index).Option_Text
        TextBox22.Text = config.Settings.Kankyou_Juutou_Name(index).Item_Note.Trim
        If StartupModule.IsLicensed Then
        Else
            ' Unlicensed use is capped at one split. Val gives 0 for non-numeric text, so such
            ' text is not replaced here.
            If Val(ComboBox033.Text) > 1 Then
                ComboBox033.Text = (1).ToString()
            End If
            ' Keep this value in step with the one LoadScreen writes for the unlicensed case.
            TextBox031.Text = (100000L).ToString()
            CheckBox068.Checked = False
            TextBox072.Text = ""
        End If
    End Sub

    Private Sub LoadExtraSettings(ByRef config As AppConfig)
        CheckBox014.Checked = StartupModule.Ini.ParseDigitFlag(config.Settings.Option_Flag1.Trim)
        TextBox30.Text = "12345678901234"
        _backupFolderPath = config.Settings.Backup_Folder_Path
        TextBox095.Text = "12345678901234"
        _backupPath = config.Settings.Backup_Path
        TextBox009.Text = config.Settings.Backup_Count.ToString
        ComboBox019.Items.Add("Fx ２重暗号")
        ThirdCombo.Items.Add("Fx ２重暗号")
        ' Supliment_ZIP_Mode is used directly as the index, so the entry appended just above must
        ' already be in place for mode 3. Each call appends it again, so this method should run
        ' once per load.
        ComboBox019.SelectedIndex = config.Settings.Supliment_ZIP_Mode
        CheckBox011.Checked = StartupModule.Ini.ParseDigitFlag(config.Settings.Option_Flag2.Trim)
        FourthFlagCheckBox.Checked = config.Settings.NoCompression_Flag
        FifthInfoBox.Text = config.Settings.NoCompress_Extension
        ' Option_Index is taken as the index unchecked, and a value outside the designer's items
        ' throws.
        ComboBox02.SelectedIndex = config.Settings.Option_Index
        TextBox006.Text = config.Settings.Option_Text1
        TextBox002.Text = config.Settings.Option_Text2
        TextBox31.Text = config.Settings.Option_Text3
        TextBox004.Text = config.Settings.Option_Text4
    End Sub

    Private Sub CloseForm(sender As System.Object, e As System.EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' 印刷
    ''' </summary>
    Private Sub PrintScreen(sender As System.Object, e As System.EventArgs) Handles PrintButton.Click
        ' The label is set only after PrintForm returns, so it appears once printing is done.
        _backupSettings.PrintForm(Me)
        LabelOne.Text = "画面印刷が終了しました。"
    End Sub

    ''' <summary>
    ''' キー押下
    ''' </summary>
    Private Sub HandleKeyDown(ByVal sender As Object,
                          ByVal e As System.Windows.Forms.KeyEventArgs) _
                          Handles Me.KeyDown

        ' Ctrl+Alt+D shows Button026, which load hides. Modifiers come from the live keyboard
        ' state, not from e.
        If e.KeyCode = Keys.D And
                         (Control.ModifierKeys And
                         Keys.Alt) = Keys.Alt And
                         (Control.ModifierKeys And
                         Keys.Control) = Keys.Control Then
            Button026.Visible = True
        ElseIf e.KeyCode = Keys.Enter Then
            Dim Ctrl As System.Windows.Forms.Control = Me.ActiveControl
            ' Enter is left to these two controls. Everywhere else it moves focus.
            Select Case Ctrl.Name
                Case "txt特記事項"
                Case "txt住棟メモ"
                Case Else
                    '前方・後方設定
                    Dim key As Boolean = (e.Modifiers <> Keys.Shift)
                    'EnterKey
                    Me.SelectNextControl(Me.ActiveControl, key, True, True, True)

                    e.Handled = True

            End Select

        End If

    End Sub
    ''' <summary>
    ''' キープレス
    ''' </summary>
    Private Sub HandleKeyPress(ByVal sender As Object,
                           ByVal e As System.Windows.Forms.KeyPressEventArgs) _
                           Handles Me.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            Dim Ctrl As System.Windows.Forms.Control = Me.ActiveControl
            ' The names must match the list in HandleKeyDown. Otherwise the Enter character is
            ' swallowed where focus did not move, or reaches a control that already moved on.
            Select Case Ctrl.Name
                Case "txt特記事項"
                Case "txt住棟メモ"
                Case Else
                    e.Handled = True
            End Select
        End If

    End Sub

End Class
