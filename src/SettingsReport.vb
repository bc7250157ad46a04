''' <summary>
''' Builds a plain-text settings sheet from StartupModule.Ini.Settings and
''' FolderSettings.FolderSlots, followed by a fixed guide for restoring files by hand, and offers it
''' in two ways. SaveSettingsReport passes the sheet to FileUtil.eyd for Fonline.dat in the work
''' folder and returns that call's result. ShowReport writes the sheet as UTF-8 text into the log
''' folder and opens it through Explorer. Both call cwgetInfoFilePW, which rebuilds the whole sheet
''' each time, so every output carries the settings and timestamp of that moment. The two
''' module-level helper objects are created once and shared by all calls.
''' </summary>
Module SettingsReport

    ''' <summary>
    ''' クラス定義
    ''' </summary>

    Private cwAgent As New BackupSettings
    ''' <summary>
    ''' Both helpers are created when the module is first used and live for the rest of the process.
    ''' cwAgent is used only while building the sheet, and cwDataBind only by ShowReport to
    ''' normalise its output path.
    ''' </summary>
    Private cwDataBind As New FileCollector

    ''' <summary>
    ''' There is no Try block here, so an exception thrown while building the sheet or inside
    ''' FileUtil.eyd reaches the caller. ShowReport, by contrast, catches errors and reports them to
    ''' the user.
    ''' </summary>
    Public Function SaveSettingsReport() As Integer
        '----------------------------------------------------------------------------------------
        ' 機能      : システム情報をファイルに暗号化で収容する
        '----------------------------------------------------------------------------------------
        Dim fn As String
        Dim wPw As String
        ' Starts at 0, but the eyd result always overwrites it before it is returned.
        Dim ret As Integer = 0

        ' Built by plain concatenation, not through cwDataBind.NormalizePath as ShowReport does,
        ' so the result depends on how AppGlobals.WorkFolder is written.
        fn = AppGlobals.WorkFolder & "\" & "Fonline.dat"
        ' The sheet is rebuilt here on every save, so its header timestamp is the time of this
        ' call and not the time of any earlier ShowReport.
        wPw = cwgetInfoFilePW()
        ' The sheet text is the second argument. The target is always Fonline.dat under
        ' AppGlobals.WorkFolder, and eyd's return value is passed back unchanged.
        ret = FileUtil.eyd(fn, wPw, AppGlobals.KeySeed)

        SaveSettingsReport = ret

    End Function

    ''' <summary>
    ''' Writes the same sheet text that SaveSettingsReport hands to eyd, but as a readable file, and
    ''' it shows a message box instead of returning a status.
    ''' </summary>
    Public Sub ShowReport()
        '----------------------------------------------------------------------------------------
        ' 機能      : システム情報（設定シート）をログフォルダにテキストで書き、開く（印刷・保管用）
        '             ログフォルダのファイルは、起動時に７日で削除される。
        '----------------------------------------------------------------------------------------
        Dim fn As String

        ' The file name is fixed, so each call replaces the sheet written by the previous call.
        fn = cwDataBind.NormalizePath(AppGlobals.LogFolder & "\" & "Fonline設定シート.txt")
        Try
            ' WriteAllText creates the file or overwrites it. Encoding.UTF8 writes a byte-order
            ' mark, which helps editors read the Japanese text correctly.
            System.IO.File.WriteAllText(fn, cwgetInfoFilePW(), System.Text.Encoding.UTF8)
            ' The path is wrapped in double quotes so that Explorer receives it as one argument
            ' even when the folder contains spaces. Explorer then opens the .txt file with its
            ' associated program. Process.Start returns without waiting.
            Process.Start("EXPLORER.EXE", """" & fn & """")
        Catch ex As Exception
            ' Catches failures from both the write and the launch. The message appends ex.Message
            ' after a blank line, and the dialog title is left empty.
            MessageBox.Show("設定シートの表示に失敗しました。" & vbCrLf & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' This builds the whole recovery sheet text, which SaveSettingsReport hands to FileUtil.eyd.
    ''' Fields are printed straight from Ini.Settings and FolderSlots, except Password 1, which goes
    ''' through cwAgent.RemoveSuffix with AppGlobals.cyd first.
    ''' </summary>
    Private Function cwgetInfoFilePW() As String

        ' wstr collects the entire sheet. Every appended piece ends with vbNewLine, so each field
        ' sits on its own line.
        Dim wstr As String = ""
        ' wstr1 holds the label for the proxy mode and wstr2 the label for the archive mode. Both
        ' start empty so that unknown codes print no label.
        Dim wstr1 As String = ""
        Dim wstr2 As String = ""

        ' A value outside 0 to 2 leaves wstr1 empty, so the sheet shows only the raw number with
        ' no label.
        Select Case StartupModule.Ini.Settings.ProxyFlag
            Case 0
                wstr1 = " (使用しない)"
            Case 1
                wstr1 = " (IEの設定を使用)"
            Case 2
                wstr1 = " (明示的に指定)"
            Case Else
                ' 何もしない
        End Select

        ' A value outside 0 to 3 leaves wstr2 empty, so only the raw number is printed.
        Select Case StartupModule.Ini.Settings.ArchiveMode
            Case 0
                wstr2 = " (しない)"
            Case 1
                wstr2 = " (無限鍵暗号)"
            Case 2
                wstr2 = " (Zip 256bitAES暗号)"
            Case 3
                wstr2 = " (Fx ２重暗号)"
            Case Else
                ' 何もしない
        End Select

        wstr = ""
        wstr = wstr & "                      もしもの場合、データ戻す時に必要です。" & vbNewLine
        wstr = wstr & "                            印刷して、大切に保管して下さい。" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "【重要】ハード構成を大きく変えると、読めなくなる可能性があります。" & vbNewLine
        wstr = wstr & "        その時は、この情報で戻して下さい。          " & vbNewLine
        wstr = wstr & "  注意）このファイルは、数日後に削除されます。" & vbNewLine
        wstr = wstr & "************************************************************" & vbNewLine
        ' In a .NET custom format string, "/" and ":" become the current culture's date and time
        ' separators, so the printed stamp can look different on machines with other locales.
        wstr = wstr & "* Fonline設定シート   " & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & vbNewLine
        wstr = wstr & "************************************************************" & vbNewLine
        wstr = wstr & "" & vbNewLine

        wstr = wstr & "Password 1   = " & cwAgent.RemoveSuffix(StartupModule.Ini.Settings.UserPassword, AppGlobals.cyd) & vbNewLine
        ' When cka equals AppGlobals.CONCopy操作パスワード初期値, nothing is printed after the equals sign.
        If StartupModule.Ini.Settings.CopPassword = AppGlobals.CONCopy操作パスワード初期値 Then
            wstr = wstr & "Password 2   = " & vbNewLine
        Else
            wstr = wstr & "Password 2   = " & StartupModule.Ini.Settings.CopPassword & vbNewLine
        End If

        ' プロキシ設定
        wstr = wstr & "proxy_URL    = " & StartupModule.Ini.Settings.ProxyUrl & vbNewLine
        wstr = wstr & "proxy_ID     = " & StartupModule.Ini.Settings.ProxyId & vbNewLine
        wstr = wstr & "proxy_PW     = " & StartupModule.Ini.Settings.ProxyPassword & vbNewLine
        ' The numeric flag is turned into text by the & operator and followed by its label. For
        ' example, ProxyFlag 2 prints "プロキシ設定 = 2 (明示的に指定)", while ProxyFlag 5 prints just "プロキシ設定
        ' = 5".
        wstr = wstr & "プロキシ設定 = " & StartupModule.Ini.Settings.ProxyFlag & wstr1 & vbNewLine

        ' 暗号コード
        wstr = wstr & "圧縮暗号化   = " & StartupModule.Ini.Settings.ArchiveMode & wstr2 & vbNewLine
        wstr = wstr & "" & vbNewLine

        ' 接続設定
        For ii As Integer = 0 To AppGlobals.ServerCount - 1
            ' Headings count from 1: for ii = 0 the heading reads "-- 接続設定1：" followed by
            ' DisplayName. Servers must hold at least AppGlobals.ServerCount entries, or indexing
            ' throws. A ServerCount of 0 prints no server blocks at all.
            wstr = wstr & "-- 接続設定" & (ii + 1).ToString & "：" & StartupModule.Ini.Settings.Servers(ii).DisplayName & "   -------" & vbNewLine
            wstr = wstr & "WebDAV URL   = " & StartupModule.Ini.Settings.Servers(ii).BasePath & vbNewLine
            wstr = wstr & "BaseFolder   = " & StartupModule.Ini.Settings.Servers(ii).RootFolder & vbNewLine
            wstr = wstr & "Login_ID     = " & StartupModule.Ini.Settings.Servers(ii).UserName & vbNewLine
            wstr = wstr & "Login_PW     = " & StartupModule.Ini.Settings.Servers(ii).Password & vbNewLine

            wstr = wstr & "FileCutSize  = " & StartupModule.Ini.Settings.Servers(ii).SplitSizeMb.ToString() & vbNewLine
            wstr = wstr & "FileBcodeFg  = " & StartupModule.Ini.Settings.Servers(ii).PathCodecEnabled.ToString() & vbNewLine
            wstr = wstr & "FilePassWord = " & StartupModule.Ini.Settings.Servers(ii).CodecKey & vbNewLine
            ' The text after the equals sign is fixed rather than read from settings, so every
            ' server block shows the same words.
            wstr = wstr & "Login HP     =  メモ" & vbNewLine
        Next ii
        wstr = wstr & "" & vbNewLine

        ' Access バックアップ設定
        If StartupModule.IsLicensed Then
            ' The Access and database blocks are added only when StartupModule.IsLicensed is true.
            ' Otherwise the sheet goes straight from the server blocks to the folder blocks.
            wstr = wstr & "-- Access バックアップ設定 -------" & vbNewLine
            wstr = wstr & "AccessMdb_1  = " & StartupModule.Ini.Settings.AccessDb1 & vbNewLine
            wstr = wstr & "AccessMdb_2  = " & StartupModule.Ini.Settings.AccessDb2 & vbNewLine
            wstr = wstr & "AccessMdb_3  = " & StartupModule.Ini.Settings.AccessDb3 & vbNewLine
            wstr = wstr & "AccessPw_1   = " & StartupModule.Ini.Settings.AccessPassword1 & vbNewLine
            wstr = wstr & "AccessPw_2   = " & StartupModule.Ini.Settings.AccessPassword2 & vbNewLine
            wstr = wstr & "AccessPw_3   = " & StartupModule.Ini.Settings.AccessPassword3 & vbNewLine
            ' データーベースバックアップ設定
            wstr = wstr & "-- データベース バックアップ設定 -------" & vbNewLine
            wstr = wstr & "DB BatFile_1 = " & StartupModule.Ini.Settings.SqlBatchFile1 & vbNewLine
            wstr = wstr & "DB BatFile_2 = " & StartupModule.Ini.Settings.SqlBatchFile2 & vbNewLine
            wstr = wstr & "DB BatFile_3 = " & StartupModule.Ini.Settings.SqlBatchFile3 & vbNewLine
            wstr = wstr & "DB bkupFile_1= " & StartupModule.Ini.Settings.SqlBackupFile1 & vbNewLine
            wstr = wstr & "DB bkupFile_2= " & StartupModule.Ini.Settings.SqlBackupFile2 & vbNewLine
            wstr = wstr & "DB bkupFile_3= " & StartupModule.Ini.Settings.SqlBackupFile3 & vbNewLine
            wstr = wstr & "DB ID_1      = " & StartupModule.Ini.Settings.SqlId1 & vbNewLine
            wstr = wstr & "DB ID_2      = " & StartupModule.Ini.Settings.SqlId2 & vbNewLine
            wstr = wstr & "DB ID_3      = " & StartupModule.Ini.Settings.SqlId3 & vbNewLine
            wstr = wstr & "DB PW_1      = " & StartupModule.Ini.Settings.SqlPassword1 & vbNewLine
            wstr = wstr & "DB PW_2      = " & StartupModule.Ini.Settings.SqlPassword2 & vbNewLine
            wstr = wstr & "DB PW_3      = " & StartupModule.Ini.Settings.SqlPassword3 & vbNewLine
            wstr = wstr & "" & vbNewLine
        End If

        '** フォルダバックアップ設定１〜３
        For ii As Integer = 0 To 2
            ' Exactly three folder blocks are printed, one each for indexes 0, 1 and 2, whether or
            ' not a slot is in use. FolderSlots therefore needs at least three entries. These
            ' field lines start with a space and have no space after the equals sign, unlike the
            ' fields above.
            wstr = wstr & "-- フォルダ バックアップ設定 " & (ii + 1).ToString & " -------" & vbNewLine
            wstr = wstr & " FBp_Folder   =" & FolderSettings.FolderSlots(ii).FolderPath & vbNewLine
            wstr = wstr & " FBp_ExcMask  =" & FolderSettings.FolderSlots(ii).ExcludeMask & vbNewLine
            wstr = wstr & " FBp_MatchMask=" & FolderSettings.FolderSlots(ii).IncludeMask & vbNewLine
            wstr = wstr & " FBp_BatFile  =" & FolderSettings.FolderSlots(ii).BatchFile & vbNewLine
            wstr = wstr & " FBp_number   =" & FolderSettings.FolderSlots(ii).Number & vbNewLine
            wstr = wstr & " FBp_Size     =" & FolderSettings.FolderSlots(ii).Size & vbNewLine
        Next

        ' Everything from here to the end is fixed guide text that does not depend on any setting.
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "************************************************************" & vbNewLine
        wstr = wstr & "* オンラインストレージから、手作業で戻す手順 " & vbNewLine
        wstr = wstr & "************************************************************" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "１．概要" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        ' The cipher names quoted in this guide match the wstr2 labels for ckd 1, 2 and 3. Change
        ' them together so the sheet stays consistent with itself.
        wstr = wstr & "暗号化方式として、「Zip 256bitAES暗号」 を選択した場合、" & vbNewLine
        wstr = wstr & "このソフトがなくても、アップロードしたファイルを元に戻す事が可能となっています。" & vbNewLine
        wstr = wstr & "手作業で、元に戻す時の手順を説明します。" & vbNewLine
        wstr = wstr & "1) プロバイダ提供の管理用ホームページから、ファイルをダウンロードします。" & vbNewLine
        wstr = wstr & "2) ファイルが分割されている場合は、結合して、ひとつのファイルに戻します。" & vbNewLine
        wstr = wstr & "3) それを、Zip解凍ツールを使って、解凍、解読します。" & vbNewLine
        wstr = wstr & "   注）ファイル名が暗号化されていても、中身は、この手続きで戻すことが出来ます。" & vbNewLine
        wstr = wstr & "   注）「無限鍵暗号」「Fx ２重暗号」を選択した場合は、このソフトがないと戻せません。 " & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "２．事前に準備するもの" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "1)  このソフト初期設定時に設定した Zipパスワード" & vbNewLine
        wstr = wstr & "2)  プロバイダ管理ホームページのURL と、ID、パスワード" & vbNewLine
        wstr = wstr & "3)  Zip解凍ツール(7-Zip 等)" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "３．プロバイダのホームページから、戻したいファイルをダウンロードする。" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "オンラインストレージを提供しているプロバイダは、必ず、管理画面のホームページを準備しています。" & vbNewLine
        wstr = wstr & "この管理画面を使って、アップロードしたファイルをダウンロードすることが可能です。" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "1) まず、URL を入力して、管理画面を開きます。" & vbNewLine
        wstr = wstr & "   この画面を開く時に、必ず、ログインIDと、パスワードを聞かれますの、メモを見ながら、入力します。" & vbNewLine
        wstr = wstr & "   具体的手順は、各プロバイダ毎に異なっています。" & vbNewLine
        wstr = wstr & "   詳細は各プロバイダのホームページを参照して下さい。" & vbNewLine
        wstr = wstr & "   ログインIDと、パスワードは、申込み時に、登録したものです。" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "2) 管理画面が開くと、ファイルの一覧が表示されるので、必要なファイルを見つけます。" & vbNewLine
        wstr = wstr & "   例：○○.doc  のファイルをアップロードした場合、" & vbNewLine
        ' These examples show how an uploaded file name is formed: ".zip" is appended to the
        ' original name, "-s" plus a three-digit number is added for each split part, and "_b"
        ' plus a number marks an older generation.
        wstr = wstr & "   分割していない場合：○○.doc.zip" & vbNewLine
        wstr = wstr & "   分割した場合      ：○○.doc.zip-s001 ～ ○○.doc.zip-snnn  となっています。" & vbNewLine
        wstr = wstr & "   末尾に、○○.doc.zip_b1 と、『 _bn 』 が付いているファイルは、過去世代のファイルです。" & vbNewLine
        wstr = wstr & "   もし、変更前の過去世代のファイルを戻したい場合は、これをダウンロードします。" & vbNewLine
        wstr = wstr & "   フォルダ構成は、基本的に、ローカルのパソコンのままです。" & vbNewLine
        wstr = wstr & "   Access と、DB をバックした場合は、フォルダが少し特殊です。" & vbNewLine
        ' These folder patterns are the only place in the guide that describes where Access and
        ' database backups are stored. If they are moved elsewhere, update this text to match.
        wstr = wstr & "    Accessの場合：bkup/^~!ac/n/AccessDBfile" & vbNewLine
        wstr = wstr & "    DB    の場合：bkup/^~!db/n/dbbackupfile" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "４．分割したアップした場合は、結合して、ひとつのファイルにもどす。" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "コマンドプロンプトの画面を開いて、次のCopyコマンドを実行すれば、結合できます。" & vbNewLine
        ' Binary concatenation only works when the parts are joined in s001, s002, ... order. Any
        ' other order gives a zip that will not open.
        wstr = wstr & "copy /b ○○.doc.zip-s001+○○.doc.zip-s002+...+○○.doc.zip-s00n   ○○.doc.zip" & vbNewLine
        wstr = wstr & "" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "５．Zip解凍ツールを使って、解凍、解読します。" & vbNewLine
        wstr = wstr & "--------------------------------------------------" & vbNewLine
        wstr = wstr & "Windows標準のZip解凍機能では、解凍出来ません。256bitAES 暗号に対応していない為です。" & vbNewLine
        wstr = wstr & "7-Zip か、ALZip 等の高機能な解凍ツールを使います。両方とも、フリーです。" & vbNewLine
        wstr = wstr & "7-Zipダウンロード先： http://sevenzip.sourceforge.jp/" & vbNewLine
        wstr = wstr & "解凍時に、パスワードを求められますので、このソフトに登録したパスワードを入力します。" & vbNewLine
        wstr = wstr & "以上です。" & vbNewLine

        ' Assigning to the function name sets the value that SaveSettingsReport and ShowReport
        ' receive.
        cwgetInfoFilePW = wstr

    End Function

End Module
