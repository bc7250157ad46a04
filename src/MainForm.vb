' Shows the files and folders that the configured servers hold at one current path, lets the user
' move through them, and runs download, restore, delete, size, backup and upload actions on them.
' The current path exists only in shbButtonAreaInfo, one entry per path segment. sbShowFileList
' fills the grid for a path and then rebuilds that array and its breadcrumb buttons through
' subSetPathDispArea, and bueMakeUpConPath or bueMakeUpFullPath join the array back into a path
' string. The row-level actions take the row saved by the last right click, write a server key, a
' scheme code, an operation number and a timestamp into the shared Reserved settings fields, call
' a worker module and then list the current path again. Listing does nothing until Load has set
' wgdProgessDialog.
Imports System.IO

Partial Public Class MainForm
    ''' <summary>
    ''' Key under which LoadFormSettings and SaveFormSettings store this window's settings, together
    ''' with the C_F_FileDownload section name.
    ''' </summary>
    Public AppName As String = My.Application.Info.AssemblyName
    '****************************************************
    ' 　一覧 列番号
    '****************************************************
    Private Const C_Col_Icon As Integer = 0
    Private Const C_Col_Name As Integer = 1
    Private Const C_Col_Mark As Integer = 2
    Private Const C_Col_Size As Integer = 3
    Private Const C_Col_Date As Integer = 4
    Private Const C_Col_Version As Integer = 5
    Private Const C_Col_Key As Integer = 6
    Private Const C_Col_FullPath As Integer = 7
    Private Const C_Col_Server As Integer = 8
    Private Const C_Col_Status As Integer = 9
    Private Const C_Col_Kind As Integer = 10
    '****************************************************
    ' 　Ａｇｅｎｔ段階　定数定義
    '****************************************************
    Private Const C_F_File As String = "File"
    Private Const C_F_Access As String = "Access"
    Private Const C_F_DB As String = "DB"

    'ファイルダウンロード作業フォルダ内
    Private Const C_F_FileDownload As String = "FileDownload"

    ''' <summary>
    ''' Created in Load over AppGlobals.LogConnection.
    ''' </summary>
    Private wblLog As OdbcRecordGateway

    '右クリックメニュー用
    Private wbiUpDownInfoNo As OdbcRecordGateway.DataRecord = Nothing
    ''' <summary>
    ''' Grid row saved by the right-click handlers, and the row every context-menu action works on.
    ''' It stays -1 until the first right click on a row.
    ''' </summary>
    Private wbiGridSelectRowNo As Integer = -1
    Private wbsGridSelectFileName As String = ""


    ''' <summary>
    ''' Set by gmcFromOnOff. While it is False, FormClosing returns at once without asking for
    ''' confirmation and without saving the path settings.
    ''' </summary>
    Private wbeReEntry As Boolean = True        'UI 入力制御関連
    ''' <summary>
    ''' Stays False while Load fills the combo boxes, so the SelectedIndexChanged handlers that fire
    ''' during that step reach sbUpdataFileList and return at once. Load sets it True just before
    ''' the first real listing.
    ''' </summary>
    Private wgdProgessDialog As Boolean = False 'フォーム表示  
    Private wcdStrConv As New BackupSettings
    Private wchFPathConv As New FileCollector
    Private wcj_DGVS As New GridPopulator
    Private wcfFileDir As New PathBuilder

    '表示パス エリアボタン作成
    Private Const C_BTN_TAG_PATH As String = "btnpath_"
    ''' <summary>
    ''' One breadcrumb segment of the current path. FullPath holds only this segment's own text, and
    ''' the index of the segment within shbButtonAreaInfo gives its depth.
    ''' </summary>
    Private Structure PathSegment
        '============================================================================
        'Path 表示エリア内 ボタン
        '============================================================================
        Dim FullPath As String          'このボタンがコントロールすパス
        Dim PathButton As Button        'ボタンコントロール
        Dim Caption As String           'ボタン表示文字
        Dim ButtonWidth As Integer      'ボタン幅
    End Structure
    ''' <summary>
    ''' Starts with zero length, which means the root. Element Length-1 is the current folder. Every
    ''' "refresh current folder" call passes that index to bueMakeUpConPath, and with an empty array
    ''' the index is -1 and the result is the empty root path.
    ''' </summary>
    Private shbButtonAreaInfo() As PathSegment = New PathSegment(-1) {}
    ''' <summary>
    ''' Used with wbiLockErTime by the detailed-settings handler: after three wrong passwords, entry
    ''' is refused until 180 seconds have passed since the last failure.
    ''' </summary>
    Private wbiLockPassCount As Integer = 0     'パスワード連続失敗回数
    Private wbiLockErTime As Integer = 0        'パスワード最終失敗時刻

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' Builds the title, restores the window settings, fills both combo boxes from the saved
    ''' choices, picks the start path, warns about the zip setting, lists the start folder once the
    ''' listing flag is set, hides some menu items, checks the license key and arms a one-shot
    ''' repaint timer.
    ''' </summary>
    Private Sub Frm_MainDownLoad_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim ciVersion As System.Version
        Dim siVerText As String
        Dim ccLastEditDate As Date
        Dim ccLastEditDateText As String

        Dim ciWeekNo As Integer = 0
        Dim ciPC_Str As Integer

        'バージョン
        ciVersion = My.Application.Info.Version
        siVerText = " Ver " & ciVersion.Major & _
                    ". " & ciVersion.Minor & _
                    ". " & ciVersion.Build & _
                    ". " & ciVersion.Revision


        '最終編集日付
        ccLastEditDate = IO.File.GetLastWriteTime(Application.ExecutablePath)
        ' The executable's last-write time, formatted two-digit-year first, is appended to the
        ' window title.
        ccLastEditDateText = ccLastEditDate.ToString("yy/MM/dd HH:mm:ss")

        'フォームに圧縮情報を表示
        ciWeekNo = ArchiveApi.GetVariant()
        ' The number from GetVariant selects which window size and block bits the next two calls
        ' return. Both values go to the title.
        ciPC_Str = ArchiveApi.GetWindowSize(ciWeekNo)
        Dim ciSystemGyomu As Integer = ArchiveApi.GetBlockBits(ciWeekNo)
        ' The two numbers are joined with a middle dot and converted to full-width characters by
        ' StrConv Wide, so 15 and 20 appear as full-width digits inside the brackets at the start
        ' of the title.
        Me.Text = "[" & StrConv(ciPC_Str.ToString & "･" & ciSystemGyomu.ToString(), VbStrConv.Wide) & " ]" & " Fonline " & StartupModule.EditionTitle & siVerText & "  " & ccLastEditDateText

        'フォーム設定情報をセット
        StartupModule.Sync.LoadFormSettings(Me, AppName, C_F_FileDownload, 500, 380, 0, 0)

        Me.KeyPreview = True

        '********************************
        '　UP DOWN コントロール作成 
        '********************************
        wblLog = New OdbcRecordGateway(AppGlobals.LogConnection)
        ' Shows the system title from the INI settings in the header label.
        LblSystemTitle.Text = StartupModule.Ini.Settings.SystemTitle

        'URL情報 コンボボックス作成
        cmbWorkInit()
        '********************************

        'URL情報 コンボボックス
        Dim x As Integer
        ' Selects the server entry whose leading number minus 1 equals the saved
        ' FileDownloadUrlNo. Val reads only the leading digits of an item such as "3:Main", which
        ' gives 3 and so matches a saved value of 2. If nothing matches, the first entry is
        ' selected.
        Dim siSelectteIndex = -1
        For x = 0 To Me.CmbWebServer.Items.Count - 1

            If Val(Me.CmbWebServer.Items(x).ToString()) - 1 = StartupModule.Ini.Settings.FileDownloadUrlNo Then
                siSelectteIndex = x
            End If
        Next

        If siSelectteIndex < 0 Then
            CmbWebServer.SelectedIndex = 0
        Else
            CmbWebServer.SelectedIndex = siSelectteIndex
        End If

        '管理データ
        Me.CmbProjC.Items.Clear()
        Me.CmbProjC.Items.Add(C_F_File)
        Me.CmbProjC.Items.Add(C_F_Access)
        Me.CmbProjC.Items.Add(C_F_DB)
        ' The saved project index must be 0, 1 or 2, because Items.Item is read with it directly
        ' and Load has no handler around this.
        Me.CmbProjC.SelectedIndex = StartupModule.Ini.Settings.FileDownloadProjectIndex
        Me.CmbProjC.Text = Me.CmbProjC.Items.Item(StartupModule.Ini.Settings.FileDownloadProjectIndex).ToString
        Me.Chk削除も表示.Checked = False

        '作業パス
        Dim siPathText = StartupModule.Ini.Settings.FileDownloadFolder.Trim
        ' A blank saved folder falls back to the first folder slot, converted by ToIndexPath. If
        ' that slot is blank too, the start path stays empty, which is the root. The result is
        ' then passed through StorageSync.NormalizePath.
        If siPathText = "" Then
            If FolderSettings.FolderSlots(0).FolderPath <> "" Then
                siPathText = wchFPathConv.ToIndexPath(FolderSettings.FolderSlots(0).FolderPath)
            End If
        End If
        siPathText = StorageSync.NormalizePath(siPathText)

        _lblStatusBas.Text = ""
        LblStatusBar.Text = ""
        ' An archive mode of 2 or more needs the zip library. Without it the user gets an error
        ' box and a warning stays in the status bar. With it, the status line is overwritten with
        ' the library notice a little further on.
        If (StartupModule.Ini.Settings.ArchiveMode >= 2) Then
            LblStatusBar.Text = "圧縮には、DotNetZip を使用しています。"
            If AppGlobals.HasZipLibrary = False Then
                MessageBox.Show("<< 警告 >>" & vbCrLf & vbCrLf & _
                                "暗号化方式に、「Zip 256bitAES暗号 」「２重暗号」 が指定されています。" & vbCrLf & _
                                "しかし、DotNetZip がインストールされていません。" & vbCrLf & _
                                "正常に、動作しません。" & vbCrLf & vbCrLf & _
                                "DotNetZip をインストールして下さい。" _
                                , "" _
                                , MessageBoxButtons.OK _
                                , MessageBoxIcon.Error)
                LblStatusBar.Text = "警告＞＞DotNetZip がインストールされていません。"
            End If
        End If

        '初期処理作業待ち フラグ
        wgdProgessDialog = True

        'ファイル一覧表示と、パス表示エリア作成
        sbShowFileList(siPathText)
        ' sbEndLabelSizeSet lists again, using the path rebuilt from the breadcrumb array, so the
        ' start folder is listed twice during Load.
        sbEndLabelSizeSet()

        ' Clearing CurrentCell leaves no row highlighted after loading, so no action menu is tied
        ' to a row by accident.
        _dgv.CurrentCell = Nothing
        _dgv.Refresh()
        _dgv.ResumeLayout()


        _dgv.CurrentCell = Nothing
        _dgv.Refresh()


        '圧縮情報
        If AppGlobals.HasZipLibrary = True Then
            LblStatusBar.Text = "圧縮には、DotNetZip を使用しています。"
        End If
        ' These menu items are hidden, but their Click handlers stay wired and are reached only if
        ' the items are made visible.
        TSM操作_ダウンロード.Visible = False
        TSM操作_削除.Visible = False
        TSM操作_過去戻し.Visible = False
        ToolStripSeparator3.Visible = False
        TSM管理DBアップ.Visible = False
        TSM管理DBダウン.Visible = False
        ToolStripSeparator8.Visible = False

        '解除キー確認
        If Not LicenseCheck.IsKeyValid() Then
            End
        End If

        ' One-shot timer, because Timer2_Tick stops itself. It repaints the grid 100 ms after
        ' Load, once the window is on screen.
        Timer2.Interval = 100
        Timer2.Start()

    End Sub
    '================================================================================
    '   処理概要    :   Form の描画
    '================================================================================
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Stop()

        _dgv.Refresh()
    End Sub

    '================================================================================
    'フォームのクロージングイベント
    '================================================================================
    Private Sub Frm_MainDownLoad_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing


        'UI入力中は、制御
        If wbeReEntry = False Then Exit Sub

        '確認メッセージ
        If MessageBox.Show("閉じますか?", "確認", MessageBoxButtons.YesNo) _
            = Windows.Forms.DialogResult.No Then
            ' Answering No cancels the close, so nothing is saved and the window stays open.
            e.Cancel = True
            Exit Sub
        End If

        '最後に作業していたパスを記憶しておく
        '   該当コンピューター
        StartupModule.Ini.Settings.FileDownloadUrlNo = CInt(Val(CmbWebServer.Text) - 1)
        '   該当ドライブ
        StartupModule.Ini.Settings.FileDownloadProjectIndex = Me.CmbProjC.SelectedIndex
        ' Saves the server as the combo's leading number minus 1, the project index, and the
        ' current path rebuilt from the breadcrumbs. With segments "c:" and "data" the saved path
        ' is "c:\data\". At the root the array is empty and the saved path is "".
        StartupModule.Ini.Settings.FileDownloadFolder = bueMakeUpConPath(shbButtonAreaInfo.Length - 1)


        'プログラム設定情報　書き込み
        StartupModule.Sync.SaveFormSettings(Me, AppName, C_F_FileDownload)

        'フォーム消去
        Me.Hide()


    End Sub

    '================================================================================
    '   処理概要    :   終了イベント処理
    '================================================================================
    Private Sub Btn終了_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn終了.Click
        ' Close raises FormClosing, so the same confirmation and settings save apply as for the
        ' window's own close button.
        Me.Close()
    End Sub


    '================================================================================
    '   処理概要    :   URL情報に、ダウンロード先情報コンボボックスにセット処理
    '================================================================================
    Private Sub cmbWorkInit()
        ' Adds one item per configured server, numbered from 1, as "number:display name", or just
        ' "number:" when the server's BasePath is blank. Server index 0 named Main becomes
        ' "1:Main". Every other handler reads the server index back as Val of this text minus 1.
        ' If there are no servers, Items(0) throws and the empty Catch leaves the combo empty.
        Dim i As Integer
        Dim text As String = ""

        '初期化
        Me.CmbWebServer.Items.Clear()

        Try
            For i = 0 To AppGlobals.ServerCount - 1
                'デフォルトの値作成
                If (StartupModule.Ini.Settings.Servers(i).BasePath.Trim <> "") Then
                    text = (i + 1).ToString + ":" + StartupModule.Ini.Settings.Servers(i).DisplayName.Trim
                Else
                    text = (i + 1).ToString + ":"
                End If
                'コンボボックスに追加
                Me.CmbWebServer.Items.Add(text)
            Next i

            Me.CmbWebServer.Text = Me.CmbWebServer.Items.Item(0).ToString


        Catch ex As Exception
        End Try

    End Sub

    '================================================================================
    '   処理概要    :   プロトコル参照処理
    '================================================================================
    Private Function cgcGetScheme() As String
        '*************************
        'Protocol 種類
        '*************************
        Select Case Me.CmbProjC.SelectedIndex
            ' Gives a four-digit scheme code for the CmbProjC index. An index outside 0 to 2,
            ' including -1 when nothing is selected, gets the same code as File. The code is
            ' passed to the StorageSync listings and copied into ReservedText3 before each action.
            Case 0                  'File
                Return "0001"
            Case 1                  'Access
                Return "0101"
            Case 2                  'DB
                Return "0102"

            Case Else
                Return "0001"
        End Select

    End Function
    '================================================================================
    '   処理概要    :   読込URL コンボボックス
    '================================================================================
    Private Sub link再表示Combo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbWebServer.SelectedIndexChanged
        Try
            ' Lists the current breadcrumb path again on the newly chosen server. Any exception is
            ' dropped, so a failure leaves the old grid in place.
            sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
        Catch ex As Exception
        End Try
    End Sub
    '================================================================================
    '   処理概要    :   プロトコル選択
    '================================================================================
    Private Sub CmbProjC_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbProjC.SelectedIndexChanged
        ' A change of project always goes back to the root listing.
        sbShowFileList("")
    End Sub

    '****************************************************************
    'パス表示　動的ボタン作成
    '****************************************************************
    Private Sub subSetPathDispArea( _
                    ByRef avpPanelPath As Panel, _
                    ByVal afiButtonPrefix As String, _
                    ByVal afiPath As String)
        ' Rebuilds the breadcrumb buttons for afiPath. It disposes the old buttons, splits the
        ' path into segments, measures a width for each caption, works out from the end how many
        ' trailing segments fit the panel, and creates buttons only for those, laid left to right.
        ' Segments that do not fit keep their FullPath in the array but get no button, so path
        ' rebuilding still sees every segment.
        afiPath = afiPath.Trim
        Dim sdbExceedFlg As Boolean
        Dim sdnButtonTotalWidth As Integer
        Dim sdnPathStrLenTotal As Integer
        Dim sdnButtonIndex As Integer
        Dim spPathStrList() As String
        Dim i As Integer
        Dim sdnButtonIndex_Start As Integer
        Dim ciWorkLen As Integer
        Try
            For i = 0 To shbButtonAreaInfo.Length - 1
                shbButtonAreaInfo(i).FullPath = ""
                ' Segments without a button, because they were off the left edge or the array was
                ' freshly resized, have PathButton Nothing. Dispose then throws, and this inner
                ' Catch absorbs it so the reset loop reaches every element.
                Try
                    shbButtonAreaInfo(i).PathButton.Dispose()
                Catch ex As Exception

                End Try
                shbButtonAreaInfo(i).Caption = CStr(0)
                shbButtonAreaInfo(i).ButtonWidth = 0
            Next

            '作業パス、無しの場合は、パス表示エリアクリア（ホーム）
            If afiPath = "" Then
                ' An empty path leaves a zero-length array, which every caller reads as the root.
                ReDim shbButtonAreaInfo(-1)
                Exit Sub
            End If

            '--------------------------------------
            ' パス 分解
            '--------------------------------------
            ReDim spPathStrList(-1)
            If afiPath <> "" Then
                ' buhGetPathSplit supplies one string per path segment, and each becomes one
                ' PathSegment.
                spPathStrList = wchFPathConv.buhGetPathSplit(afiPath)
            End If

            '--------------------------------------
            ' 末尾のルート / 対応
            '--------------------------------------
            ReDim shbButtonAreaInfo(UBound(spPathStrList))

            ' A path that begins with "\\" keeps that prefix only on the first segment, so a split
            ' result "srv", "share" gives a first FullPath of "\\srv" and a second of "share".
            Dim sdiRoot As String = ""
            Try
                If afiPath.Length >= 2 Then
                    If afiPath.Substring(0, 2) = "\\" Then
                        sdiRoot = "\\"
                    End If
                End If
            Catch ex As Exception
            End Try

            '--------------------------------------
            ' パス文字情報の作成
            '--------------------------------------
            For sdnButtonIndex_Start = 0 To UBound(spPathStrList)

                'パス　セット
                If (sdnButtonIndex_Start = 0) Then
                    shbButtonAreaInfo(sdnButtonIndex_Start).FullPath = sdiRoot + spPathStrList(sdnButtonIndex_Start)
                    ' The caption is the segment shortened to 10 width units by
                    ' cdeShorWorkFilePath, followed by " >".
                    shbButtonAreaInfo(sdnButtonIndex_Start).Caption = cdeShorWorkFilePath(sdiRoot + spPathStrList(sdnButtonIndex_Start), 10) + " >"
                Else
                    shbButtonAreaInfo(sdnButtonIndex_Start).FullPath = spPathStrList(sdnButtonIndex_Start)
                    shbButtonAreaInfo(sdnButtonIndex_Start).Caption = cdeShorWorkFilePath(spPathStrList(sdnButtonIndex_Start), 10) + " >"
                End If

                ' Button width is the label's pixel width plus 14 plus twice the caption's width
                ' units, scaled by FontMainFolder/10. A 40 px label with 6 units gives 40+14+12 =
                ' 66, or 79 when FontMainFolder is 12 (66 × 1.2 = 79.2, rounded by CInt).
                ciWorkLen = wcdStrConv.bioGetWidthLen(shbButtonAreaInfo(sdnButtonIndex_Start).Caption)

                'ラベルに表示して、長さを求める
                LblSizeTest.Text = shbButtonAreaInfo(sdnButtonIndex_Start).Caption
                shbButtonAreaInfo(sdnButtonIndex_Start).ButtonWidth = _
                    CInt((LblSizeTest.Width + 14 + 2 * ciWorkLen) * _
                            (StartupModule.Ini.Settings.FontMainFolder / 10))

            Next

            '先頭から末尾へのボタン表示で、表示エリア長さを超えたらば、末尾から表示エリア長さまで、表示する
            sdnPathStrLenTotal = avpPanelPath.Width      'パス表示エリアの長さ
            sdnButtonIndex = UBound(spPathStrList)      '表示エリア内で表示出来る開始ボタン
            sdbExceedFlg = False
            For sdnButtonIndex_Start = UBound(spPathStrList) To 0 Step -1
                '表示エリア残を超えた場合
                If (sdnPathStrLenTotal - shbButtonAreaInfo(sdnButtonIndex_Start).ButtonWidth) < 0 Then
                    '現在のボタンが表示できるボタン
                    sdnButtonIndex = sdnButtonIndex_Start + 1
                    sdbExceedFlg = True

                    Exit For
                Else
                    sdnPathStrLenTotal = sdnPathStrLenTotal - shbButtonAreaInfo(sdnButtonIndex_Start).ButtonWidth
                End If
            Next
            '開始位置が０は、エリア表示で全て表示出来る場合
            If sdbExceedFlg = False Then
                sdnButtonIndex = 0
            End If
            If sdnButtonIndex > UBound(spPathStrList) Then
                sdnButtonIndex = UBound(spPathStrList)
            End If

            'ボタン　作成
            sdnButtonTotalWidth = 0          'ボタンの位置の総和 
            ' Buttons are placed from x = 0 in path order, each one after the previous button's
            ' width. Their height is the panel height minus 4.
            For sdnButtonIndex_Start = sdnButtonIndex To UBound(spPathStrList)        '表示幅を計算して、表示出来る場所から作成

                'ボタン作成
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton = New Button       'ボタンコントロール
                '位置、サイズの設定
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Location = New Point(sdnButtonTotalWidth, 0)
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Size = New Size(shbButtonAreaInfo(sdnButtonIndex_Start).ButtonWidth, avpPanelPath.Height - 4)
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.TabStop = False

                ' The index in the name is the only link from a button back to its segment.
                ' gaePath_ButtonClickEvent parses it out of the name.
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Name = afiButtonPrefix + sdnButtonIndex_Start.ToString

                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Text = shbButtonAreaInfo(sdnButtonIndex_Start).Caption
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.TextAlign = ContentAlignment.MiddleCenter
                ' The button font is fixed at 10 points in the configured font type.
                ' FontMainFolder affects only the computed width.
                shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Font = New System.Drawing.Font(StartupModule.Ini.Settings.FontType, 10.0F)

                AddHandler shbButtonAreaInfo(sdnButtonIndex_Start).PathButton.Click, AddressOf gaePath_ButtonClickEvent

                avpPanelPath.Controls.Add(shbButtonAreaInfo(sdnButtonIndex_Start).PathButton)

                'ボタン内容をヒント表示
                ToolTip1.SetToolTip(shbButtonAreaInfo(sdnButtonIndex_Start).PathButton, shbButtonAreaInfo(sdnButtonIndex_Start).FullPath)

                '次のボタンを配置する場所
                sdnButtonTotalWidth = sdnButtonTotalWidth + shbButtonAreaInfo(sdnButtonIndex_Start).ButtonWidth
            Next


        Catch ex As Exception
            ' On any failure the array is emptied, so the next refresh treats the current path as
            ' the root.
            ReDim shbButtonAreaInfo(-1)
        End Try

    End Sub
    '************************************************************
    '（コントロールエリア）一般　ボタンイベント  
    '  実行イベントからのイベントのセンダーボタンコントロールのパス取得
    '  パスから、ファイルリストを表示
    '************************************************************
    Private Sub gaePath_ButtonClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Recovers the segment index from the button name: "btnpath_3" gives 3. It then lists the
        ' path joined from segments 0 to 3.
        Dim sender_Path_Button As Button = CType(sender, Button)
        Dim sdiPathNo As Integer
        Dim siName As String = CType(sender, Button).Name
        Dim siTag As String = C_BTN_TAG_PATH

        '押されたボタンパス取得
        sdiPathNo = CInt(siName.Substring(siTag.Length, siName.Length - siTag.Length))

        'パス取得
        Dim sdiPath As String = bueMakeUpConPath(sdiPathNo)

        'ファイル、フォルダ一覧表示
        sbShowFileList(sdiPath)

    End Sub
    '=============================================================
    '   処理概要：指定ボタンまでのパス文字列作成
    '=============================================================
    Private Function bueMakeUpConPath(ByVal aiIndex As Integer) As String
        ' Joins the trimmed FullPath of segments 0 to aiIndex, each followed by "\". Segments
        ' "c:", "data", "sub" give "c:\data\sub\". An index of -1, the root, returns "". A first
        ' segment "\\srv" gives "\\srv\...".
        Dim siPath As String = ""
        Dim i As Integer
        For i = 0 To aiIndex
            siPath = siPath + shbButtonAreaInfo(i).FullPath.Trim + "\"
        Next
        Return siPath
    End Function
    '=============================================================
    '   処理概要：指定ボタンまでのパス文字列作成（ルート補完）
    '=============================================================
    Private Function bueMakeUpFullPath(ByVal aiIndex As Integer) As String
        ' Like bueMakeUpConPath, but the first segment is passed through cdeRemoveUncPrefix and
        ' the result is written back into the array. A first segment with no colon that does not
        ' start with "\\" gets a "\\" prefix, so "srv" becomes "\\srv\" and "\\c:" becomes "c:\".
        ' A one-character first segment without a colon makes Substring throw, and the result is
        ' then "".
        Dim siRet As String
        Dim siPath As String = ""
        Dim i As Integer
        Dim siLocate As Integer
        Try
            For i = 0 To aiIndex
                If i = 0 Then
                    shbButtonAreaInfo(i).FullPath = cdeRemoveUncPrefix(shbButtonAreaInfo(i).FullPath)
                    siLocate = shbButtonAreaInfo(i).FullPath.Trim.IndexOf(":")
                    If siLocate < 0 AndAlso shbButtonAreaInfo(i).FullPath.Trim.Substring(0, 2) <> "\\" Then
                        siPath = siPath + "\\"
                    End If
                End If
                siPath = siPath + shbButtonAreaInfo(i).FullPath.Trim + "\"
            Next
            siRet = siPath
        Catch ex As Exception
            siRet = ""
        End Try
        Return siRet
    End Function
    '=============================================================
    '   処理概要：ドライブ指定のパスの先頭 \\ を除く
    '=============================================================
    Private Function cdeRemoveUncPrefix(ByVal afiPath As String) As String
        ' Drops the first two characters only when the path starts with "\\" and has a colon after
        ' position 0. So "\\c:\data" becomes "c:\data", while "\\srv\data" and "c:\data" come back
        ' unchanged. Any exception returns "".
        Dim siRet As String
        Try
            Dim siLocate As Integer = afiPath.IndexOf(":")
            If siLocate > 0 And afiPath.Length >= 2 AndAlso afiPath.Substring(0, 2) = "\\" Then
                afiPath = wcdStrConv.RemoveLeft(afiPath, 2)
            End If
            siRet = afiPath
        Catch ex As Exception
            siRet = ""
        End Try
        Return siRet
    End Function
    '=============================================================
    '   処理概要：ボタン幅計算
    '=============================================================
    Private Function cdeGetButtonWidth(ByVal aiLen As Integer) As Integer
        ' Width is FontMainFolder times aiLen plus 28. With FontMainFolder 10 and aiLen 5 that is
        ' 78.
        Return StartupModule.Ini.Settings.FontMainFolder * aiLen + 28
    End Function
    '=============================================================
    '   処理概要：表示用に長いパス文字列を短縮
    '=============================================================
    Private Function cdeShorWorkFilePath(ByVal afiPath As String, Optional ByVal aiLen As Integer = 10) As String
        ' Text whose width, as measured by bioGetWidthLen, is at most aiLen comes back unchanged.
        ' Longer text is limited to aiLen − 2 units, five dots are appended, and the result is
        ' limited to aiLen units again. With the default of 10 the head is limited to 8 units
        ' before the dots are added.
        Dim siWidth As Integer = wcdStrConv.bioGetWidthLen(afiPath)
        If siWidth <= aiLen Then
            Return afiPath
        End If
        Dim siCut As String
        Dim siRest As String = Nothing
        siCut = wcdStrConv.TrimByBytes(afiPath, aiLen - 2, siRest)
        siRest = Nothing
        Return wcdStrConv.TrimByBytes(siCut + ".....", aiLen, siRest)
    End Function

    '================================================================================
    '   処理概要    :   ファイル一覧表示＋再描画
    '================================================================================
    Private Sub sbShowFileList(ByVal asFilePath As String)
        ' Every navigation and refresh goes through here. It fills the grid and rebuilds the
        ' breadcrumbs for asFilePath, then repaints the grid.
        sbUpdataFileList(asFilePath)
        _dgv.Refresh()
    End Sub

    '================================================================================
    '   処理概要    :   ファイル一覧表作成
    '   
    '================================================================================
    Private Sub sbUpdataFileList(ByVal asFilePath As String)
        ' Returns without doing anything until Load has set the flag, so listings started by
        ' events while the form is built have no effect.
        If wgdProgessDialog = False Then Exit Sub       'フォーム作成中は処理を無視

        Dim G_Data As String
        Dim A_Data As String
        Dim c_Count As Integer
        Dim I_Data As String
        Dim F_Data As String
        Dim deliData As String
        Dim url_No As Integer
        Dim ImgColText As DataGridViewImageColumn
        Dim j As Integer

        Try
            '**************************
            '初期設定
            '**************************

            'URL　確認 
            url_No = CInt(Val(Me.CmbWebServer.Text) - 1)
            If url_No < 0 Or url_No > AppGlobals.ServerCount - 1 Then
                MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
                "URL No= " & url_No, "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            'サーバーURL
            deliData = StartupModule.Ini.Settings.Servers(url_No).BasePath

            F_Data = cgcGetScheme()

            I_Data = ""
            G_Data = ""
            A_Data = ""
            c_Count = 0
            '**************************
            '表示パス確認
            '**************************
            asFilePath = asFilePath.ToLower.Trim

            asFilePath = wcdStrConv.RemoveSuffix(asFilePath, "\")
            ' The folder listing text comes first and the file listing text after it. The "show
            ' deleted" check box affects only the file listing. An empty combined text skips the
            ' grid rebuild, but the sort and breadcrumb steps below still run.
            A_Data = StorageSync.BuildFolderListing(deliData, F_Data, asFilePath)

            G_Data = StorageSync.BuildFileListing(deliData, F_Data, asFilePath, Me.Chk削除も表示.Checked)
            I_Data = A_Data + G_Data

            'データ取得
            '***************************
            'コントロールエリア
            '***************************
            If I_Data = "" Then
            Else
                _dgv.SuspendLayout()
                ' egrDataGridViewSet loads the combined listing text into the grid.
                c_Count = wcj_DGVS.egrDataGridViewSet(_dgv, I_Data, _
                                                      1, 1, 1, Nothing)
                _dgv.SuspendLayout()

                '#############################
                ' アイコン処理
                '#############################
                _dgv.CellBorderStyle = DataGridViewCellBorderStyle.None 'セルのボーダーの設定
                'カラム生成
                ImgColText = New DataGridViewImageColumn()
                ImgColText.Name = ""
                ImgColText.ValuesAreIcons = True '値をアイコン型にする
                ImgColText.Icon = My.Resources.List_Down

                ImgColText.ImageLayout = DataGridViewImageCellLayout.Normal

                _dgv.Columns.Insert(0, ImgColText) 'カラムの追加
                _dgv.Columns(0).Width = 20

                _dgv.Columns(2).Width = 15

                '非表示項目
                _dgv.Columns(6).Visible = False
                _dgv.Columns(7).Visible = False
                _dgv.Columns(8).Visible = False
                _dgv.Columns(9).Visible = False
                _dgv.Columns(10).Visible = False

                For j = 0 To _dgv.Rows.Count - 1
                    '   種別
                    Select Case _dgv(10, j).Value
                        Case "1"
                            _dgv(0, j).Value = (My.Resources.File)
                        Case "5"                    'フォルダ
                            _dgv(0, j).Value = (My.Resources.folder)
                        Case "6"
                            _dgv(0, j).Value = (My.Resources.List_Down.ToBitmap)
                        Case Else
                            _dgv(0, j).Value = (My.Resources.List_Down.ToBitmap)
                    End Select

                    '   ステータス
                    Select Case _dgv(9, j).Value
                        Case "1"
                            _dgv(2, j).Value = ("")      '通常ファイル
                        Case "0"
                            _dgv(2, j).Value = ("*")     '削除
                        Case Else
                            _dgv(2, j).Value = ("")      '通常ファイル
                    End Select

                    'フォルダは、削除マーク列（２列目）非表示
                    If _dgv(10, j).Value = "5" Then
                        _dgv(2, j).Value = ("")
                    End If

                Next


                _dgv.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                'コントロールエリア
                _dgv.ReadOnly = True
                _dgv.Rows(0).Selected = False

                'コントロールエリア
                _dgv.Font = New System.Drawing.Font(StartupModule.Ini.Settings.FontType, StartupModule.Ini.Settings.FontSize)
                _dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                _dgv.AutoResizeColumns()

                'セルの選択色
                _dgv.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black '文字
                ' A transparent selection background with black text keeps selected rows from
                ' being shown in the usual highlight color.
                _dgv.DefaultCellStyle.SelectionBackColor = Color.Transparent  '背景

                _dgv.CurrentCell = Nothing
                _dgv.ResumeLayout()

            End If
            ' The grid is sorted by name and then by kind. After the second sort the rows are
            ' grouped by kind text: "1" first, then "5", then "6".
            _dgv.Sort(_dgv.Columns(1), System.ComponentModel.ListSortDirection.Ascending)
            _dgv.Sort(_dgv.Columns(10), System.ComponentModel.ListSortDirection.Ascending)

            wcj_DGVS.egvDataGridViewColumnSetting(_dgv)

            ' Breadcrumbs are rebuilt only after a successful pass. Any exception in the listing
            ' resets them to the root, so the next refresh lists the root.
            Call subSetPathDispArea(Me.Pnl_Path, C_BTN_TAG_PATH, asFilePath)
        Catch ex As Exception
            Call subSetPathDispArea(Me.Pnl_Path, C_BTN_TAG_PATH, "")
        End Try

    End Sub

    '================================================================================
    '   処理概要    :   列幅変更時、選択をクリアする
    '   
    '================================================================================
    Private Sub dgv_ColumnWidthChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles _dgv.ColumnWidthChanged
        ' Clearing CurrentCell after a column resize keeps no row highlighted. The toolbar action
        ' handlers read CurrentCell and do nothing while it is empty.
        _dgv.CurrentCell = Nothing
    End Sub

    '================================================================================
    '   処理概要    :   ソート後、選択をクリアする
    '   
    '================================================================================
    Private Sub dgv_Sorted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _dgv.Sorted
        ' After every sort, including the two in sbUpdataFileList, no cell stays current.
        _dgv.CurrentCell = Nothing
    End Sub
    Private Sub Frm_MainDownLoad_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
    End Sub

    ''' <summary>
    ''' Resize fires repeatedly while the window is dragged, and each call lists the current folder
    ''' again through sbEndLabelSizeSet.
    ''' </summary>
    Private Sub Frm_MainDownLoad_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'ラベルサイズ
        sbEndLabelSizeSet()
    End Sub

    Private Sub sbEndLabelSizeSet()

        ' Under 490 px of window width the label is hidden. After that the current breadcrumb path
        ' is listed again, so the path buttons are refitted to the new panel width.
        If Me.Width < 490 Then
            Lbl随時アップロード.Visible = False
        Else
            Lbl随時アップロード.Visible = True
        End If

        '大きさの再描画
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))


    End Sub

    '================================================================================
    '   処理概要    :   右クリックエリア表示前チェック
    '================================================================================
    Private Sub dgv_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles _dgv.CellMouseClick
        ' Only right clicks on a data row open a menu. The kind code in column 10 chooses the
        ' menu: "1" the parent menu, "5" the folder menu, "6" the file menu through the
        ' double-click file handler. Any other code shows an error box with the code.
        Dim siResult As Integer

        'クリックが右クリックの場合は、行を選択し右クリックエリアを表示、を行う
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            Dim irowidx As Integer = e.RowIndex
            Dim siUPDownFlg As String = CStr(_dgv(10, irowidx).Value.trim)

            siResult = 0
            Select Case siUPDownFlg

                Case "1"                '上位フォルダ
                    siResult = cmcRclick_FlgCheck_Parent(irowidx)
                Case "5"                'フォルダ
                    siResult = cmcRclick_FlgCheck_Folder(irowidx)
                Case "6"                'ファイル
                    siResult = cmcDoubleClick_FlgCheck_File(irowidx)

                Case Else
                    MessageBox.Show("ファイル、フォルダ判定 エラー" + vbCrLf + vbCrLf + _
                        "FG= " + siUPDownFlg, "", _
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Each of these three helpers saves the row for the later menu action and shows its context
    ''' menu at the mouse position. They always return 1.
    ''' </summary>
    Private Function cmcRclick_FlgCheck_Parent(ByVal airowidx As Integer) As Integer
        '上位フォルダ向け
        wbiGridSelectRowNo = airowidx

        'Gridの行をクリックしパースXY座標を取得してPopup表示
        Dim P As Point = Cursor.Position
        CMSRightButtons_親.Show(P)
        Return 1
    End Function
    Private Function cmcRclick_FlgCheck_Folder(ByVal airowidx As Integer) As Integer

        'フォルダ向け
        wbiGridSelectRowNo = airowidx

        'Gridの行をクリックしパースXY座標を取得してPopup表示
        Dim P As Point = Cursor.Position
        CMSRightButtons_Folder.Show(P)
        Return 1

    End Function
    Private Function cmcRclick_FlgCheck_File(ByVal airowidx As Integer) As Integer

        'ファイル向け
        wbiGridSelectRowNo = airowidx

        'Gridの行をクリックしパースXY座標を取得してPopup表示
        Dim P As Point = Cursor.Position
        CMSRightButtons_File.Show(P)
        Return 1

    End Function

    '================================================================================
    '   処理概要    :   表示エリアダブルクリック
    '   
    '================================================================================
    Private Sub dgv_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles _dgv.CellDoubleClick
        Dim siResult As Integer

        ' A double click on the header row (index −1) is ignored. Data rows are dispatched by kind
        ' code: parent goes up a level, folder opens it, and file shows the file menu.
        Dim irowidx As Integer = e.RowIndex
        If irowidx < 0 Then Exit Sub
        Dim siUPDownFlg As String = CStr(_dgv(10, irowidx).Value.trim)

        siResult = 0
        Select Case siUPDownFlg

            Case "1"                '上位フォルダ
                siResult = cmcDoubleClick_FlgCheck_Parent(irowidx)
            Case "5"                'フォルダ
                siResult = cmcDoubleClick_FlgCheck_Folder(irowidx)
            Case "6"                'ファイル
                siResult = cmcDoubleClick_FlgCheck_File(irowidx)

            Case Else
                MessageBox.Show("ファイル、フォルダ判定 エラー" + vbCrLf + vbCrLf + _
                    "FG= " + siUPDownFlg, "", _
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)

        End Select

    End Sub

    ''' <summary>
    ''' Goes up one level from the current breadcrumb path. The row index is not used. Example:
    ''' "c:\data\sub\" loses its trailing "\" and is cut at the last "\", giving "c:\data\". "c:\"
    ''' becomes "c:", which has no "\", so the root is listed. At the root itself a message is shown
    ''' and 0 is returned.
    ''' </summary>
    Private Function cmcDoubleClick_FlgCheck_Parent(ByVal airowidx As Integer) As Integer
        Dim siLocate As Integer
        Dim siFilePath As String = bueMakeUpConPath(shbButtonAreaInfo.Length - 1)

        '末尾の \ を除く
        siFilePath = wcdStrConv.RemoveSuffix(siFilePath, "\")

        If siFilePath.Trim = "" Then
            MessageBox.Show("ルートです。" + vbCrLf + vbCrLf + _
                    "上位フォルダはありません。" + vbCrLf + vbCrLf + "", "", _
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

            Return 0
        End If

        Dim Ufk As String = ""

        siLocate = siFilePath.LastIndexOf("\")
        If siLocate < 0 Then
            Ufk = ""
        Else
            Ufk = siFilePath.Substring(0, siLocate) + "\"
            '\ のみは、ルート
            If Ufk = "\" Then Ufk = ""
        End If

        sbShowFileList(Ufk)
        Return 1
    End Function
    ''' <summary>
    ''' Appends the clicked folder's name to the current path. At the root a row "c:" becomes "c:\".
    ''' Otherwise "c:\data\" and "sub" become "c:\data\\sub\", and that string goes through
    ''' cdeRemoveUncPrefix and wchFPathConv.NormalizePath before it is listed.
    ''' </summary>
    Private Function cmcDoubleClick_FlgCheck_Folder(ByVal airowidx As Integer) As Integer

        Dim siFilePath As String = bueMakeUpConPath(shbButtonAreaInfo.Length - 1)
        Dim sFolder As String = CStr(_dgv(1, airowidx).Value.trim)

        If siFilePath.Trim = "" Then
            siFilePath = sFolder + "\"
        Else
            siFilePath = siFilePath + "\" + sFolder + "\"

        End If

        siFilePath = cdeRemoveUncPrefix(siFilePath)
        siFilePath = wchFPathConv.NormalizePath(siFilePath)

        Call sbShowFileList(siFilePath)
        Return 1

    End Function
    Private Function cmcDoubleClick_FlgCheck_File(ByVal airowidx As Integer) As Integer

        ' A double click on a file behaves the same as a right click: it saves the row and shows
        ' the file menu at the cursor.
        Return cmcRclick_FlgCheck_File(airowidx)

    End Function

    'オプション再表示2
    Private Sub TSM再表示2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM再表示2.Click
        ' Lists the current breadcrumb path again.
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
    End Sub

    '================================================================================
    '   処理概要    :   Up Down 処理停止
    '================================================================================
    Private Sub TSMUpDownStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMUpDownStop.Click
        ' Starts another process of this executable with the "/S" argument. This window keeps
        ' running.
        System.Diagnostics.Process.Start(Application.ExecutablePath, "/S")
    End Sub

    '================================================================================
    '   処理概要    :   送受信ログ表示
    '================================================================================
    Private Sub TSMログ表示_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMログ表示.Click
        ' Modal log viewer over the shared log connection, disposed once it closes.
        Dim cFrmLog As New OdbcLogViewerForm
        cFrmLog.Connection = AppGlobals.LogConnection
        cFrmLog.ShowDialog()
        cFrmLog.Dispose()
    End Sub

    '================================================================================
    '   処理概要    :   ファイル ダウンロード
    '================================================================================
    Private Sub TSMFile_DownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMFile_DownLoad.Click
        ' Acts on the row saved by the last right click, not on the grid's current cell.
        cmsFileDownload(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Downloads the file in the given row. The path comes from hidden column 7 and the deleted
    ''' mark from column 2. Marked rows are refused, because the restore dialog handles those.
    ''' </summary>
    Private Sub cmsFileDownload(ByVal airowidx As Integer)
        Dim siResult As Integer
        Dim siDeleteMark As String
        Dim siSaveFolder As String = ""
        Dim siErrMessage As String
        Dim siFileName As String
        Dim siFilePath As String = CStr(_dgv(7, airowidx).Value)
        siDeleteMark = CStr(_dgv(2, airowidx).Value)
        Dim iURL_No As Integer = CInt(Val(CmbWebServer.Text) - 1)
        If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
            MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
            "URL No= " & iURL_No, "", _
            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        '削除されたファイル
        If siDeleteMark.Trim <> "" Then
            MessageBox.Show("削除されたファイルは、" + vbCrLf + _
                            "このメニューからはダウンロード出来ません。" + vbCrLf + vbCrLf + vbCrLf + _
                            "注）「過去＆削除 戻し」で、行って下さい。", "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        siErrMessage = ""
        siFileName = Path.GetFileName(siFilePath)
        siResult = 0
        _lblStatusBas.Text = siFileName
        LblStatusBar.Text = "ファイルダウンロード中。。"
        LblStatusBar.Refresh()

        '保存先フォルダ
        If StartupModule.Ini.Settings.DownloadDestination = 2 And Not FileTransferModule.HasMarkedPath(siFilePath) Then
            siSaveFolder = Path.GetDirectoryName(siFilePath)
        Else
            siSaveFolder = AppGlobals.DownloadFolder
        End If

        ' The server key, scheme code, operation number 2 and timestamp are placed in the shared
        ' Reserved settings before the worker call, as in each of this form's download and restore
        ' paths.
        StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
        StartupModule.Ini.Settings.ReservedNumber1 = 2
        StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

        ' A negative result means failure, and siErrMessage, filled by reference, is added to the
        ' error box. On success the save folder opens in Explorer and the UI thread sleeps for 2
        ' seconds.
        siResult = RemoteFileOps.UploadSingleFile(1, iURL_No, siFilePath, siSaveFolder, 0, siErrMessage, LblStatusBar)

        _lblStatusBas.Text = ""
        If siResult < 0 Then
            LblStatusBar.Text = "★ ファイルダウンロード失敗。。" + siFileName
            MessageBox.Show("ファイルダウンロード 失敗" + vbCrLf + vbCrLf + siFileName + vbCrLf + siErrMessage, "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
        Else
            LblStatusBar.Text = "○ ファイルダウンロード完了。。" + siFileName
            System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & siSaveFolder.TrimEnd("\"c) & Chr(34))
            System.Threading.Thread.Sleep(2000)
        End If
    End Sub

    '================================================================================
    '   処理概要    :   ファイル 削除（論理）
    '================================================================================
    Private Sub TSMFile_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMFile_Delete.Click
        cmsFileDelete(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Logical delete of a file, with operation number 3. FileDeleteForm gets the server index and
    ''' the full path, and the folder is listed again whatever the dialog did.
    ''' </summary>
    Private Sub cmsFileDelete(ByVal airowidx As Integer)
        Dim cFrmDel As FileDeleteForm
        Dim siFilePath As String = CStr(_dgv(7, airowidx).Value)
        Dim iURL_No As Integer = CInt(Val(CmbWebServer.Text) - 1)
        If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
            MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
            "URL No= " & iURL_No, "", _
            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
        StartupModule.Ini.Settings.ReservedNumber1 = 3
        StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

        cFrmDel = New FileDeleteForm()
        cFrmDel.SelectedIndex = iURL_No
        cFrmDel.TargetFileName = siFilePath
        cFrmDel.ShowDialog()
        cFrmDel.Dispose()
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
    End Sub

    '================================================================================
    '   処理概要    :   ファイル 物理削除
    '================================================================================
    Private Sub TSMファイル物理削除_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMファイル物理削除.Click
        cmsFilePhysicalDelete(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Physical delete of a file, with operation number 4. The Reserved fields are written before
    ''' the Yes/No prompt, so answering No still leaves them changed.
    ''' </summary>
    Private Sub cmsFilePhysicalDelete(ByVal airowidx As Integer)
        Dim siResult As Integer
        Dim siRes As String
        Dim siFilePath As String = CStr(_dgv(7, airowidx).Value)
        Dim iURL_No As Integer = CInt(Val(CmbWebServer.Text) - 1)
        siRes = CStr(0)
        If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
            MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
            "URL No= " & iURL_No, "", _
            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
        StartupModule.Ini.Settings.ReservedNumber1 = 4
        StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

        siResult = MessageBox.Show("物理削除しますか？" + vbCrLf + vbCrLf + _
                                   "File=" + siFilePath + vbCrLf + vbCrLf + _
                                   "注）削除した内容は元には戻りません。", "Fonline", _
                                   System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
        If siResult <> System.Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If

        _lblStatusBas.Text = siFilePath
        LblStatusBar.Text = "削除開始"
        ' DeleteOneFile returns a numeric string, and any value ≥ 0 is treated as success. On
        ' success the parent folders of the deleted path are registered under the same server key
        ' and scheme, and the folder is listed again. On failure the grid is left as it was.
        siRes = RemoteFileOps.DeleteOneFile(iURL_No, siFilePath, True, Nothing, LblStatusBar)
        If CDbl(siRes) >= 0 Then
            siRes = CStr(PathRegistry.RegisterParentFolders(StartupModule.Ini.Settings.ReservedText1, StartupModule.Ini.Settings.ReservedText3, siFilePath))
            MessageBox.Show("物理削除  完了" + vbCrLf, "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
            _lblStatusBas.Text = ""
            LblStatusBar.Text = ""
        Else
            MessageBox.Show("物理削除  失敗" + vbCrLf, "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            LblStatusBar.Text = "削除失敗"
        End If
    End Sub

    '================================================================================
    '   処理概要    :   過去＆削除 戻し
    '================================================================================
    Private Sub TSMBackFileDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMBackFileDownLoad.Click
        cmsBackFileDownload(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Opens the restore dialog for one file, with operation number 2, passing the server index and
    ''' the path. The current folder is listed again afterwards.
    ''' </summary>
    Private Sub cmsBackFileDownload(ByVal airowidx As Integer)
        Dim cFrmBack As BackFileDownloadForm
        Dim siFilePath As String = CStr(_dgv(7, airowidx).Value)
        Dim iURL_No As Integer = CInt(Val(CmbWebServer.Text) - 1)
        If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
            MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
            "URL No= " & iURL_No, "", _
            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
        StartupModule.Ini.Settings.ReservedNumber1 = 2
        StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

        cFrmBack = New BackFileDownloadForm()
        cFrmBack._serverIndex = iURL_No
        cFrmBack._filePath = siFilePath
        cFrmBack.ShowDialog()
        cFrmBack.Dispose()
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
    End Sub

    Private Sub TSM上表示_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM親_上表示.Click
        ' Goes up one level. The saved row number is passed but not used.
        Dim siResult As Integer = cmcDoubleClick_FlgCheck_Parent(wbiGridSelectRowNo)
    End Sub

    Private Sub TSM再表示_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM親_再表示.Click
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
    End Sub

    Private Sub TSMルート表示_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM親_ルート表示.Click
        ' Both this menu item and the root button list the root, which also clears the
        ' breadcrumbs.
        sbShowFileList("")
    End Sub

    Private Sub BtnRootDisp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRootDisp.Click
        sbShowFileList("")
    End Sub

    '================================================================================
    '   処理概要    :   フォルダ ダウンロード
    '================================================================================
    Private Sub TSMFolder_DownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMFolder_DownLoad.Click
        cmsFolderDownload(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Downloads a whole folder. The path is the full breadcrumb path, from bueMakeUpFullPath, plus
    ''' the folder name, normalized. At the root the name alone is used: a name with a colon becomes
    ''' "c:\", and any other name gets a UNC prefix, as in "\\srv\".
    ''' </summary>
    Private Sub cmsFolderDownload(ByVal airowidx As Integer)
        Dim siResult As Integer
        Dim sFolder As String
        Dim siBasePath As String
        Dim siFolderPath As String
        Dim iURL_No As Integer
        Dim siLocate As Integer
        Try
            sFolder = CStr(_dgv(1, airowidx).Value)
            siBasePath = bueMakeUpFullPath(shbButtonAreaInfo.Length - 1)
            siFolderPath = ""
            If siBasePath = "" Then
                siFolderPath = wchFPathConv.NormalizePath(sFolder + "\")
            Else
                siFolderPath = wchFPathConv.NormalizePath(siBasePath + "\" + sFolder + "\")
            End If

            'ルート表示中の場合
            If shbButtonAreaInfo.Length = 0 Then
                siLocate = sFolder.IndexOf(":")
                If siLocate >= 0 Then
                    siFolderPath = sFolder + "\"
                Else
                    siFolderPath = "\\" + sFolder + "\"
                End If
            End If

            ' The server index is checked before the Reserved fields are written. Operation number
            ' 2 is then used for the folder restore. Any exception in this method appears as a
            ' folder-download failure box with its message.
            iURL_No = CInt(Val(CmbWebServer.Text) - 1)
            If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
                MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
                "URL No= " & iURL_No, "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
            StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
            StartupModule.Ini.Settings.ReservedNumber1 = 2
            StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

            siResult = 0
            siResult = FolderActions.RestoreFolderFiles(iURL_No, siFolderPath, _lblStatusBas, LblStatusBar)
        Catch ex As Exception
            MessageBox.Show("フォルダダウンロード 失敗" + vbCrLf + vbCrLf + ex.Message, "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
        End Try
    End Sub

    '================================================================================
    '   処理概要    :   フォルダサイズ調査
    '================================================================================
    Private Sub TSpMフォルダサイズ調査_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSpMフォルダサイズ調査.Click
        cmsFolderSize(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Asks the server for the folder's live size and its backup size, both returned by reference,
    ''' and shows them only when the scan returns more than 0. The root-level path rule is the same
    ''' as for folder download.
    ''' </summary>
    Private Sub cmsFolderSize(ByVal airowidx As Integer)
        Dim lFileSize As Long = 0
        Dim lBackSize As Long = 0
        Dim siResult As Integer
        Dim sFolder As String = CStr(_dgv(1, airowidx).Value)
        siResult = 0
        Dim siFileSizeText As String
        Dim siBackSizeText As String
        Dim siFolderPath As String = wchFPathConv.NormalizePath(bueMakeUpFullPath(shbButtonAreaInfo.Length - 1) + "\" + sFolder + "\")
        Dim siTotalSizeText As String
        Dim iURL_No As Integer
        Dim siLocate As Integer

        'ルート表示中の場合
        If shbButtonAreaInfo.Length = 0 Then
            siLocate = sFolder.IndexOf(":")
            If siLocate >= 0 Then
                siFolderPath = sFolder + "\"
            Else
                siFolderPath = "\\" + sFolder + "\"
            End If
        End If

        iURL_No = CInt(Val(CmbWebServer.Text) - 1)
        If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
            MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
            "URL No= " & iURL_No, "", _
            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        siFileSizeText = ""
        siBackSizeText = ""
        siTotalSizeText = ""
        siResult = WebFolderScanner.ScanFolderTotals(iURL_No, siFolderPath, lFileSize, lBackSize, _lblStatusBas, LblStatusBar)
        If siResult > 0 Then
            Dim siSize As Integer
            ' A file size above 1,048,576 bytes switches all three figures to MB, and CInt rounds
            ' each one. Example: 3,500,000 and 600,000 bytes show as 3 MB, 1 MB and a total of 4
            ' MB (3.34, 0.57 and 3.91 before rounding). Smaller sizes are shown in KB.
            If lFileSize > 1048576 Then
                siSize = CInt(lFileSize / 1048576)
                siFileSizeText = siSize.ToString("#,0") + " Mb"
                siSize = CInt(lBackSize / 1048576)
                siBackSizeText = siSize.ToString("#,0") + " Mb"
                siSize = CInt((lFileSize + lBackSize) / 1048576)
                siTotalSizeText = siSize.ToString("#,0") + " Mb"
            Else
                siSize = CInt(lFileSize / 1024)
                siFileSizeText = siSize.ToString("#,0") + " Kb"
                siSize = CInt(lBackSize / 1024)
                siBackSizeText = siSize.ToString("#,0") + " Kb"
                siSize = CInt((lFileSize + lBackSize) / 1024)
                siTotalSizeText = siSize.ToString("#,0") + " Kb"
            End If
            MessageBox.Show("オンラインストレージ" + vbCrLf + _
                            "フォルダサイズ調査" + vbCrLf + vbCrLf + _
                            "ファイルサイズ= " + siFileSizeText + vbCrLf + _
                            "削除＆過去履歴= " + siBackSizeText + vbCrLf + vbCrLf + _
                            "合計サイズ= " + siTotalSizeText + vbCrLf + vbCrLf + _
                            "フォルダ= " + siFolderPath, "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End If
    End Sub

    '================================================================================
    '   処理概要    :   フォルダ 削除（論理）
    '================================================================================
    Private Sub TSMFolder_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMFolder_Delete.Click
        cmsFolderDelete(wbiGridSelectRowNo)
    End Sub

    ''' <summary>
    ''' Logical delete of a folder, with operation number 3, through DeleteFolderLogical. The
    ''' current folder is listed again. Every exception is dropped silently, so a failure only shows
    ''' as an unchanged listing.
    ''' </summary>
    Private Sub cmsFolderDelete(ByVal airowidx As Integer)
        Dim siResult As Integer
        Dim sFolder As String
        Dim siFolderPath As String
        Dim iURL_No As Integer
        Dim siLocate As Integer
        Try
            sFolder = CStr(_dgv(1, airowidx).Value)
            siFolderPath = wchFPathConv.NormalizePath(bueMakeUpFullPath(shbButtonAreaInfo.Length - 1) + "\" + sFolder + "\")

            'ルート表示中の場合
            If shbButtonAreaInfo.Length = 0 Then
                siLocate = sFolder.IndexOf(":")
                If siLocate >= 0 Then
                    siFolderPath = sFolder + "\"
                Else
                    siFolderPath = "\\" + sFolder + "\"
                End If
            End If

            iURL_No = CInt(Val(CmbWebServer.Text) - 1)
            If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
                MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
                "URL No= " & iURL_No, "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
            StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
            StartupModule.Ini.Settings.ReservedNumber1 = 3
            StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

            siResult = 0
            siResult = FolderActions.DeleteFolderLogical(iURL_No, siFolderPath, _lblStatusBas, LblStatusBar)
            sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
        Catch ex As Exception
        End Try
    End Sub

    '================================================================================
    '   処理概要    :   フォルダ 物理削除
    '================================================================================
    Private Sub TSpM物理削除_フォルダ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSpM物理削除_フォルダ.Click
        ' Physical delete of a folder, with operation number 4. It reads the saved right-click row
        ' directly and passes the scheme code from ReservedText3 to DeleteFolderPhysical as well.
        Dim siResult As Integer
        Dim sFolder As String
        Dim siFolderPath As String
        Dim iURL_No As Integer
        Dim siLocate As Integer
        Try
            sFolder = CStr(_dgv(1, wbiGridSelectRowNo).Value)
            siFolderPath = wchFPathConv.NormalizePath(bueMakeUpFullPath(shbButtonAreaInfo.Length - 1) + "\" + sFolder + "\")

            'ルート表示中の場合
            If shbButtonAreaInfo.Length = 0 Then
                siLocate = sFolder.IndexOf(":")
                If siLocate >= 0 Then
                    siFolderPath = sFolder + "\"
                Else
                    siFolderPath = "\\" + sFolder + "\"
                End If
            End If

            iURL_No = CInt(Val(CmbWebServer.Text) - 1)
            If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
                MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
                "URL No= " & iURL_No, "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            StartupModule.Ini.Settings.ReservedText1 = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
            StartupModule.Ini.Settings.ReservedText3 = cgcGetScheme()
            StartupModule.Ini.Settings.ReservedNumber1 = 4
            StartupModule.Ini.Settings.ReservedText2 = wcdStrConv.bmfGetTimeStamp()

            siResult = 0
            siResult = FolderActions.DeleteFolderPhysical(iURL_No, StartupModule.Ini.Settings.ReservedText3, siFolderPath, _lblStatusBas, LblStatusBar)
            sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))
        Catch ex As Exception
        End Try
    End Sub

    '================================================================================
    '   処理概要    :   操作メニュー ダウンロード
    '================================================================================
    Private Sub TSM操作_ダウンロード_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM操作_ダウンロード.Click
        Dim siRow As Integer
        Dim siResult As Integer
        Dim siUPDownFlg As String
        Try
            siResult = 0
            ' These three menu handlers work on the grid's current cell, not on the saved
            ' right-click row. The grid clears CurrentCell after every listing, sort and resize,
            ' so with no current cell the exception is caught and the click does nothing.
            siRow = _dgv.CurrentCell.RowIndex
            If siRow < 0 Or siRow > _dgv.RowCount - 1 Then
                Exit Sub
            End If
            siUPDownFlg = CStr(_dgv(10, siRow).Value.trim)
            ' Kind "1", the parent row, is accepted and does nothing. Folders go to folder
            ' download and files to file download.
            Select Case siUPDownFlg
                Case "1"
                Case "5"
                    cmsFolderDownload(siRow)
                Case "6"
                    cmsFileDownload(siRow)
                Case Else
                    MessageBox.Show("ファイル、フォルダ判定 エラー 選択行=" & siRow & vbCrLf & vbCrLf + _
                        "FG= " + siUPDownFlg, "", _
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    '================================================================================
    '   処理概要    :   操作メニュー 削除
    '================================================================================
    Private Sub TSM操作_削除_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM操作_削除.Click
        Dim siRow As Integer
        Dim siResult As Integer
        Dim siUPDownFlg As String
        Try
            siResult = 0
            siRow = _dgv.CurrentCell.RowIndex
            If siRow < 0 Or siRow > _dgv.RowCount - 1 Then
                Exit Sub
            End If
            siUPDownFlg = CStr(_dgv(10, siRow).Value.trim)
            ' Delete from the operations menu: folders are deleted logically and files through the
            ' file delete dialog.
            Select Case siUPDownFlg
                Case "1"
                Case "5"
                    cmsFolderDelete(siRow)
                Case "6"
                    cmsFileDelete(siRow)
                Case Else
                    MessageBox.Show("ファイル、フォルダ判定 エラー 選択行=" & siRow & vbCrLf & vbCrLf + _
                        "FG= " + siUPDownFlg, "", _
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    '================================================================================
    '   処理概要    :   操作メニュー 過去＆削除 戻し
    '================================================================================
    Private Sub TSM操作_過去戻し_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM操作_過去戻し.Click
        Dim siRow As Integer
        Dim siResult As Integer
        Dim siUPDownFlg As String
        Try
            siResult = 0
            siRow = _dgv.CurrentCell.RowIndex
            If siRow < 0 Or siRow > _dgv.RowCount - 1 Then
                Exit Sub
            End If
            siUPDownFlg = CStr(_dgv(10, siRow).Value.trim)
            ' Only files have a restore action. Parent and folder rows do nothing.
            Select Case siUPDownFlg
                Case "1"
                Case "5"
                Case "6"
                    cmsBackFileDownload(siRow)
                Case Else
                    MessageBox.Show("ファイル、フォルダ判定 エラー 選択行=" & siRow & vbCrLf & vbCrLf + _
                        "FG= " + siUPDownFlg, "", _
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TSM予約取消_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM予約取消.Click
        Dim iRes As Integer

        ' Opens the reservation-cancel dialog on the log connection. The helper always returns 1,
        ' so the If has no effect.
        iRes = cfn_OP_FLFM()
        If iRes > 0 Then
        End If

    End Sub

    '予約取消画面
    Private Function cfn_OP_FLFM() As Integer

        Dim ciFrmForm As New ReservationDeleteForm
        ciFrmForm.Connection = AppGlobals.LogConnection
        ciFrmForm.ShowDialog()
        ciFrmForm.Dispose()
        Return 1
    End Function

    '****************************************************************
    '
    '    処理概要  ：フォルダの状況を確認
    '
    '****************************************************************
    Private Sub TSMフォルダ確認_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMフォルダ確認.Click

        Dim siResult As Integer
        Dim finfo1() As WebDavClient.RemoteEntry
        Dim wksFPath As String
        Dim wsprotocol_Prj_Code_PIC As String
        Dim iURL_No As Integer
        Dim WaURL2 As String
        Dim siFile As ListLookupForm
        Dim finf2 As String

        Try
            ' Lists the server-side backup folder for the current breadcrumb path and shows the
            ' entries, as CSV built by BuildDetailedCsv, in ListLookupForm. Any exception is
            ' dropped silently.
            finfo1 = New WebDavClient.RemoteEntry(-1) {}

            '--------------------------------------
            'URL　確認 
            '--------------------------------------
            iURL_No = CInt(Val(CmbWebServer.Text) - 1)
            If iURL_No < 0 Or iURL_No > AppGlobals.ServerCount - 1 Then
                MessageBox.Show("URL 番号の不正です。" + vbCrLf + vbCrLf + _
                "URL No= " & iURL_No, "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            '----------------------------------
            'パス情報作成
            '----------------------------------
            wksFPath = bueMakeUpFullPath(shbButtonAreaInfo.Length - 1)
            wsprotocol_Prj_Code_PIC = cgcGetScheme()
            siResult = 0

            ' Replaces the shared AppGlobals.WebClient with a new client for the selected server.
            AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(iURL_No), "", "", "", False)
            WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
            AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath
            ' The remote path is the server's backup folder followed by the current path, in "/"
            ' form.
            WaURL2 = wcfFileDir.CollapseSeparators("/" + StartupModule.Ini.Settings.Servers(iURL_No).BackupSuffix.Trim + "/" + AppGlobals.WebClient.NormalizePath(wksFPath), "/")

            'ファイルリスト取得
            siResult = AppGlobals.WebClient.FetchEntries(WaURL2, finfo1, LblStatusBar, True)

            '不具合
            If siResult < 0 Then
                MessageBox.Show("ファイルリスト 取得失敗" + vbCrLf + vbCrLf + _
                AppGlobals.WebClient.LastErrorMessage + vbCrLf + vbCrLf + "", "", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

            finf2 = AppGlobals.WebClient.BuildDetailedCsv(finfo1, True)

            'データ表示
            siFile = New ListLookupForm
            siFile.ShowSelectionDialog(finf2, Nothing, 0, "", 0, 0)
            siFile.Dispose()

        Catch ex As Exception
        End Try


    End Sub

    '**************************************************
    '   ファイル一覧取込
    '**************************************************
    Private Sub TSMファイル一覧取込_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMファイル一覧取込.Click
        Dim siResult As Integer
        ' The root is listed afterwards whatever the import returned.
        siResult = cfnFileListImport()

        sbShowFileList("")


    End Sub

    Private Function cfnFileListImport() As Integer
        Dim WaURL As String
        Dim iURL_No As Integer
        Dim strLine1 As String
        Dim fileinfo2 As Integer
        Dim start2Time As Integer
        Dim end2Time As Integer

        Try
            ' Replaces the local file records for the selected server with a fresh copy read from
            ' the server's RootFolder. The confirmation box defaults to No. Returns 0 on No or on
            ' a negative sync result, 1 on success and −1 on an exception.
            iURL_No = CInt(Val(CmbWebServer.Text) - 1)

            '********************************************
            '　ファイル管理情報を取込＋保存
            '********************************************
            strLine1 = ""
            fileinfo2 = 0

            '確認ボックス
            Dim r As DialogResult = MessageBox.Show( _
                  "Web より、ファイル管理情報を読込ますか？" + vbCrLf + vbCrLf + _
                   "注）現在の管理情報は、削除されます。", _
                   "", _
                   MessageBoxButtons.YesNo, _
                   MessageBoxIcon.Question, _
                   MessageBoxDefaultButton.Button2)
            If r = DialogResult.Yes Then
            Else
                '           処理終了
                Return 0
            End If

            '*************************
            '現在の管理情報を削除
            '*************************
            WaURL = wcfFileDir.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(iURL_No).BasePath)
            ' Records are deleted before the sync starts, so a sync that returns a negative value
            ' returns 0 with the old records already gone.
            fileinfo2 = FileTransferModule.DeleteDavRecords(WaURL)

            '秒数表示
            start2Time = Environment.TickCount And Integer.MaxValue

            strLine1 = "/" + StartupModule.Ini.Settings.Servers(iURL_No).RootFolder
            fileinfo2 = FolderSyncService.SyncFolderEntry(iURL_No, AppGlobals.MainConnection, strLine1, _lblStatusBas, LblStatusBar, False)
            If fileinfo2 < 0 Then
                Return 0
            End If

            end2Time = Environment.TickCount And Integer.MaxValue
            sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))

            MessageBox.Show("DAV010 戻し完了 時間=" & (end2Time - start2Time), "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

            _lblStatusBas.Text = ""
            LblStatusBar.Text = ""
            Return 1

        Catch ex As Exception
            _lblStatusBas.Text = ""
            LblStatusBar.Text = ""
            Return -1
        End Try
    End Function

    '================================================================================
    '   処理概要    :   表示切替
    '   
    '================================================================================
    Private Sub gmcFromOnOff(ByVal ab As Boolean)
        'e表示＆非表示
        wbeReEntry = ab
        ' Enables or disables the main menu, the root button and both combo boxes together. It
        ' also sets wbeReEntry, which decides whether FormClosing prompts and saves.
        Me.MSpMain.Enabled = ab
        Me.BtnRootDisp.Enabled = ab
        Me.CmbWebServer.Enabled = ab
        Me.CmbProjC.Enabled = ab
    End Sub

    '================================================================================
    '   処理概要    :   バックアップ（テスト）
    '   
    '================================================================================
    Private Sub TSMバックアップ_随時_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMバックアップ_随時.Click
        ' The backup runs on the UI thread while the controls are disabled, and they are enabled
        ' again only after it returns.
        gmcFromOnOff(False)
        Dim isResult As Integer

        isResult = subPseudoEmergencySend()
        gmcFromOnOff(True)

    End Sub

    '================================================================================
    '   処理概要    :   バックアップ（別プログラム）
    '   
    '================================================================================
    Private Sub TSMバックアップ_バックグランド_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMバックアップ_別EXE.Click
        ' Runs the backup in a separate process of this same assembly with "/BK /EM", after the
        ' ten-character password check and a Yes answer. The UI thread then sleeps for 2 seconds.
        Dim exePath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim siResult As Integer
        Dim Argument As String = "/BK /EM"

        If StartupModule.Ini.Settings.UserPassword.Length < 10 Then
            MessageBox.Show("＜＜  Fonline  ＞＞" & vbCrLf & vbCrLf & _
                            "エラー" & vbCrLf & _
                            "まだ、パスワードが登録されていないので、処理を中止します。" & vbCrLf & vbCrLf & "", "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        siResult = MessageBox.Show("バックグラウンドで、バックアップ作業を行います。" & vbCrLf & vbCrLf & _
                                   "作業中は、右下のタスクトレーに、" & vbCrLf & _
                                   "上矢印アイコンが表示されます。" & vbCrLf, "", _
                                   System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Information)
        If siResult <> System.Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If

        System.Diagnostics.Process.Start(exePath, Argument)
        System.Threading.Thread.Sleep(2000)

    End Sub
    '================================================================================
    '   処理概要    :   バックアップ（テスト）
    '
    '================================================================================
    Private Function subPseudoEmergencySend() As Integer

        ' Interactive backup. Counters filled by reference report bytes sent, total local bytes,
        ' file count, error count and error text. It returns −1 when the password is shorter than
        ' ten characters, 0 when settings are missing or the user answers No, the worker's own
        ' result when that is −99998 or lower, and 1 otherwise, even when errors occurred.
        Dim siAnswer As Integer
        Dim siResult As Integer
        Dim siUpCount As Integer
        Dim siTotalSize As Long
        Dim siUpSize As Long
        Dim siErrMessage As String
        Dim stError As String
        Dim siErrCount As Integer = 0
        stError = ""
        siUpSize = 0
        siErrMessage = ""
        siTotalSize = 0
        siUpCount = 0

        If StartupModule.Ini.Settings.UserPassword.Length < 10 Then
            MessageBox.Show("＜＜  Fonline  ＞＞" & vbCrLf & vbCrLf & _
                            "エラー" & vbCrLf & _
                            "まだ、パスワードが登録されていないので、処理を中止します。" & vbCrLf & vbCrLf & "", "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Return (-1)
        End If

        If StartupModule.Ini.Settings.Servers(0).BasePath.Trim = "" Then
            MessageBox.Show("＜＜ 接続環境 設定エラー   ＞＞" & vbCrLf & vbCrLf & _
                            "まだ、環境設定が行われていません。" & vbCrLf & _
                            "接続先サーバが未設定です。" & vbCrLf + vbCrLf & _
                            "まず、環境設定を行って下さい。" + vbCrLf + vbCrLf + _
                            "メニューバー --> オプション  -->詳細設定" _
                            , "" _
                            , MessageBoxButtons.OK _
                            , MessageBoxIcon.Stop)
            Return (0)
        End If

        ' Reached only by a password of ten or more characters that are all spaces, because
        ' shorter ones already returned −1.
        If StartupModule.Ini.Settings.UserPassword.Trim = "" Then
            MessageBox.Show("＜＜ 接続環境 設定エラー   ＞＞" & vbCrLf & vbCrLf & _
                            "まだ、環境設定が行われていません。" & vbCrLf & _
                            "データ暗号化用パスワードが未設定です。" & vbCrLf + vbCrLf & _
                            "まず、環境設定を行って下さい。" + vbCrLf + vbCrLf + _
                            "メニューバー --> オプション  -->詳細設定" _
                            , "" _
                            , MessageBoxButtons.OK _
                            , MessageBoxIcon.Stop)
            Return (0)
        End If

        siAnswer = MessageBox.Show("詳細設定の登録内容で" + vbCrLf + _
                                   "ファイルのバックアップを開始します。" + vbCrLf + vbCrLf + _
                                   "よろしいですか？" + vbCrLf + vbCrLf + _
                                   "注意）処理には、時間がかかる可能性があります。" + vbCrLf + vbCrLf + "", "", _
                                   System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
        If siAnswer <> System.Windows.Forms.DialogResult.Yes Then
            Return (0)
        End If


        Dim srStartTime As Integer = Environment.TickCount And Integer.MaxValue  '秒数表示、Durationを算出
        Dim srElapsed As Integer

        '**************************************************
        ' クリティカルデータ送信
        '   siUpSize        送信サイズ
        '   siTotalSize     総容量
        '   siUpCount       件数
        '   siErrCount      失敗件数
        '   stError         エラー内容
        '**************************************************
        siResult = FolderHelpers.SendCriticalData(siUpSize _
                                     , siTotalSize _
                                     , siUpCount _
                                     , siErrCount _
                                     , stError _
                                     , _lblStatusBas _
                                     , LblStatusBar)

        srElapsed = (Environment.TickCount And Integer.MaxValue) - srStartTime
        ' A result of −99998 or lower returns at once, with no log entry and no message box.
        If siResult <= -99998 Then
            Return siResult
        End If

        ' With errors, a level-3 report is logged, a search hint is written to the error log and
        ' the error log is shown. Otherwise a level-0 report with the byte count and the elapsed
        ' milliseconds is logged.
        If siErrCount > 0 Then
            StartupModule.Log.Report(3, "バックアップ処理", _
                                 "エラーが発生しました。エラー件数=" + CStr(siErrCount) + "  処理時間= " + CStr(srElapsed) + " ms")

            ' ダイアログ表示
            siErrMessage = "◆★ バックアップ中に、エラーが発生しました。 ★◆" + vbCrLf
            siErrMessage = siErrMessage + "     エラー件数=" + CStr(siErrCount) + vbCrLf

            siErrMessage = siErrMessage + " ◆>   又は  ★★>  で、エラー場所を検索して下さい。 "

            'ログファイル作成
            StartupModule.Log.WriteError(siErrMessage)

            ' ファイルログファイルを開く
            StartupModule.Log.ShowErrors(-1, "")

        Else

            StartupModule.Log.Report(0, _
                                "バックアップ処理  正常終了。" + _
                                "エラー件数=" + CStr(siErrCount) + _
                                "  UpSize= " + siUpSize.ToString("n0") + " Byte" + _
                                "  処理時間= " + CStr(srElapsed) + " ms", _
                                "")

        End If

        ' The success box appears only when no errors occurred, and shows whole seconds: 12,345 ms
        ' appears as 12 s.
        If siErrCount <= 0 Then
            MessageBox.Show("バックアップに成功しました。" + vbCrLf + _
                            "送信サイズ= " + siUpSize.ToString("#,0") + " Byte " + vbCrLf + _
                            "送信件数  = " + siUpCount.ToString("#,0") + " 件 " + vbCrLf + _
                            "処理時間  = " + CStr(Int(srElapsed / 1000)) + _
                            " s" + vbCrLf + _
                            "ローカル総サイズ  = " + siTotalSize.ToString("#,0") + " Byte ", _
                            "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End If

        Return (1)


    End Function
    '===============================================================================
    '
    '        処理概要  ：随時アップロード
    '                    アップエリアに、Drag & Drop された場合
    '
    '===============================================================================
    Private Sub Form1_DragDrop(ByVal sender As Object, _
                               ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop

        'ファイル属性を得る
        Dim str() As String = CType( _
            e.Data.GetData(DataFormats.FileDrop), String())

        ' Queues dropped files for upload. The whole drop is refused if any path starts with the
        ' download folder or the system work folder text. Example: with a download folder of
        ' "D:\dl", a dropped "D:\dl\a.txt" cancels the drop.
        Dim iiURL_No As Integer = 0
        Dim iiIndex As Integer
        Dim siUrlNo As Integer
        Dim siLogindex As Integer

        If StartupModule.Ini.Settings.UserPassword.Length < 10 Then
            MessageBox.Show("＜＜  Fonline  ＞＞" & vbCrLf & vbCrLf & _
                            "エラー" & vbCrLf & _
                            "まだ、パスワードが登録されていないので、処理を中止します。" & vbCrLf & vbCrLf & "", "", _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Exit Sub
        End If

        '***************************************************
        ' 対象外ファイル（フォルダ配下）
        ' 　・ダウンロードフォルダ
        ' 　・システム作業フォルダ  ＞＞ アップロード不可 
        '***************************************************
        For iiIndex = 0 To str.Length - 1
            If str(iiIndex).IndexOf(AppGlobals.DownloadFolder.Trim) = 0 Then
                MessageBox.Show("ダウンロードフォルダのファイルは" + vbCrLf + _
                                "アップロードできません。" + vbCrLf + vbCrLf + _
                                str(iiIndex) + vbCrLf, "", _
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If
            If str(iiIndex).IndexOf(AppGlobals.WorkFolder.Trim) = 0 Then
                MessageBox.Show("システム作業フォルダのファイルは" + vbCrLf + _
                                "アップロードできません。" + vbCrLf + vbCrLf + _
                                str(iiIndex) + vbCrLf, "", _
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                Exit Sub
            End If

        Next

        'URL数分の処理
        For siUrlNo = 0 To AppGlobals.ServerCount - 1
            For siLogindex = 0 To str.Length - 1
                iiURL_No = FileUploader.RegisterUploadFile(siUrlNo _
                                       , StartupModule.Ini.Settings.Servers(siUrlNo).BasePath _
                                       , str(siLogindex) _
                                       , LblStatusBar)

            Next
        Next

        'アップ　管理表示更新
        Timer1.Interval = 500
        ' The actual upload happens in Timer1_Tick 500 ms later, outside the drop event.
        Timer1.Start()

    End Sub
    Private Sub Form1_DragEnter(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter

        'ドラッグされているデータ形式を調べ、ファイルのときはコピーとする
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            ' Only file drops get the Copy effect. Any other format keeps the None effect, so
            ' DragDrop is not raised for it.
            e.Effect = DragDropEffects.Copy

        End If

    End Sub

    '================================================================================
    '   処理概要    :   随時アップロード実行タイマー
    '   
    '================================================================================
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' One-shot upload pass. It resets the shared upload name and count, then calls
        ' UploadWithRetry for each server in index order. A negative result stops the loop, so
        ' later servers are skipped. The folder is listed again and the completion text is shown
        ' in both cases.
        Dim iIRet As Integer = 0
        Dim iILoop As Integer

        'タイマー停止
        Timer1.Stop()

        '随時アップロード
        AppGlobals.CurrentUploadName = ""
        AppGlobals.UploadedCount = 0
        For iILoop = 0 To AppGlobals.ServerCount - 1
            iIRet = FileUploader.UploadWithRetry(iILoop _
                                , StartupModule.Ini.Settings.Servers(iILoop).BasePath _
                                , StartupModule.Ini.Settings.IconExcludeMask _
                                , StartupModule.Ini.Settings.IconMatchMask _
                                , _lblStatusBas _
                                , LblStatusBar)

            If iIRet < 0 Then
                Exit For
            End If

        Next

        '表示パス情報
        sbShowFileList(bueMakeUpConPath(shbButtonAreaInfo.Length - 1))

        _lblStatusBas.Text = "アップデート  完了"
        LblStatusBar.Text = ""
    End Sub



    '================================================================================
    '   処理概要    :   詳細設定
    '   
    '================================================================================
    Private Sub link詳細設定_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM詳細設定.Click

        ' When a system password is set, asks for it before the detailed settings open. Cancelling
        ' resets the failure count to 0, and a wrong entry adds one and records the time. Example:
        ' a third failure at second 100 blocks entry at 200, because 100 < 180, and allows it at
        ' 281, when the count goes back to 0.
        Dim FrmMn As MainForm2
        Dim strWork As String = ""

        If StartupModule.Ini.Settings.SysPassword.Trim <> "" Then
            Dim FrmPas As PasswordForm
            If wbiLockPassCount >= 3 Then
                Dim ilk_Count As Integer = CInt(wcdStrConv.bntGetSecondsNo(DateTime.Now))
                If (ilk_Count - wbiLockErTime) < 180 Then
                    MessageBox.Show("３回 連続 パスワードを間違えたので、" & vbCrLf & vbCrLf & "３分間ログイン出来ません。" _
                                    , "" _
                                    , MessageBoxButtons.OK _
                                    , MessageBoxIcon.Stop)
                    Exit Sub
                End If
                wbiLockPassCount = 0
            End If

            'パスワードエリア
            FrmPas = New PasswordForm()
            FrmPas.ShowDialog()

            If FrmPas.IsConfirmed > 0 Then
                strWork = FrmPas.EnteredPassword.Trim
                ' The entered text is trimmed and compared with the stored system password trimmed
                ' and upper-cased.
                If strWork <> StartupModule.Ini.Settings.SysPassword.Trim.ToUpper Then
                    MessageBox.Show("パスワードが違います！" _
                                    , "" _
                                    , MessageBoxButtons.OK _
                                    , MessageBoxIcon.Stop)
                    FrmPas.Dispose()
                    wbiLockPassCount = wbiLockPassCount + 1
                    wbiLockErTime = CInt(wcdStrConv.bntGetSecondsNo(DateTime.Now))
                    Exit Sub
                End If
            Else
                wbiLockPassCount = 0
                FrmPas.Dispose()
                Exit Sub
            End If
            FrmPas.Dispose()
        End If

        ' This window is hidden while the settings form is open modally, and shown again once that
        ' form is disposed.
        Me.Hide()


        FrmMn = New MainForm2()
        FrmMn.ShowDialog()
        FrmMn.Dispose()
        Me.Show()

    End Sub

    '================================================================================
    '   処理概要    :   マニュアル　説明書
    '   
    '================================================================================
    Private Sub TSMマニュアル_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMマニュアル.Click
        ' The manual is expected next to the executable and is opened through Explorer. If it is
        ' missing, the expected path is shown in a warning box.
        Dim openFile As String = Application.StartupPath + "\_FonlineDB_Manual.pdf"

        If System.IO.File.Exists(openFile) Then
            System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & openFile & Chr(34))
        Else
            MessageBox.Show("説明書のファイルがありません。" & vbCrLf & vbCrLf & openFile, _
                            "エラーメッセージ", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Exclamation)
        End If
    End Sub

    '================================================================================
    '  管理データ　アップロード
    '================================================================================
    Private Sub TSM管理DBアップ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM管理DBアップ.Click
        Dim siKind As Integer = 0
        Dim iSiReult As Integer
        ' Uploads the management data with kind 0. The status label shows progress and the result
        ' is not used. This menu item is hidden in Load.
        iSiReult = OnlineDbUploader.UploadManagementDb(siKind, LblStatusBar)
    End Sub
    '================================================================================
    '   処理概要    :  管理データ　ダウンロード
    '   
    '================================================================================
    Private Sub TSM管理DBダウン_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM管理DBダウン.Click
        Dim siKind As Integer = 0
        Dim Res As Integer
        ' Downloads the management data with kind 0. This menu item is also hidden in Load.
        Res = OnlineDbUploader.DownloadManagementDb(siKind, LblStatusBar)
    End Sub

    '================================================================================
    '   処理概要    :   アイコン作成
    '   
    '================================================================================
    Private Sub TSMアイコン作成_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMアイコン作成.Click

        Dim oo As String

        ' Creates a shortcut to this executable named after the assembly with "_.lnk" appended.
        oo = System.Windows.Forms.Application.StartupPath + "\" + My.Application.Info.AssemblyName + ".exe"

        'デスクトップアイコン作成
        wchFPathConv.CreateShortcut(oo, My.Application.Info.AssemblyName + "_.lnk", 1, "", "", "")
    End Sub

    '================================================================================
    '   処理概要    :   解除キー登録
    '   
    '================================================================================
    Private Sub TSM解除キー登録_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM解除キー登録.Click
        ' The result of the key registration becomes the application-wide licensed flag.
        StartupModule.IsLicensed = LicenseInfo.RegisterKey("", "")
    End Sub

    '================================================================================
    '   処理概要    :   ダウンロードフォルダ　を開く
    '   
    '================================================================================
    Private Sub TSMダウンロードフォルダ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMダウンロードフォルダ.Click
        ' Opens the download folder, without its trailing "\", in Explorer. The UI thread then
        ' sleeps for 2 seconds.
        System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & AppGlobals.DownloadFolder.TrimEnd("\"c) & Chr(34))

        System.Threading.Thread.Sleep(2000)

    End Sub
    '================================================================================
    '   処理概要    :   ログフォルダを開く
    '   
    '================================================================================
    Private Sub 作業フォルダ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM作業フォルダ.Click
        ' Opens the log folder in Explorer. This menu item has the same 2-second sleep as the
        ' download-folder item.
        System.Diagnostics.Process.Start("EXPLORER.EXE", Chr(34) & AppGlobals.LogFolder.TrimEnd("\"c) & Chr(34))

        System.Threading.Thread.Sleep(2000)

    End Sub
    Private Sub Btn終了_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM終了.Click
        ' The menu exit goes through Close, so FormClosing's confirmation and settings save still
        ' apply.
        Me.Close()
    End Sub

End Class
