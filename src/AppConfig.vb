''' <summary>
''' Loads and saves the application's XML settings file, keeping the values in the ConfigData
''' structure held by the Settings field. LoadSettings fills Settings from fixed section and key
''' pairs, each with a default, decrypting secret values with StartupModule.CryptKey. It then reads
''' each server's section through LoadServer and copies the global proxy values onto every server.
''' SaveSettings turns LoggingEnabled on, passes a header to Log, writes the same keys back
''' (encrypting the same secrets), calls SaveServer for every server, and returns Log through its
''' ByRef argument. SaveValue replaces the base store's writer: it edits the XML tree, creating a
''' missing section or key, and keeps a .back copy of the file until the save succeeds. Small
''' helpers read and write the "StartMode" and "Setting" sections.
''' </summary>
Public Class AppConfig
    Inherits XmlSettingsStore

    ''' <summary>
    ''' Prefix of each server's section name: LoadServer and SaveServer join it to the server number
    ''' with an underscore, so server 0 lives in section "url_0".
    ''' </summary>
    Public SectionPrefix As String = "url"
    Public ModeCode As String = "ope"
    ''' <summary>
    ''' Settings is a structure field, so the With blocks in LoadSettings and SaveSettings work on
    ''' this stored copy and not on a temporary one.
    ''' </summary>
    Public Settings As ConfigData = New ConfigData

    ''' <summary>
    ''' The file name goes unchanged to the base store; WriteValue uses this constructor to open a
    ''' second settings file.
    ''' </summary>
    Public Sub New(Optional ByVal 設定ﾌｧｲﾙ名 As String = "")
        MyBase.New(設定ﾌｧｲﾙ名)
    End Sub

    ''' <summary>
    ''' Writes one value into the XML settings file and returns 1 on success or -1 on failure, each
    ''' failure inside this method being shown to the user by a MessageBox. AppendLogEntry receives the
    ''' arguments as passed. Section, key and value are normalised only after it, and the normalised
    ''' forms are what go into the paths and the file.
    ''' </summary>
    Protected Overrides Function SaveValue(ByVal ルート名 As String, ByVal ｾｸｼｮﾝ名 As String, ByVal ｷｰ As String, ByVal 書込ﾃﾞｰﾀ As String, Optional ByVal 実行関数名 As String = "") As Integer

        ' Path of the copy taken before editing; it is deleted only once the XML save has gone
        ' through.
        Dim BackUpFile As String
        ' Holds the result of ReadRawValue, which matters only when it equals "ReadErr".
        Dim ごみ As String = ""

        AppendLogEntry(実行関数名, ルート名, ｾｸｼｮﾝ名, ｷｰ, 書込ﾃﾞｰﾀ)
        ｾｸｼｮﾝ名 = _helper.半角変換(ｾｸｼｮﾝ名)
        ｷｰ = _helper.半角変換(ｷｰ)
        書込ﾃﾞｰﾀ = EscapeValue(書込ﾃﾞｰﾀ)

        ' A missing file is reported and not created, so this method can only edit a file that
        ' already has a root element.
        If System.IO.File.Exists(_settingsPath) = False Then
            MessageBox.Show("設定ファイルが存在しません" & Environment.NewLine & _settingsPath, "設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' The backup sits beside the settings file with only the extension changed, for example
        ' "C:\cfg\app.xml" gives "C:\cfg\app.back".
        BackUpFile = System.IO.Path.ChangeExtension(_settingsPath, ".back")
        ' An existing .back file is kept and not overwritten, so a copy left by a failed earlier
        ' save survives until a later save succeeds.
        If System.IO.File.Exists(BackUpFile) = False Then
            System.IO.File.Copy(_settingsPath, BackUpFile)
        End If

        ' A fresh document is loaded for every single value written, so each call reads and saves
        ' the whole file. An exception from Load is not caught here; it reaches the caller, and
        ' the backup stays.
        Dim myXml As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        myXml.Load(_settingsPath)

        ごみ = ReadRawValue(ルート名, ｾｸｼｮﾝ名, ｷｰ)
        ' Every Return -1 inside this Try leaves through Finally and skips the backup delete
        ' below, so a failed write always leaves the .back file.
        Try
            Dim myElements As System.Xml.XmlNodeList

            Dim mySections As System.Xml.XmlNodeList
            ' The XPath strings are built by plain concatenation, so the root, section and key
            ' must be valid element names. myElements holds section nodes and mySections holds key
            ' nodes, despite their names.
            myElements = myXml.SelectNodes("/" & ルート名 & "/" & ｾｸｼｮﾝ名)
            mySections = myXml.SelectNodes("/" & ルート名 & "/" & ｾｸｼｮﾝ名 & "/" & ｷｰ)

            ' The new element is added only when the read reports "ReadErr" and no key node
            ' exists. In every other case the first existing key node is overwritten.
            If ごみ = "ReadErr" AndAlso mySections.Count = 0 Then
                Dim myElement As System.Xml.XmlNode
                Dim mySection As System.Xml.XmlNodeList

                ' The section already exists, so the key goes under its first match; duplicate
                ' sections after the first are never touched.
                If myElements.Count > 0 Then
                    myElement = myElements(0)

                    Dim addElement As System.Xml.XmlNode = myXml.CreateElement(ｷｰ)
                    addElement.InnerText = 書込ﾃﾞｰﾀ
                    myElement.AppendChild(addElement)
                Else
                    ' The section is missing, so it is created under the first root element and
                    ' the key is created inside it. Both come into being in one save.
                    mySection = myXml.SelectNodes("/" & ルート名)
                    If mySection.Count > 0 Then
                        Dim myNode As System.Xml.XmlNode = mySection(0)
                        Dim addIniSect As System.Xml.XmlElement = myXml.CreateElement(ｾｸｼｮﾝ名)
                        myNode.AppendChild(addIniSect)

                        Dim addElement As System.Xml.XmlElement = myXml.CreateElement(ｷｰ)
                        addElement.InnerText = 書込ﾃﾞｰﾀ
                        addIniSect.AppendChild(addElement)
                    Else

                        ' Without a root element there is nowhere to attach a section, so the file
                        ' is treated as damaged and nothing is saved.
                        MessageBox.Show("設定が書き込めません" & Environment.NewLine & "ファイルが壊れている可能性があります" & Environment.NewLine & _settingsPath, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return -1
                    End If
                End If
                myXml.Save(_settingsPath)
            Else

                Dim myElement1 As System.Xml.XmlNodeList
                myElement1 = myXml.SelectNodes("/" & ルート名 & "/" & ｾｸｼｮﾝ名 & "/" & ｷｰ)
                ' This takes the first match only. If the list were empty, indexing it would
                ' throw, and the Catch would report the error and return -1.
                myElement1(0).InnerText = 書込ﾃﾞｰﾀ

                myXml.Save(_settingsPath)

            End If

        Catch eX As Exception
            ' Any XML or file error ends here with a message box and -1; the .back file is left in
            ' place.
            MessageBox.Show("設定が書き込めません" & Environment.NewLine & eX.Message, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        Finally
            myXml = Nothing
        End Try

        Try
            ' Removing the backup is best effort: an error here is ignored, and the method still
            ' returns 1.
            System.IO.File.Delete(BackUpFile)
        Catch ex As Exception
        End Try
        Return 1

    End Function

    ''' <summary>
    ''' 設定読込定型処理
    ''' </summary>
    Public Sub LoadSettings()

        ' The return value of each LoadServer call is stored here and not checked.
        Dim 作業ﾊﾟﾗﾒﾀ As Integer = 0

        ' Every read names a section, a key and a default text. The default is used when the key
        ' cannot be read, so a new or partial file still fills every field.
        With Settings
            '*************************************************************************************************
            ' 基本設定
            '*************************************************************************************************
            .SystemTitle = ReadValueOrDefault("sys", "SystemTitle", AppGlobals.TitleText)
            ' SysPassword passes True as the last DecryptString128Bit argument, while the other
            ' decrypts in this method pass False.
            .SysPassword = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("sys", "SysPassWord", ""), ConfigSerializer.DecryptFlag, True)
            ' Flags are stored as digit text and turned into Booleans by ParseDigitFlag.
            ' SaveSettings writes them back with FormatBool, and these two must stay matched for
            ' the value to round-trip.
            .SyncEnabled = ParseDigitFlag(ReadValueOrDefault("sys", "SyncFg", "1"))
            .FontType = ReadValueOrDefault("sys", "FontType", "ＭＳ ゴシック")
            ' Val reads the leading number and ignores the rest, so "12pt" gives 12 and text with
            ' no leading number gives 0.
            .FontSize = Val(ReadValueOrDefault("sys", "FontSize", "10"))
            .FontMainFolder = Val(ReadValueOrDefault("sys", "FontMainFolder", "10"))
            .DownloadDestination = Val(ReadValueOrDefault("sys", "DownLdDst", "1"))
            .DownloadOverwrite = ParseDigitFlag(ReadValueOrDefault("sys", "DownLdOverWtFG", "0"))
            .DownloadShiftCount = Val(ReadValueOrDefault("sys", "DownLdShiftCnt", "3"))
            .FileShareEnabled = ParseDigitFlag(ReadValueOrDefault("sys", "FileShare", "0"))
            .UserPassword = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("sys", "UserPassWd", ""), ConfigSerializer.DecryptFlag, False)
            .CopPassword = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("sys", "CopPassWd", ""), ConfigSerializer.DecryptFlag, False)
            ' An empty or whitespace-only stored value is replaced by the AppGlobals constant, so
            ' CopPassword is never left blank after loading.
            If .CopPassword.Trim = "" Then
                .CopPassword = AppGlobals.CONCopy操作パスワード初期値
            End If
            .WeightTime = Val(ReadValueOrDefault("sys", "WeightTime", "0"))
            .ProcessDisplay = ReadValueOrDefault("sys", "ProsessDisp", "0")
            ' The default is the text "3", built from the number.
            .ArchiveMode = Val(ReadValueOrDefault("sys", "CmpBcodeFG", (3).ToString()))
            .FtpSysLogFlag = ReadValueOrDefault("sys", "FTPsysLogFG", "0")
            .WorkFolderDeleteFlag = ReadValueOrDefault("sys", "WkFolderDellFG", "1")
            .CopyEndMessage = ParseDigitFlag(ReadValueOrDefault("sys", "CopyEndMsg", "1"))
            .UpdateMessageDisplay = ParseDigitFlag(ReadValueOrDefault("sys", "UpDateMsgDisp", "0"))
            .NoCompression = ParseDigitFlag(ReadValueOrDefault("sys", "NoCompressionFg", "1"))
            ' The default list ends in a comma.
            .NoCompressExtensions = ReadValueOrDefault("sys", "NoCompressExtension", "ZIP,LZH,CAB,JPG,JPEG,PNG,GIF,MP3,MP4,MID,WAV,MOV,MPG,MPEG,AVI,ASF,")
            .NoCompressExtensions = _helper.ReplaceText(.NoCompressExtensions, " ", "")
            .NoCompressExtensions = _helper.ReplaceText(.NoCompressExtensions, "　", "")
            .NoCompressExtensions = _helper.ReplaceText(.NoCompressExtensions, vbTab, "")
            .NoCompressExtensions = .NoCompressExtensions.ToUpper
            .NoCompressExtensions = _helper.EnsureEnding(.NoCompressExtensions, ",")
            ' The key name "LogDispPerio" is spelled as stored, and SaveSettings uses the same
            ' spelling.
            .LogDisplayPeriod = Val(ReadValueOrDefault("sys", "LogDispPerio", "2"))
            '*************************************************************************************************
            ' 基本設定 （プロキシ）
            '*************************************************************************************************
            .ProxyFlag = Val(ReadValueOrDefault("web", "proxyFG", "1"))
            .ProxyUrl = ReadValueOrDefault("web", "proxy_URL", "")
            .ProxyId = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("web", "proxy_ID", ""), ConfigSerializer.DecryptFlag, False)
            .ProxyPassword = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("web", "proxy_PW", ""), ConfigSerializer.DecryptFlag, False)
            .ProxyBypass = ReadValueOrDefault("web", "proxy_Bypass", "")
            ' TimerDisplay is read with ParseBool from "True"/"False" text, matching the Boolean
            ' ToString that SaveSettings writes. This differs from the digit flags above.
            .TimerDisplay = ParseBool(ReadValueOrDefault("sys", "Timer_Disp", "False"))
            .TimerStart = ReadValueOrDefault("sys", "Timer_Start", "0")
            ' The default "00" gives 0 through Val.
            .TimerHours = Val(ReadValueOrDefault("sys", "Timer_HH", "00"))
            .TimerMinutes = Val(ReadValueOrDefault("sys", "Timer_MM", "00"))
            '*************************************************************************************************
            ' アイコン設定
            '*************************************************************************************************
            .IconExcludeMask = ReadValueOrDefault("Folder", "IconExcMask", "")
            .IconMatchMask = ReadValueOrDefault("Folder", "IconMatchMask", "*.*")
            .IconSet = ReadValueOrDefault("Folder", "IconSet", "SetData")
            '*************************************************************************************************
            ' ACCESS
            '*************************************************************************************************
            .AccessDb1 = ReadValueOrDefault("dbfile", "AccessMdb_1", "")
            .AccessDb2 = ReadValueOrDefault("dbfile", "AccessMdb_2", "")
            .AccessDb3 = ReadValueOrDefault("dbfile", "AccessMdb_3", "")
            ' The database passwords and IDs below pass False instead of
            ' ConfigSerializer.DecryptFlag as the third decrypt argument. SaveSettings encrypts
            ' them like every other secret.
            .AccessPassword1 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "AccessPw_1", ""), False, False)
            .AccessPassword2 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "AccessPw_2", ""), False, False)
            .AccessPassword3 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "AccessPw_3", ""), False, False)
            '*************************************************************************************************
            ' DataBaseコマンド設定
            '*************************************************************************************************
            .SqlBatchFile1 = ReadValueOrDefault("dbfile", "SQLBatFile_1", "")
            .SqlBatchFile2 = ReadValueOrDefault("dbfile", "SQLBatFile_2", "")
            .SqlBatchFile3 = ReadValueOrDefault("dbfile", "SQLBatFile_3", "")
            .SqlBackupFile1 = ReadValueOrDefault("dbfile", "SQLbackupFile_1", "")
            .SqlBackupFile2 = ReadValueOrDefault("dbfile", "SQLbackupFile_2", "")
            .SqlBackupFile3 = ReadValueOrDefault("dbfile", "SQLbackupFile_3", "")
            '* ユーザー ID：データベース定義詳細を使ってログオンする為のID
            '* パスワード：上記 ID に対するパスワード
            .SqlId1 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLID_1", ""), False, False)
            .SqlId2 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLID_2", ""), False, False)
            .SqlId3 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLID_3", ""), False, False)
            .SqlPassword1 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLPW_1", ""), False, False)
            .SqlPassword2 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLPW_2", ""), False, False)
            .SqlPassword3 = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("dbfile", "SQLPW_3", ""), False, False)
            '*************************************************************************************************
            ' Work
            '*************************************************************************************************
            .FileDownloadUrlNo = Val(ReadValueOrDefault("work", "FDown_URLNo", "0"))
            .FileDownloadFolder = ReadValueOrDefault("work", "FDown_DownFolder", "")
            .FileDownloadProjectIndex = Val(ReadValueOrDefault("work", "FDown_ProjCIndx", "0"))
            ' D_OPC is decrypted first and then parsed as a digit flag, because SaveSettings
            ' encrypts the FormatBool text of OpcFlag.
            .OpcFlag = ParseDigitFlag(ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("work", "D_OPC", ""), False, False))
            .OecCode = Val(ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("work", "D_OEC", ""), False, False))
            .OetSetting = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("work", "D_OET", ""), False, False)
            .SpSetting = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault("work", "D_s_p", ""), False, False)
            '*************************************************************************************************
        End With

        ' -------------------------------------------
        ' サーバー設定
        ' -------------------------------------------
        ReDim Settings.Servers(AppGlobals.CONサーバー数 - 1)
        ' Server n is read from section SectionPrefix & "_" & n, for example "url_0", "url_1" and
        ' so on.
        For 番号 As Integer = 0 To AppGlobals.CONサーバー数 - 1
            ' *************************************************************************
            作業ﾊﾟﾗﾒﾀ = LoadServer(Settings.Servers(番号), 番号.ToString())   '* インポート処理
            ' *************************************************************************
        Next
        ' This loop must come after the load loop: it replaces the proxy mode, host, user,
        ' password and bypass list that LoadServer read for each server with the global values, so
        ' the per-server proxy keys have no effect after LoadSettings.
        For 番号 As Integer = 0 To AppGlobals.CONサーバー数 - 1
            Settings.Servers(番号).ProxyMode = Settings.ProxyFlag
            Settings.Servers(番号).ProxyHost = Settings.ProxyUrl
            Settings.Servers(番号).ProxyUser = Settings.ProxyId
            Settings.Servers(番号).ProxyPassword = Settings.ProxyPassword
            ' Each server gets its bypass list from the global ProxyBypass text, converted by
            ' 文字列分離取得.
            Settings.Servers(番号).ProxyBypassList = _helper.文字列分離取得(Settings.ProxyBypass)
        Next

    End Sub


    ''' <summary>
    ''' ログ文字列 receives the Log text at the end. Settings.Servers must already hold
    ''' AppGlobals.CONサーバー数 entries, as LoadSettings leaves it, or the server loop fails on
    ''' indexing.
    ''' </summary>
    Public Sub SaveSettings(Optional ByRef ログ文字列 As String = Nothing)

        ' Takes the result of each WriteSectionValue call in turn.
        Dim 回数 As Integer = 0
        ' LoggingEnabled stays on for every write below and is switched off only after the server
        ' loop.
        LoggingEnabled = True
        ' The Log assignments below hand over, in order, the header of the exported text: its
        ' purpose, install steps, notes on the line format, and a key legend. The header says
        ' environment-specific lines are commented out with "//", which matches the write labels
        ' below that start with "// ".
        Log = "//======================================================= " & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf
        Log = "//   Fonline  環境設定ファイル  " & vbCrLf
        Log = "//" & vbCrLf
        Log = "//【目的】 複数人でファイルを共有する為に、" & vbCrLf
        Log = "//         このパソコンの設定を、他のパソコンに移植する設定ファイルです。" & vbCrLf
        Log = "//         このファイルを使うと、パスワード等の重要な情報を秘密にしたまま、配布が可能です。" & vbCrLf
        Log = "//         説明等も、大幅に省力出来ます。" & vbCrLf
        Log = "//" & vbCrLf
        Log = "//【重要】" & vbCrLf
        Log = "//         オンラインストレージへの ログインＩＤ と パスワード はコメント化されています。" & vbCrLf
        Log = "//         必要なら、コメントを外して下さい。" & vbCrLf
        Log = "//   （変更点）" & vbCrLf
        Log = "//         // LoginID  --> LoginID      行頭の // を削除" & vbCrLf
        Log = "//         // LoginPW  --> LoginPW" & vbCrLf
        Log = "//" & vbCrLf
        Log = "//=======================================================" & vbCrLf
        Log = "//【インストール方法】" & vbCrLf
        Log = "//" & vbCrLf
        Log = "// 1) オプション --> 詳細設定 --> 「基本設定」タブを開きます。" & vbCrLf
        Log = "// 2) 下部の「アップデート」欄に、このファイルをドラッグドロップします" & vbCrLf
        Log = "//    ドロップすると、直ぐに、インストールが始まります。" & vbCrLf
        Log = "// 3) パスワード画面が開くので、入力します。(このファイルの送付者から教えられたパスワードです。)" & vbCrLf
        Log = "// 4) 以上で完了です。" & vbCrLf
        Log = "//    作業が完了すると、一旦終了します。" & vbCrLf
        Log = "//-------------------------------------------------------" & vbCrLf
        Log = "//【参考資料：このファイルの書式について】" & vbCrLf
        Log = "//" & vbCrLf
        Log = "//  //  で始まる行は、コメント行です。" & vbCrLf
        Log = "//  環境に依存すると思われる項目は、 // でコメント化しています。 " & vbCrLf
        Log = "//  適時、テキストエディタで編集してから、配布して下さい。 " & vbCrLf
        Log = "//  不必要な項目は、行全体を、削除して頂いても結構です。（不正操作を防止する為に、削除してしまった方が安全かもしれません。）" & vbCrLf
        Log = "//-------------------------------------------------------" & vbCrLf
        Log = "//【参考資料：コメント化している項目の説明】" & vbCrLf
        Log = "//" & vbCrLf
        Log = "//    次の３点の情報がコメント化されています。" & vbCrLf
        Log = "//         1.オンラインストレージへのログインIDと、パスワード" & vbCrLf
        Log = "//         2.プロキシサーバ関連の情報" & vbCrLf
        Log = "//         3.データベース関連の情報" & vbCrLf
        Log = "//" & vbCrLf
        Log = "// proxyFG       ：プロキシサーバを使うかどうかのフラグ。 0:使わない。 1:IEの設定を使用   2:明示的に指定" & vbCrLf
        Log = "// proxy_URL     ：プロキシサーバの URL " & vbCrLf
        Log = "// proxy_ID      ：プロキシサーバの LoginID" & vbCrLf
        Log = "// proxy_PW      ：プロキシサーバの LoginPassword" & vbCrLf
        Log = "// proxy_Bypass  ：プロキシ除外設定。社内サーバにアクセスする場合に必要になります。" & vbCrLf
        Log = "//" & vbCrLf
        Log = "// LoginID       ：オンラインストレージにログインする ID" & vbCrLf
        Log = "// LoginPW       ：オンラインストレージにログインする Password" & vbCrLf
        Log = "//" & vbCrLf
        Log = "// AccessMdb_?   ：Access DB ファイル名" & vbCrLf
        Log = "// AccessPw_?    ：Access パスワード" & vbCrLf
        Log = "// SQLBatFile_?  ：SQLServer等のバックアップファイルを作成するバッチファイル" & vbCrLf
        Log = "// SQLbackupFile_：上記で作成されたバックアップファイル名" & vbCrLf
        Log = "// SQLID_?       ：DataBase にログインする為の ID       （バッチファイルで使用）" & vbCrLf
        Log = "// SQLPW_?       ：DataBase にログインする為の Password （バッチファイルで使用）" & vbCrLf
        Log = "//" & vbCrLf
        Log = "// 基本設定  ----------" & vbCrLf

        ' Each write uses the same section and key that LoadSettings reads. Text is trimmed before
        ' saving, and every value LoadSettings decrypts is encrypted here with
        ' StartupModule.CryptKey, so a load-save-load cycle keeps the values.
        With Settings
            回数 = WriteSectionValue("sys", "SystemTitle", .SystemTitle.Trim, "SystemTitle")
            回数 = WriteSectionValue("sys", "SysPassWord", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SysPassword.Trim), "")
            回数 = WriteSectionValue("sys", "SyncFg", FormatBool(.SyncEnabled), "SyncFg")
            回数 = WriteSectionValue("sys", "FontType", .FontType.Trim, "// FontType")
            回数 = WriteSectionValue("sys", "FontSize", .FontSize.ToString, "// FontSize")
            回数 = WriteSectionValue("sys", "FontMainFolder", .FontMainFolder.ToString, "// FontMainFolder")
            回数 = WriteSectionValue("sys", "DownLdDst", .DownloadDestination.ToString, "DownLdDst")
            回数 = WriteSectionValue("sys", "DownLdOverWtFG", FormatBool(.DownloadOverwrite), "DownLdOverWtFG")
            回数 = WriteSectionValue("sys", "DownLdShiftCnt", .DownloadShiftCount.ToString, "DownLdShiftCnt")
            回数 = WriteSectionValue("sys", "FileShare", FormatBool(.FileShareEnabled), "FileShare")
            回数 = WriteSectionValue("sys", "UserPassWd", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .UserPassword.Trim), "UserPassWd")
            回数 = WriteSectionValue("sys", "CopPassWd", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .CopPassword.Trim), "CopPassWd")
            回数 = WriteSectionValue("sys", "WeightTime", .WeightTime.ToString, "WeightTime")
            回数 = WriteSectionValue("sys", "ProsessDisp", .ProcessDisplay.Trim, "ProsessDisp")
            回数 = WriteSectionValue("sys", "CmpBcodeFG", .ArchiveMode.ToString, "CmpBcodeFG")
            回数 = WriteSectionValue("sys", "FTPsysLogFG", .FtpSysLogFlag.Trim, "FTPsysLogFG")
            回数 = WriteSectionValue("sys", "WkFolderDellFG", .WorkFolderDeleteFlag.Trim, "WkFolderDellFG")
            回数 = WriteSectionValue("sys", "CopyEndMsg", FormatBool(.CopyEndMessage), "CopyEndMsg")
            回数 = WriteSectionValue("sys", "UpDateMsgDisp", FormatBool(.UpdateMessageDisplay), "UpDateMsgDisp")
            回数 = WriteSectionValue("sys", "NoCompressionFg", FormatBool(.NoCompression), "NoCompressionFg")
            回数 = WriteSectionValue("sys", "NoCompressExtension", .NoCompressExtensions.Trim, "NoCompressExtension")
            回数 = WriteSectionValue("sys", "LogDispPerio", .LogDisplayPeriod.ToString, "LogDispPerio")
            ' Section markers passed to Log come between the groups of writes, so the exported
            ' text follows the write order.
            Log = "// 基本設定 （プロキシ）  ----------" & vbCrLf
            回数 = WriteSectionValue("web", "proxyFG", .ProxyFlag.ToString, "// proxyFG")
            回数 = WriteSectionValue("web", "proxy_URL", .ProxyUrl.Trim, "// proxy_URL")
            回数 = WriteSectionValue("web", "proxy_ID", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .ProxyId.Trim), "// proxy_ID")
            回数 = WriteSectionValue("web", "proxy_PW", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .ProxyPassword.Trim), "// proxy_PW")
            回数 = WriteSectionValue("web", "proxy_Bypass", .ProxyBypass.Trim, "// proxy_Bypass")
            回数 = WriteSectionValue("sys", "Timer_Disp", .TimerDisplay.ToString, "")
            回数 = WriteSectionValue("sys", "Timer_Start", .TimerStart.Trim, "")
            回数 = WriteSectionValue("sys", "Timer_HH", .TimerHours.ToString, "")
            回数 = WriteSectionValue("sys", "Timer_MM", .TimerMinutes.ToString, "")
            回数 = WriteSectionValue("Folder", "IconExcMask", .IconExcludeMask.Trim, "IconExcMask")
            回数 = WriteSectionValue("Folder", "IconMatchMask", .IconMatchMask.Trim, "IconMatchMask")
            回数 = WriteSectionValue("Folder", "IconSet", .IconSet.Trim, "")
            ' The database file, password, ID and batch entries all carry labels starting with "//
            ' ", matching the header's list of commented-out items.
            Log = "// Access  ----------" & vbCrLf
            回数 = WriteSectionValue("dbfile", "AccessMdb_1", .AccessDb1.Trim, "// AccessMdb_1")
            回数 = WriteSectionValue("dbfile", "AccessMdb_2", .AccessDb2.Trim, "// AccessMdb_2")
            回数 = WriteSectionValue("dbfile", "AccessMdb_3", .AccessDb3.Trim, "// AccessMdb_3")
            回数 = WriteSectionValue("dbfile", "AccessPw_1", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .AccessPassword1.Trim), "// AccessPw_1")
            回数 = WriteSectionValue("dbfile", "AccessPw_2", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .AccessPassword2.Trim), "// AccessPw_2")
            回数 = WriteSectionValue("dbfile", "AccessPw_3", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .AccessPassword3.Trim), "// AccessPw_3")
            ' The "work" entries at the end of this group pass an empty label.
            Log = "// DB  ----------" & vbCrLf
            回数 = WriteSectionValue("dbfile", "SQLBatFile_1", .SqlBatchFile1.Trim, "// SQLBatFile_1")
            回数 = WriteSectionValue("dbfile", "SQLBatFile_2", .SqlBatchFile2.Trim, "// SQLBatFile_2")
            回数 = WriteSectionValue("dbfile", "SQLBatFile_3", .SqlBatchFile3.Trim, "// SQLBatFile_3")
            回数 = WriteSectionValue("dbfile", "SQLbackupFile_1", .SqlBackupFile1.Trim, "// SQLbackupFile_1")
            回数 = WriteSectionValue("dbfile", "SQLbackupFile_2", .SqlBackupFile2.Trim, "// SQLbackupFile_2")
            回数 = WriteSectionValue("dbfile", "SQLbackupFile_3", .SqlBackupFile3.Trim, "// SQLbackupFile_3")
            回数 = WriteSectionValue("dbfile", "SQLID_1", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlId1.Trim), "// SQLID_1")
            回数 = WriteSectionValue("dbfile", "SQLID_2", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlId2.Trim), "// SQLID_2")
            回数 = WriteSectionValue("dbfile", "SQLID_3", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlId3.Trim), "// SQLID_3")
            回数 = WriteSectionValue("dbfile", "SQLPW_1", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlPassword1.Trim), "// SQLPW_1")
            回数 = WriteSectionValue("dbfile", "SQLPW_2", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlPassword2.Trim), "// SQLPW_2")
            回数 = WriteSectionValue("dbfile", "SQLPW_3", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SqlPassword3.Trim), "// SQLPW_3")
            回数 = WriteSectionValue("work", "FDown_URLNo", .FileDownloadUrlNo.ToString, "")
            回数 = WriteSectionValue("work", "FDown_DownFolder", .FileDownloadFolder.Trim, "")
            回数 = WriteSectionValue("work", "FDown_ProjCIndx", .FileDownloadProjectIndex.ToString, "")
            回数 = WriteSectionValue("work", "D_OPC", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, FormatBool(.OpcFlag)), "")
            回数 = WriteSectionValue("work", "D_OEC", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .OecCode.ToString), "")
            回数 = WriteSectionValue("work", "D_OET", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .OetSetting.Trim), "")
            回数 = WriteSectionValue("work", "D_s_p", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, .SpSetting.Trim), "")
        End With

        ' Servers are written after the global settings, each to its own "url_n" section.
        For 番号 As Integer = 0 To AppGlobals.CONサーバー数 - 1
            回数 = SaveServer(Settings.Servers(番号), 番号.ToString())
        Next
        ログ文字列 = Log
        ' Switching logging off after the last write keeps later single writes out of this Log
        ' text.
        LoggingEnabled = False

    End Sub


    ''' <summary>
    ''' The section name is the prefix, an underscore and the trimmed, lower-cased number: " 2 "
    ''' gives "url_2", and the default "" gives "url_". Each field falls back to its default when
    ''' its key cannot be read. Key names differ from property names (for example, "ErrorTryMax"
    ''' fills PauseSeconds), and these pairs must stay in step with SaveServer.
    ''' </summary>
    Public Function LoadServer(ByRef 設定項目 As WebDavClient.ConnectionSettings, Optional ByVal 番号 As String = "") As Integer

        Dim 設定ｾｸｼｮﾝ名 As String = ""
        設定ｾｸｼｮﾝ名 = SectionPrefix & "_" & 番号.Trim.ToLower

        設定項目.DisplayName = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "s_name", "")
        設定項目.BasePath = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "URL", "")
        設定項目.UserName = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault(設定ｾｸｼｮﾝ名, "Basic_ID", ""), ConfigSerializer.DecryptFlag, False)
        設定項目.Password = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault(設定ｾｸｼｮﾝ名, "Basic_PW", ""), ConfigSerializer.DecryptFlag, False)
        設定項目.RootFolder = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "BaseFolder", "")
        設定項目.BackupSuffix = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "DAV_BaseFolder", "bkup")

        設定項目.MaxUploadMb = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "UpLoadMaxSixe", "500"))
        設定項目.PauseSeconds = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "ErrorTryMax", "7"))
        設定項目.RetryWaitMs = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "ErrorSleep", "5000"))
        設定項目.TimeoutMs = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "TimeOut", CStr(300000)))
        設定項目.RenamePrefix = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "RnHeader", "")
        設定項目.RetryLimit = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "UpScCheck", CStr(5)))

        設定項目.ConnectionMode = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "FileNameEncodeFG", "1"))
        設定項目.RetryCount = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "FileBkUpNumber", "3"))
        設定項目.SplitSizeMb = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "FileCutSize", "15"))
        設定項目.SlowDelayMs = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "ResponseSleepTime", "0"))

        設定項目.ProxyMode = Val(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "proxyFG", "1"))
        設定項目.ProxyHost = ReadValueOrDefault(設定ｾｸｼｮﾝ名, "proxy_URL", "")
        設定項目.ProxyUser = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault(設定ｾｸｼｮﾝ名, "proxy_ID", ""), False, False)
        設定項目.ProxyPassword = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault(設定ｾｸｼｮﾝ名, "proxy_PW", ""), False, False)
        設定項目.ProxyBypassList = _helper.文字列分離取得(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "proxy_Bypass", ""))

        設定項目.PathCodecEnabled = ParseDigitFlag(ReadValueOrDefault(設定ｾｸｼｮﾝ名, "FileBcodeFg", "0"))
        設定項目.CodecKey = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, ReadValueOrDefault(設定ｾｸｼｮﾝ名, "FilePassWord", ""), ConfigSerializer.DecryptFlag, False)
        ' The result is always 1; read failures fall back to the defaults and are not reported.
        Return (1)

    End Function

    ''' <summary>
    ''' Writes the server fields to the same section and keys that LoadServer reads, trimming text
    ''' and encrypting the login, proxy and FilePassWord values. The bypass list is joined by
    ''' 文字列分離変換 with "~!" and read back by 文字列分離取得. The parameter is ByRef but is only read.
    ''' </summary>
    Public Function SaveServer(ByRef 設定名 As WebDavClient.ConnectionSettings, Optional ByVal 番号 As String = "") As Integer
        ' The name is built exactly as in LoadServer, so a number saved as "2" loads back from
        ' "url_2".
        Dim 設定ｾｸｼｮﾝ名 As String = ""
        設定ｾｸｼｮﾝ名 = SectionPrefix & "_" & 番号.Trim.ToLower
        ' Each write result is stored here and not returned; the method always returns 1.
        Dim 回数 As Integer = 0
        ' Adds a divider naming the server to the export text before its entries.
        Log = "//設定名： " & 設定名.DisplayName & "  ----------" & vbCrLf
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "s_name", 設定名.DisplayName.Trim, "ServerName")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "URL", 設定名.BasePath.Trim, "URL")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "port", 設定名.Port.ToString, "Port")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "Basic_ID", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, 設定名.UserName.Trim), "// LoginID")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "Basic_PW", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, 設定名.Password.Trim), "// LoginPW")

        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "BaseFolder", 設定名.RootFolder.Trim, "BaseFolder")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "DAV_BaseFolder", 設定名.BackupSuffix.Trim, "DAV_Base")

        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "UpLoadMaxSixe", 設定名.MaxUploadMb.ToString, "UpLoadMaxSixe")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "ErrorTryMax", 設定名.PauseSeconds.ToString, "ErrorTryMax")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "ErrorSleep", 設定名.RetryWaitMs.ToString, "ErrorSleep")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "TimeOut", 設定名.TimeoutMs.ToString, "TimeOut")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "RnHeader", 設定名.RenamePrefix.Trim, "RnHeader")

        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "UpScCheck", 設定名.RetryLimit.ToString, "UpScCheck")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "FileNameEncodeFG", 設定名.ConnectionMode.ToString, "FileNameEncodeFG")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "FileBkUpNumber", 設定名.RetryCount.ToString, "FileBkUpNumber")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "FileCutSize", 設定名.SplitSizeMb.ToString, "FileCutSize")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "ResponseSleepTime", 設定名.SlowDelayMs.ToString, "ResponseSleepTime")

        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "proxyFG", 設定名.ProxyMode.ToString, "")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "proxy_URL", 設定名.ProxyHost.Trim, "")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "proxy_ID", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, 設定名.ProxyUser.Trim), "")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "proxy_PW", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, 設定名.ProxyPassword.Trim), "")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "proxy_Bypass", _helper.文字列分離変換(設定名.ProxyBypassList, "~!"), "")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "FileBcodeFg", FormatBool(設定名.PathCodecEnabled), "FileBcodeFg")
        回数 = WriteSectionValue(設定ｾｸｼｮﾝ名, "FilePassWord", ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, 設定名.CodecKey.Trim), "FilePassWord")

        ' The result is always 1, whatever the individual writes returned.
        Return (1)
    End Function

    ''' <summary>
    ''' Section "StartMode" &amp; ID, for example ID 2 gives "StartMode2". The item and data are
    ''' trimmed, and the WriteSectionValue result is returned unchanged.
    ''' </summary>
    Public Function SetStartMode(ByVal ID As Integer, ByVal 項目 As String, ByVal データ As String) As Integer
        Dim ASS As String = My.Application.Info.AssemblyName
        Dim 戻り値 As Integer = 0
        戻り値 = WriteSectionValue("StartMode" & ID.ToString, 項目.Trim, データ.Trim, "")
        Return (戻り値)
    End Function

    ''' <summary>
    ''' Reads from the same "StartMode" &amp; ID section that SetStartMode writes. The default is
    ''' trimmed before use, and "0" is returned when none is given.
    ''' </summary>
    Public Function GetStartMode(ByVal ID As Integer, ByVal 項目 As String, Optional ByVal 説明 As String = "0") As String

        Dim ASS As String = My.Application.Info.AssemblyName
        Dim データ As String = ""

        データ = ReadValueOrDefault("StartMode" & ID.ToString, 項目.Trim, 説明.Trim)
        Return (データ)

    End Function

    '********************************************************************************
    '　概要　   :　区分ごとの運用データ（UpDnStop 等）を、セクション "Setting" & 区分 に書き込む
    '********************************************************************************
    Public Function WriteSetting(ByVal 区分 As String, ByVal 項目 As String, ByVal データ As String) As Integer
        ' The category is trimmed before it is joined, so " A " writes to section "SettingA".
        Return WriteSectionValue("Setting" & 区分.Trim, 項目.Trim, データ.Trim, "")
    End Function

    '********************************************************************************
    '　概要　   :　WriteSetting と同じセクションから読み込む。無い場合は 既定値
    '********************************************************************************
    Public Function ReadSetting(ByVal 区分 As String, ByVal 項目 As String, Optional ByVal 既定値 As String = "") As String
        ' The default is trimmed as well, so a default of " x " comes back as "x".
        Return ReadValueOrDefault("Setting" & 区分.Trim, 項目.Trim, 既定値.Trim)
    End Function

    '********************************************************************************
    '　概要　   :　指定の設定ファイルの起動モード（"StartMode" & InstanceId）に書き込む
    '********************************************************************************
    Public Function WriteValue(ByVal 設定ﾌｧｲﾙ名 As String, ByVal 項目 As String, ByVal データ As String) As Integer
        ' An empty path or one equal to the current file writes through this instance. Any other
        ' path opens a second AppConfig on that file. The comparison is on the exact trimmed text,
        ' so a different spelling of the same path also opens a second instance.
        Dim 設定 As AppConfig = Me
        If 設定ﾌｧｲﾙ名.Trim <> "" AndAlso 設定ﾌｧｲﾙ名.Trim <> _settingsPath Then 設定 = New AppConfig(設定ﾌｧｲﾙ名.Trim)
        ' The section is always the one for AppGlobals.InstanceId, for example "StartMode1" when
        ' that id is 1.
        Return 設定.SetStartMode(AppGlobals.InstanceId, 項目, データ)
    End Function

    ''' <summary>
    ''' Value type holding every global setting. Copying it copies all the fields, but Servers is an
    ''' array, so a copy still shares the same server array.
    ''' </summary>
    Public Structure ConfigData
        ''' <summary>
        ''' ReDim in LoadSettings sizes this to AppGlobals.CONサーバー数 entries. SaveSettings indexes it
        ''' the same way.
        ''' </summary>
        Public Servers() As WebDavClient.ConnectionSettings
        Public SystemTitle As String
        ''' <summary>
        ''' Held decrypted in memory and encrypted only when written.
        ''' </summary>
        Public SysPassword As String
        ''' <summary>
        ''' Stored in the file as FormatBool text and read back with ParseDigitFlag.
        ''' </summary>
        Public SyncEnabled As Boolean
        Public FontType As String
        Public FontSize As Integer
        Public FontMainFolder As Integer
        Public DownloadDestination As Integer
        Public DownloadOverwrite As Boolean
        Public DownloadShiftCount As Integer
        Public FileShareEnabled As Boolean
        Public UserPassword As String
        ''' <summary>
        ''' Never blank after LoadSettings, because an empty stored value is replaced by the
        ''' AppGlobals constant.
        ''' </summary>
        Public CopPassword As String
        Public WeightTime As Integer
        Public ProcessDisplay As String
        Public ArchiveMode As Integer
        Public FtpSysLogFlag As String
        Public WorkFolderDeleteFlag As String
        Public CopyEndMessage As Boolean
        Public UpdateMessageDisplay As Boolean
        Public NoCompression As Boolean
        ''' <summary>
        ''' After loading this has no spaces, full-width spaces or tabs, is upper case, and has
        ''' passed through EnsureEnding with a comma.
        ''' </summary>
        Public NoCompressExtensions As String
        Public LogDisplayPeriod As Integer
        ''' <summary>
        ''' Read from section "web" with default 1, then copied into every server's ProxyMode by
        ''' LoadSettings.
        ''' </summary>
        Public ProxyFlag As Integer
        Public ProxyUrl As String
        Public ProxyId As String
        Public ProxyPassword As String
        ''' <summary>
        ''' Raw text passed through 文字列分離取得 to build each server's bypass list.
        ''' </summary>
        Public ProxyBypass As String
        ''' <summary>
        ''' Stored as "True"/"False" text, unlike the digit flags.
        ''' </summary>
        Public TimerDisplay As Boolean
        Public TimerStart As String
        Public TimerHours As Integer
        Public TimerMinutes As Integer
        Public IconExcludeMask As String
        Public IconMatchMask As String
        Public IconSet As String
        Public AccessDb1 As String
        Public AccessDb2 As String
        Public AccessDb3 As String
        Public AccessPassword1 As String
        Public AccessPassword2 As String
        Public AccessPassword3 As String
        Public SqlBatchFile1 As String
        Public SqlBatchFile2 As String
        Public SqlBatchFile3 As String
        Public SqlBackupFile1 As String
        Public SqlBackupFile2 As String
        Public SqlBackupFile3 As String
        Public SqlId1 As String
        Public SqlId2 As String
        Public SqlId3 As String
        Public SqlPassword1 As String
        Public SqlPassword2 As String
        Public SqlPassword3 As String
        Public FileDownloadUrlNo As Integer
        Public FileDownloadFolder As String
        Public FileDownloadProjectIndex As Integer
        ''' <summary>
        ''' Written as FormatBool text encrypted with StartupModule.CryptKey, and parsed as a digit
        ''' flag after decrypting.
        ''' </summary>
        Public OpcFlag As Boolean
        ''' <summary>
        ''' Encrypted as number text on save and turned back into a number with Val on load.
        ''' </summary>
        Public OecCode As Integer
        Public OetSetting As String
        Public SpSetting As String
        Public ReservedText1 As String
        Public ReservedText2 As String
        Public ReservedText3 As String
        Public ReservedNumber1 As Integer
        Public ReservedFlag1 As Boolean
        Public ReservedText4 As String
        Public ReservedNumber2 As Integer
    End Structure

End Class
