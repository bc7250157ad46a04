' Adds up the sizes of files stored under a folder on the web server, keeping entries that have
' parts apart from plain files. ScanFolderTotals writes shared settings values, puts a new
' WebDavClient into AppGlobals.WebClient and turns the folder into a web path. ScanFolderRecursive
' then lists each folder with FetchEntries, adds file sizes into the two ByRef totals and calls
' itself for every subfolder. The totals are only ever added to, so callers pass them in holding
' the value to start from. The first listing failure shows a message, and its negative code
' returns up through every level.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System
Imports System.Management
Imports System.Security.Cryptography


Module WebFolderScanner

    ''' <summary>
    ''' Module-level helpers: label updates and the server key and path building.
    ''' </summary>
    Dim m_cmnFunc As New BackupSettings
    Dim m_clsEncode As New PathBuilder

    '' --------------------------------------------------------------------------------
    ''   機能     :  Web上のフォルダ内ファイルサイズの合計を求める
    ''   引数     :  int        plMsqOrder      -  I   : MyServer Order
    ''   　       :  string     pstrStartFolder - I : 対象フォルダ 
    ''   　       :  Long       ref plngFileSize      - 戻り: 通常ファイルのサイズ合計
    ''   　       :  Long       ref plngSplitFileSize - 戻り: 分割ファイルのサイズ合計
    ''   　       :  Label      fpoMsgLbl   -  I   : Msg Label
    ''   戻り値   :  1= 成功、<0= エラー
    ''   機能説明 :  
    ''   備考     :  
    '' --------------------------------------------------------------------------------
    Function ScanFolderTotals(ByVal plMsqOrder As Integer, ByVal pstrStartFolder As String, _
                            ByRef plngFileSize As Long, ByRef plngSplitFileSize As Long, _
                              Optional ByRef fpoMsgLbl As Label = Nothing, Optional ByRef fpoMsgLbl1 As Label = Nothing) As Integer
        Dim lintret As Integer = 0

        ' These values are written to the shared Ini.Settings and stay set after the call returns.
        StartupModule.Ini.Settings.ReservedText1 = m_clsEncode.bzuMakeServerKey(StartupModule.Ini.Settings.Servers(plMsqOrder).BasePath)
        StartupModule.Ini.Settings.ReservedText3 = "9999"
        StartupModule.Ini.Settings.ReservedNumber1 = 9

        'Web接続の準備
        AppGlobals.WebClient = New WebDavClient(StartupModule.Ini.Settings.Servers(plMsqOrder), "", "", "", False)
        WebSettingsHelper.ConfigureWebSettings(AppGlobals.WebClient)
        AppGlobals.WebClient.LogFilePath = AppGlobals.WebLogFilePath

        ' Built the same way as the folder path in DeleteFolderPhysical.
        Dim lstrWebFolder As String = m_clsEncode.CollapseSeparators("/" & StartupModule.Ini.Settings.Servers(plMsqOrder).BackupSuffix.Trim & "/" & AppGlobals.WebClient.NormalizePath(pstrStartFolder), "/")

        m_cmnFunc.SetLabelText(StartupModule.Ini.Settings.ReservedText1, fpoMsgLbl)

        ' The scan starts at level 0, so the top folder is handled as level 1. The first label is
        ' not passed down, and listing progress goes to the second label.
        lintret = ScanFolderRecursive(plMsqOrder, lstrWebFolder, plngFileSize, plngSplitFileSize, Nothing, fpoMsgLbl1, 0)

        Return lintret
    End Function

    '' --------------------------------------------------------------------------------
    ''   機能     :  Web上のフォルダを下層まで辿り、ファイルサイズを合計する
    ''   引数     :  int        plMsqOrder      -  I   : MyServer Order
    ''   　       :  string     pstrFolder      - I : 対象フォルダ（Web）
    ''   　       :  Long       ref plngFileSize      - 戻り: 通常ファイルのサイズ合計
    ''   　       :  Long       ref plngSplitFileSize - 戻り: 分割ファイルのサイズ合計
    ''   　       :  Label      fpoMsgLbl   -  I   : Msg Label
    ''   　       :  int        pintLevel   -  I   : フォルダ階層
    ''   戻り値   :  1= 成功、<0= エラー
    ''   機能説明 :  
    ''   備考     :  
    '' --------------------------------------------------------------------------------
    Function ScanFolderRecursive(ByVal plMsqOrder As Integer, ByVal pstrFolder As String, _
                            ByRef plngFileSize As Long, ByRef plngSplitFileSize As Long, _
                              Optional ByRef fpoMsgLbl As Label = Nothing, Optional ByRef fpoMsgLbl1 As Label = Nothing, _
                              Optional ByVal pintLevel As Integer = 0) As Integer
        Dim lintCnt As Integer
        Dim lintRtn As Integer
        Dim larrWork As WebDavClient.RemoteEntry()
        Dim larrEntries As WebDavClient.RemoteEntry() = New WebDavClient.RemoteEntry() {}

        larrWork = New WebDavClient.RemoteEntry() {}
        lintRtn = 0
        ' The level is 1 for the top folder, 2 for its subfolders, and so on.
        pintLevel = pintLevel + 1

        'Web のファイルリスト取得
        lintRtn = AppGlobals.WebClient.FetchEntries(pstrFolder, larrEntries, fpoMsgLbl1, False)
        If lintRtn < 0 Then
            MessageBox.Show("Web のファイルリストの取得に失敗しました。" & vbCrLf & vbCrLf & _
                            "Folder=" & pstrFolder & vbCrLf & vbCrLf & _
                            AppGlobals.WebClient.LastErrorMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The totals keep whatever was added before the failure.
            Return lintRtn
        End If

        lintCnt = 0

        Dim i As Integer
        Dim j As Integer

        'ファイルのサイズを合計
        For i = 0 To larrEntries.Length - 1
            ' Only Kind 1 entries are summed; PartCount decides the total. Sizes 100 and 200 with
            ' PartCount 0 plus 300 with PartCount 3 add 300 to each total.
            If larrEntries(i).Kind = 1 Then
                If larrEntries(i).PartCount = 0 Then
                    plngFileSize = plngFileSize + larrEntries(i).Size
                Else
                    plngSplitFileSize = plngSplitFileSize + larrEntries(i).Size
                End If
            End If
        Next

        '下層のフォルダを処理
        For j = 0 To larrEntries.Length - 1
            ' Kind 2 entries are subfolders; blank or "/" names are skipped so the folder itself
            ' is not listed again. A child's path is its RootRelativePath followed by its
            ' BaseName.
            If larrEntries(j).Kind = 2 AndAlso (larrEntries(j).Name.Trim() <> "" And larrEntries(j).Name.Trim() <> "/") Then
                lintRtn = ScanFolderRecursive(plMsqOrder, larrEntries(j).RootRelativePath & larrEntries(j).BaseName, _
                                               plngFileSize, plngSplitFileSize, fpoMsgLbl, fpoMsgLbl1, pintLevel)
                ' A failure deep in the tree stops all remaining sibling folders as well.
                If lintRtn < 0 Then
                    Return lintRtn
                End If
            End If
        Next

        ' 1 means every folder below pstrFolder was listed and added to the totals.
        Return 1

    End Function

End Module
