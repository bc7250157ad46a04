<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.LblStatusBar = New System.Windows.Forms.Label()
        Me.Btn終了 = New System.Windows.Forms.Button()
        Me.MSpMain = New System.Windows.Forms.MenuStrip()
        Me.TSM編集 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMUpDownStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMログ表示 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSM操作_ダウンロード = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM操作_削除 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM操作_過去戻し = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSM予約取消 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMフォルダ確認 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMファイル一覧取込 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSMダウンロードフォルダ = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM作業フォルダ = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSM終了 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM再表示2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMバッチアップロード = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMバックアップ_別EXE = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMバックアップ_随時 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMOption = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM詳細設定 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMマニュアル = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSM管理DBアップ = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM管理DBダウン = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSMアイコン作成 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM解除キー登録 = New System.Windows.Forms.ToolStripMenuItem()
        Me._dgv = New System.Windows.Forms.DataGridView()
        Me.CmbWebServer = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.LblSystemTitle = New System.Windows.Forms.Label()
        Me.CmbProjC = New System.Windows.Forms.ComboBox()
        Me.CMSRightButtons_File = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSMFile_DownLoad = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMFile_Delete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSMBackFileDownLoad = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMファイル物理削除 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMSRightButtons_Folder = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSMFolder_DownLoad = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSpMフォルダサイズ調査 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMFolder_Delete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSpM物理削除_フォルダ = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMSRightButtons_親 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TSM親_上表示 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM親_再表示 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM親_ルート表示 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Chk削除も表示 = New System.Windows.Forms.CheckBox()
        Me._lblStatusBas = New System.Windows.Forms.Label()
        Me.BtnRootDisp = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Lbl随時アップロード = New System.Windows.Forms.Label()
        Me.Pnl_Path = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LblSizeTest = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.MSpMain.SuspendLayout()
        CType(Me._dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CMSRightButtons_File.SuspendLayout()
        Me.CMSRightButtons_Folder.SuspendLayout()
        Me.CMSRightButtons_親.SuspendLayout()
        Me.SuspendLayout()
        '
        'LblStatusBar
        '
        Me.LblStatusBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblStatusBar.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LblStatusBar.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblStatusBar.ForeColor = System.Drawing.Color.Blue
        Me.LblStatusBar.Location = New System.Drawing.Point(4, 293)
        Me.LblStatusBar.Name = "lblStatusBar"
        Me.LblStatusBar.Size = New System.Drawing.Size(482, 14)
        Me.LblStatusBar.TabIndex = 2065
        Me.LblStatusBar.Text = "12345678"
        Me.LblStatusBar.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Btn終了
        '
        Me.Btn終了.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn終了.Location = New System.Drawing.Point(486, 273)
        Me.Btn終了.Name = "Btn終了"
        Me.Btn終了.Size = New System.Drawing.Size(43, 37)
        Me.Btn終了.TabIndex = 2195
        Me.Btn終了.TabStop = False
        Me.Btn終了.Text = "終了"
        Me.Btn終了.UseVisualStyleBackColor = True
        '
        'MSpMain
        '
        Me.MSpMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM編集, Me.TSM再表示2, Me.TSMバッチアップロード, Me.TSMOption})
        Me.MSpMain.Location = New System.Drawing.Point(0, 0)
        Me.MSpMain.Name = "MSpMain"
        Me.MSpMain.Size = New System.Drawing.Size(531, 26)
        Me.MSpMain.TabIndex = 2196
        Me.MSpMain.Text = "MenuStrip1"
        '
        'TSM編集
        '
        Me.TSM編集.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMUpDownStop, Me.TSMログ表示, Me.ToolStripSeparator3, Me.TSM操作_ダウンロード, Me.TSM操作_削除, Me.TSM操作_過去戻し, Me.ToolStripSeparator5, Me.TSM予約取消, Me.TSMフォルダ確認, Me.TSMファイル一覧取込, Me.ToolStripSeparator6, Me.TSMダウンロードフォルダ, Me.TSM作業フォルダ, Me.ToolStripSeparator4, Me.TSM終了})
        Me.TSM編集.Name = "TSM編集"
        Me.TSM編集.Size = New System.Drawing.Size(44, 22)
        Me.TSM編集.Text = "操作"
        '
        'TSMUpDownStop
        '
        Me.TSMUpDownStop.Name = "TSMUpDownStop"
        Me.TSMUpDownStop.Size = New System.Drawing.Size(228, 22)
        Me.TSMUpDownStop.Text = "Up Down 処理停止"
        Me.TSMUpDownStop.ToolTipText = "Up Down 処理停止"
        '
        'TSMログ表示
        '
        Me.TSMログ表示.Name = "TSMログ表示"
        Me.TSMログ表示.Size = New System.Drawing.Size(228, 22)
        Me.TSMログ表示.Text = "送受信ログ表示"
        Me.TSMログ表示.ToolTipText = "送受信ログを参照します。"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(225, 6)
        '
        'TSM操作_ダウンロード
        '
        Me.TSM操作_ダウンロード.Name = "TSM操作_ダウンロード"
        Me.TSM操作_ダウンロード.Size = New System.Drawing.Size(228, 22)
        Me.TSM操作_ダウンロード.Text = "ダウンロード"
        Me.TSM操作_ダウンロード.ToolTipText = "選択されたフォルダ、又は、ファイルをダウンロードします。"
        '
        'TSM操作_削除
        '
        Me.TSM操作_削除.Name = "TSM操作_削除"
        Me.TSM操作_削除.Size = New System.Drawing.Size(228, 22)
        Me.TSM操作_削除.Text = "削除"
        Me.TSM操作_削除.ToolTipText = "選択されたフォルダ、又は、ファイルを論理削除します。"
        '
        'TSM操作_過去戻し
        '
        Me.TSM操作_過去戻し.Name = "TSM操作_過去戻し"
        Me.TSM操作_過去戻し.Size = New System.Drawing.Size(228, 22)
        Me.TSM操作_過去戻し.Text = "過去＆削除 戻し"
        Me.TSM操作_過去戻し.ToolTipText = "過去バージョンのファイルや、削除されたファイルを戻します。"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(225, 6)
        '
        'TSM予約取消
        '
        Me.TSM予約取消.Name = "TSM予約取消"
        Me.TSM予約取消.Size = New System.Drawing.Size(228, 22)
        Me.TSM予約取消.Text = "予約取消"
        '
        'TSMフォルダ確認
        '
        Me.TSMフォルダ確認.Name = "TSMフォルダ確認"
        Me.TSMフォルダ確認.Size = New System.Drawing.Size(228, 22)
        Me.TSMフォルダ確認.Text = "フォルダ状況確認"
        Me.TSMフォルダ確認.ToolTipText = "ストレージのフォルダの中のファイルを全て、そのまま、表示します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "分割されている状況、バックファイルの状況が確認出来ます。"
        '
        'TSMファイル一覧取込
        '
        Me.TSMファイル一覧取込.Name = "TSMファイル一覧取込"
        Me.TSMファイル一覧取込.Size = New System.Drawing.Size(228, 22)
        Me.TSMファイル一覧取込.Text = "ファイル一覧取込"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(225, 6)
        '
        'TSMダウンロードフォルダ
        '
        Me.TSMダウンロードフォルダ.Name = "TSMダウンロードフォルダ"
        Me.TSMダウンロードフォルダ.Size = New System.Drawing.Size(228, 22)
        Me.TSMダウンロードフォルダ.Text = "ダウンロードフォルダ  開く"
        Me.TSMダウンロードフォルダ.ToolTipText = "ダウンロードフォルダを開くます。"
        '
        'TSM作業フォルダ
        '
        Me.TSM作業フォルダ.Name = "TSM作業フォルダ"
        Me.TSM作業フォルダ.Size = New System.Drawing.Size(228, 22)
        Me.TSM作業フォルダ.Text = "ログ フォルダ 開く"
        Me.TSM作業フォルダ.ToolTipText = "作業フォルダを開きます。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "様々な作業ファイルを直接参照可能です。"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(225, 6)
        '
        'TSM終了
        '
        Me.TSM終了.Name = "TSM終了"
        Me.TSM終了.Size = New System.Drawing.Size(228, 22)
        Me.TSM終了.Text = "終了"
        Me.TSM終了.ToolTipText = "このプログラムを終了します。"
        '
        'TSM再表示2
        '
        Me.TSM再表示2.Name = "TSM再表示2"
        Me.TSM再表示2.Size = New System.Drawing.Size(56, 22)
        Me.TSM再表示2.Text = "再表示"
        '
        'TSMバッチアップロード
        '
        Me.TSMバッチアップロード.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMバックアップ_別EXE, Me.TSMバックアップ_随時})
        Me.TSMバッチアップロード.Name = "TSMバッチアップロード"
        Me.TSMバッチアップロード.Size = New System.Drawing.Size(92, 22)
        Me.TSMバッチアップロード.Text = "バックアップ"
        '
        'TSMバックアップ_別EXE
        '
        Me.TSMバックアップ_別EXE.Name = "TSMバックアップ_別EXE"
        Me.TSMバックアップ_別EXE.Size = New System.Drawing.Size(194, 22)
        Me.TSMバックアップ_別EXE.Text = "バックアップ"
        Me.TSMバックアップ_別EXE.ToolTipText = "設定内容に従って、ファイルをバックアップします。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "別プログラムが起動します。この画面と並行動作（マルチタスク）になります。"
        '
        'TSMバックアップ_随時
        '
        Me.TSMバックアップ_随時.Name = "TSMバックアップ_随時"
        Me.TSMバックアップ_随時.Size = New System.Drawing.Size(194, 22)
        Me.TSMバックアップ_随時.Text = "バックアップ(テスト)"
        Me.TSMバックアップ_随時.ToolTipText = "バックアップテストの為のメニューです。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "このプログラム上で実行さ" &
    "れ、経過が、下のバーに表示されます。"
        '
        'TSMOption
        '
        Me.TSMOption.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM詳細設定, Me.TSMマニュアル, Me.ToolStripSeparator8, Me.TSM管理DBアップ, Me.TSM管理DBダウン, Me.ToolStripSeparator7, Me.TSMアイコン作成, Me.TSM解除キー登録})
        Me.TSMOption.Name = "TSMOption"
        Me.TSMOption.Size = New System.Drawing.Size(80, 22)
        Me.TSMOption.Text = "オプション"
        '
        'TSM詳細設定
        '
        Me.TSM詳細設定.Name = "TSM詳細設定"
        Me.TSM詳細設定.Size = New System.Drawing.Size(212, 22)
        Me.TSM詳細設定.Text = "詳細設定"
        Me.TSM詳細設定.ToolTipText = "様々な設定作業を行う画面です。"
        '
        'TSMマニュアル
        '
        Me.TSMマニュアル.Name = "TSMマニュアル"
        Me.TSMマニュアル.Size = New System.Drawing.Size(212, 22)
        Me.TSMマニュアル.Text = "説明書"
        Me.TSMマニュアル.ToolTipText = "取扱い説明書です。"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(209, 6)
        '
        'TSM管理DBアップ
        '
        Me.TSM管理DBアップ.Name = "TSM管理DBアップ"
        Me.TSM管理DBアップ.Size = New System.Drawing.Size(212, 22)
        Me.TSM管理DBアップ.Text = "管理データ アップロード"
        '
        'TSM管理DBダウン
        '
        Me.TSM管理DBダウン.Name = "TSM管理DBダウン"
        Me.TSM管理DBダウン.Size = New System.Drawing.Size(212, 22)
        Me.TSM管理DBダウン.Text = "管理データ ダウンロード"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(209, 6)
        '
        'TSMアイコン作成
        '
        Me.TSMアイコン作成.Name = "TSMアイコン作成"
        Me.TSMアイコン作成.Size = New System.Drawing.Size(212, 22)
        Me.TSMアイコン作成.Text = "アイコン作成"
        '
        'TSM解除キー登録
        '
        Me.TSM解除キー登録.Name = "TSM解除キー登録"
        Me.TSM解除キー登録.Size = New System.Drawing.Size(212, 22)
        Me.TSM解除キー登録.Text = "解除キー登録"
        '
        '_dgv
        '
        Me._dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me._dgv.Location = New System.Drawing.Point(4, 104)
        Me._dgv.MultiSelect = False
        Me._dgv.Name = "dgv"
        Me._dgv.RowTemplate.Height = 21
        Me._dgv.Size = New System.Drawing.Size(524, 169)
        Me._dgv.TabIndex = 2198
        '
        'CmbWebServer
        '
        Me.CmbWebServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbWebServer.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CmbWebServer.FormattingEnabled = True
        Me.CmbWebServer.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.CmbWebServer.Items.AddRange(New Object() {"1", "2", "3"})
        Me.CmbWebServer.Location = New System.Drawing.Point(56, 52)
        Me.CmbWebServer.Name = "CmbWebServer"
        Me.CmbWebServer.Size = New System.Drawing.Size(132, 21)
        Me.CmbWebServer.TabIndex = 2465
        Me.CmbWebServer.TabStop = False
        Me.ToolTip1.SetToolTip(Me.CmbWebServer, "一覧表示するオンラインストレージを選択します。")
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label12.Location = New System.Drawing.Point(4, 56)
        Me.Label12.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(51, 12)
        Me.Label12.TabIndex = 2464
        Me.Label12.Text = "ストレージ"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblSystemTitle
        '
        Me.LblSystemTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSystemTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.LblSystemTitle.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LblSystemTitle.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblSystemTitle.ForeColor = System.Drawing.Color.Blue
        Me.LblSystemTitle.Location = New System.Drawing.Point(0, 24)
        Me.LblSystemTitle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblSystemTitle.Name = "lblSystemTitle"
        Me.LblSystemTitle.Size = New System.Drawing.Size(526, 26)
        Me.LblSystemTitle.TabIndex = 2467
        Me.LblSystemTitle.Text = "Online Storage Backup"
        Me.LblSystemTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CmbProjC
        '
        Me.CmbProjC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbProjC.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CmbProjC.FormattingEnabled = True
        Me.CmbProjC.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.CmbProjC.Items.AddRange(New Object() {"Folder", "Access", "SQLServer"})
        Me.CmbProjC.Location = New System.Drawing.Point(192, 52)
        Me.CmbProjC.Name = "CmbProjC"
        Me.CmbProjC.Size = New System.Drawing.Size(68, 21)
        Me.CmbProjC.TabIndex = 2470
        Me.CmbProjC.TabStop = False
        Me.ToolTip1.SetToolTip(Me.CmbProjC, "Access のデータを戻したい場合は、『 Access 』" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "SQLServer、MySQL等の場合は、    『 DB 』       を選" &
    "択します。")
        '
        'CMSRightButtons_File
        '
        Me.CMSRightButtons_File.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMFile_DownLoad, Me.TSMFile_Delete, Me.ToolStripSeparator1, Me.TSMBackFileDownLoad, Me.TSMファイル物理削除})
        Me.CMSRightButtons_File.Name = "ContextMenuStrip1"
        Me.CMSRightButtons_File.Size = New System.Drawing.Size(173, 98)
        '
        'TSMFile_DownLoad
        '
        Me.TSMFile_DownLoad.Name = "TSMFile_DownLoad"
        Me.TSMFile_DownLoad.Size = New System.Drawing.Size(172, 22)
        Me.TSMFile_DownLoad.Text = "ダウンロード"
        Me.TSMFile_DownLoad.ToolTipText = "オンラインストレージから、ファイルをダウンロードします。"
        '
        'TSMFile_Delete
        '
        Me.TSMFile_Delete.Name = "TSMFile_Delete"
        Me.TSMFile_Delete.Size = New System.Drawing.Size(172, 22)
        Me.TSMFile_Delete.Text = "削除"
        Me.TSMFile_Delete.ToolTipText = "オンラインストレージにファイルを削除（倫理）します。"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(169, 6)
        '
        'TSMBackFileDownLoad
        '
        Me.TSMBackFileDownLoad.Name = "TSMBackFileDownLoad"
        Me.TSMBackFileDownLoad.Size = New System.Drawing.Size(172, 22)
        Me.TSMBackFileDownLoad.Text = "過去＆削除 戻し"
        Me.TSMBackFileDownLoad.ToolTipText = "過去バージョンのファイルや、削除されたファイルを戻します。"
        '
        'TSMファイル物理削除
        '
        Me.TSMファイル物理削除.Name = "TSMファイル物理削除"
        Me.TSMファイル物理削除.Size = New System.Drawing.Size(172, 22)
        Me.TSMファイル物理削除.Text = "ファイル物理削除"
        '
        'CMSRightButtons_Folder
        '
        Me.CMSRightButtons_Folder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMFolder_DownLoad, Me.TSpMフォルダサイズ調査, Me.TSMFolder_Delete, Me.ToolStripSeparator2, Me.TSpM物理削除_フォルダ})
        Me.CMSRightButtons_Folder.Name = "CMSRightButtons_Folder"
        Me.CMSRightButtons_Folder.Size = New System.Drawing.Size(201, 98)
        '
        'TSMFolder_DownLoad
        '
        Me.TSMFolder_DownLoad.Name = "TSMFolder_DownLoad"
        Me.TSMFolder_DownLoad.Size = New System.Drawing.Size(200, 22)
        Me.TSMFolder_DownLoad.Text = "フォルダ ダウンロード"
        Me.TSMFolder_DownLoad.ToolTipText = "フォルダを丸ごと、ダウンロードします。"
        '
        'TSpMフォルダサイズ調査
        '
        Me.TSpMフォルダサイズ調査.Name = "TSpMフォルダサイズ調査"
        Me.TSpMフォルダサイズ調査.Size = New System.Drawing.Size(200, 22)
        Me.TSpMフォルダサイズ調査.Text = "フォルダサイズ調査"
        '
        'TSMFolder_Delete
        '
        Me.TSMFolder_Delete.Name = "TSMFolder_Delete"
        Me.TSMFolder_Delete.Size = New System.Drawing.Size(200, 22)
        Me.TSMFolder_Delete.Text = "フォルダ 削除"
        Me.TSMFolder_Delete.ToolTipText = "オンラインストレージのフォルダを丸ごと、削除(論理)削除します。"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(197, 6)
        '
        'TSpM物理削除_フォルダ
        '
        Me.TSpM物理削除_フォルダ.Name = "TSpM物理削除_フォルダ"
        Me.TSpM物理削除_フォルダ.Size = New System.Drawing.Size(200, 22)
        Me.TSpM物理削除_フォルダ.Text = "フォルダ物理削除"
        Me.TSpM物理削除_フォルダ.ToolTipText = "オンラインストレージのフォルダを丸ごと、物理的に削除します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) &
    "物理削除すると、元には戻せません。"
        '
        'CMSRightButtons_親
        '
        Me.CMSRightButtons_親.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM親_上表示, Me.TSM親_再表示, Me.TSM親_ルート表示})
        Me.CMSRightButtons_親.Name = "CMSRightButtons_親"
        Me.CMSRightButtons_親.Size = New System.Drawing.Size(137, 70)
        '
        'TSM親_上表示
        '
        Me.TSM親_上表示.Name = "TSM親_上表示"
        Me.TSM親_上表示.Size = New System.Drawing.Size(136, 22)
        Me.TSM親_上表示.Text = "上  表示"
        Me.TSM親_上表示.ToolTipText = "ひとつ上のフォルダを表示します。"
        '
        'TSM親_再表示
        '
        Me.TSM親_再表示.Name = "TSM親_再表示"
        Me.TSM親_再表示.Size = New System.Drawing.Size(136, 22)
        Me.TSM親_再表示.Text = "再表示"
        Me.TSM親_再表示.ToolTipText = "現在のフォルダを再表示します。"
        '
        'TSM親_ルート表示
        '
        Me.TSM親_ルート表示.Name = "TSM親_ルート表示"
        Me.TSM親_ルート表示.Size = New System.Drawing.Size(136, 22)
        Me.TSM親_ルート表示.Text = "ルート表示"
        Me.TSM親_ルート表示.ToolTipText = "ルートフォルダを表示します。"
        '
        'Chk削除も表示
        '
        Me.Chk削除も表示.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chk削除も表示.AutoSize = True
        Me.Chk削除も表示.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Chk削除も表示.Location = New System.Drawing.Point(446, 28)
        Me.Chk削除も表示.Name = "Chk削除も表示"
        Me.Chk削除も表示.Size = New System.Drawing.Size(81, 16)
        Me.Chk削除も表示.TabIndex = 2471
        Me.Chk削除も表示.Text = "削除も表示"
        Me.ToolTip1.SetToolTip(Me.Chk削除も表示, "削除されたデータも一覧に表示されます。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "削除データを戻す場合に使用します。")
        Me.Chk削除も表示.UseVisualStyleBackColor = False
        '
        '_lblStatusBas
        '
        Me._lblStatusBas.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._lblStatusBas.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._lblStatusBas.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me._lblStatusBas.ForeColor = System.Drawing.Color.Blue
        Me._lblStatusBas.Location = New System.Drawing.Point(4, 277)
        Me._lblStatusBas.Name = "lblStatusBas"
        Me._lblStatusBas.Size = New System.Drawing.Size(482, 14)
        Me._lblStatusBas.TabIndex = 2472
        Me._lblStatusBas.Text = "12345678"
        Me._lblStatusBas.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnRootDisp
        '
        Me.BtnRootDisp.Location = New System.Drawing.Point(4, 76)
        Me.BtnRootDisp.Name = "BtnRootDisp"
        Me.BtnRootDisp.Size = New System.Drawing.Size(22, 28)
        Me.BtnRootDisp.TabIndex = 2473
        Me.BtnRootDisp.TabStop = False
        Me.BtnRootDisp.Text = "R"
        Me.ToolTip1.SetToolTip(Me.BtnRootDisp, "ルートを表示します")
        Me.BtnRootDisp.UseVisualStyleBackColor = True
        '
        'Lbl随時アップロード
        '
        Me.Lbl随時アップロード.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Lbl随時アップロード.AutoSize = True
        Me.Lbl随時アップロード.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Lbl随時アップロード.ForeColor = System.Drawing.Color.Gray
        Me.Lbl随時アップロード.Location = New System.Drawing.Point(330, 56)
        Me.Lbl随時アップロード.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Lbl随時アップロード.Name = "Lbl随時アップロード"
        Me.Lbl随時アップロード.Size = New System.Drawing.Size(197, 11)
        Me.Lbl随時アップロード.TabIndex = 2474
        Me.Lbl随時アップロード.Text = "随時アップロードは、フォームにドラッグ・ドロップ"
        Me.Lbl随時アップロード.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.Lbl随時アップロード, "デスクトップアイコンに、ドラッグドロップした方が便利です。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "マルチタスクで動きます。")
        '
        'Pnl_Path
        '
        Me.Pnl_Path.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Pnl_Path.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Pnl_Path.Location = New System.Drawing.Point(28, 76)
        Me.Pnl_Path.Name = "Pnl_Path"
        Me.Pnl_Path.Size = New System.Drawing.Size(499, 28)
        Me.Pnl_Path.TabIndex = 2475
        '
        'LblSizeTest
        '
        Me.LblSizeTest.AutoSize = True
        Me.LblSizeTest.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblSizeTest.Location = New System.Drawing.Point(268, 56)
        Me.LblSizeTest.Name = "LblSizeTest"
        Me.LblSizeTest.Size = New System.Drawing.Size(43, 13)
        Me.LblSizeTest.TabIndex = 2476
        Me.LblSizeTest.Text = "Label1"
        Me.LblSizeTest.Visible = False
        '
        'MainForm
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(531, 312)
        Me.Controls.Add(Me.LblSizeTest)
        Me.Controls.Add(Me.Pnl_Path)
        Me.Controls.Add(Me.Lbl随時アップロード)
        Me.Controls.Add(Me.BtnRootDisp)
        Me.Controls.Add(Me._lblStatusBas)
        Me.Controls.Add(Me.Chk削除も表示)
        Me.Controls.Add(Me.CmbProjC)
        Me.Controls.Add(Me.LblSystemTitle)
        Me.Controls.Add(Me.CmbWebServer)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me._dgv)
        Me.Controls.Add(Me.Btn終了)
        Me.Controls.Add(Me.LblStatusBar)
        Me.Controls.Add(Me.MSpMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MSpMain
        Me.Name = "Frm_MainDownLoad"
        Me.Text = "Online Storage Backup"
        Me.MSpMain.ResumeLayout(False)
        Me.MSpMain.PerformLayout()
        CType(Me._dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CMSRightButtons_File.ResumeLayout(False)
        Me.CMSRightButtons_Folder.ResumeLayout(False)
        Me.CMSRightButtons_親.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblStatusBar As System.Windows.Forms.Label
    Friend WithEvents Btn終了 As System.Windows.Forms.Button
    Friend WithEvents MSpMain As System.Windows.Forms.MenuStrip
    Friend WithEvents _dgv As System.Windows.Forms.DataGridView
    Friend WithEvents CmbWebServer As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents LblSystemTitle As System.Windows.Forms.Label
    Friend WithEvents CmbProjC As System.Windows.Forms.ComboBox
    Friend WithEvents CMSRightButtons_File As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSM編集 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMOption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMFile_DownLoad As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMFile_Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSMBackFileDownLoad As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMSRightButtons_Folder As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSMFolder_DownLoad As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMFolder_Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMSRightButtons_親 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TSM親_上表示 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM親_再表示 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM親_ルート表示 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Chk削除も表示 As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSpM物理削除_フォルダ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM詳細設定 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMマニュアル As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMダウンロードフォルダ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM作業フォルダ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM終了 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM操作_ダウンロード As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM操作_削除 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM操作_過去戻し As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents _lblStatusBas As System.Windows.Forms.Label
    Friend WithEvents BtnRootDisp As System.Windows.Forms.Button
    Friend WithEvents TSMログ表示 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Lbl随時アップロード As System.Windows.Forms.Label
    Friend WithEvents TSMバッチアップロード As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Pnl_Path As System.Windows.Forms.Panel
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TSMバックアップ_随時 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMバックアップ_別EXE As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMフォルダ確認 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM解除キー登録 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM管理DBアップ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM管理DBダウン As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMファイル一覧取込 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMファイル物理削除 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMアイコン作成 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM再表示2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSpMフォルダサイズ調査 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM予約取消 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSMUpDownStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LblSizeTest As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer

End Class
