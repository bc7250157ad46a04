' Wraps DotNetZip so a Windows Forms caller can build zip archives from one file, one folder or a
' collected list of files, extract all or one entry, and list or inspect entries. Entry names are
' read and written as shift_jis on every path. Each public operation first clears the shared _Log
' builder and then appends the paths or entry names it handles. The progress bars and labels given
' to the constructor are updated by the two event handlers. Those handlers are attached only for
' the length of one Save or Extract, and only when the second progress bar was supplied. Errors go
' to the caller's pvErrMsg when it is not Nothing, and to a MessageBox otherwise.
Imports System.IO
Imports System.Text
Imports Ionic.Zip
Imports Ionic.Zlib

''' <summary>
''' .NET zip圧縮・解凍処理 (DotNetZip利用) のクラス</summary>
Public Class ZipArchiver
    Public Const VersionText As String = "1.0.0.0,   2014/11/15"   'このライブラリ(DLL)の 名称,version,date
    Public Const LicenseNotice As String = "DotNetZip を使用。(Microsoft Public License)"   'このライブラリ(DLL)の 方式
    Public Const CopyrightNotice As String = "Copyright (c) 2000,2001,2002,2003 ymnk, JCraft,Inc. All rights reserved."

    ''' <summary>
    ''' Set by Release so a second call does not clear the control references again.
    ''' </summary>
    Protected _isDisposed As Boolean = False

#Region "変数,クラス,定数"
    ''' <summary>
    ''' Overall bar: item count in CompressFiles, entry count while extracting. The second bar
    ''' tracks bytes of the current entry, and its presence alone decides whether the progress
    ''' handlers are attached at all.
    ''' </summary>
    Private pg_TotalBar As ProgressBar = Nothing
    Private pg_SonotaBar As ProgressBar = Nothing
    ''' <summary>
    ''' Divisor for byte counts too large for a ProgressBar's Integer range; 5,000,000,000 bytes
    ''' becomes 500,000.
    ''' </summary>
    Const pg_ONEMAN As Long = 10000
    ''' <summary>
    ''' Scratch values shared by both progress handlers before being cast to Integer for the bar.
    ''' </summary>
    Dim pg_maximam As Long = 0
    Dim pg_value As Long = 0

    Private label_Kind As Label = Nothing   'アーカイブ名
    Private label_KaitouKensu As Label = Nothing   '解凍数
    Private label_sozai_start_finish As Label = Nothing
    ''' <summary>
    ''' Count of AfterExtractEntry events seen in the current extraction, reset when a
    ''' BeforeExtractAll event arrives.
    ''' </summary>
    Private _now_searching_kaitokensu As Integer = 0     '現在解凍中
    ''' <summary>
    ''' File-entry total, filled by ExtractFile only when the overall bar exists; it stays 0
    ''' otherwise, so the per-entry bar and label update in zip_ExtractProgress never runs then.
    ''' </summary>
    Private _all_kaitokensu As Integer = 0   '解凍対象の件数
    ''' <summary>
    ''' Used both as the parallel-deflate threshold and as the divisor in the file-size test before
    ''' each AddFile.
    ''' </summary>
    Private Const _BUFFER_SIZE As Integer = 65536
    ''' <summary>
    ''' Counts extraction events since the last entry started; every 100th bytes-written event
    ''' yields to the message loop.
    ''' </summary>
    Private cpy2Counter As Long = 0
    ''' <summary>
    ''' 圧縮・解凍時の単ファイル名ログ</summary>
    Private _Log As New StringBuilder(1024)

    ''' <summary>
    ''' Helper whose RemovePrefix and SetLabelText are used by CompressFiles.
    ''' </summary>
    Private DZip As New BackupSettings
    ''' <summary>
    ''' Supplies the file list for CompressFiles through its bvk method.
    ''' </summary>
    Private DZip_folder As New FileCollector
#End Region

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores the caller's controls by reference so the handlers can redraw them during long
    ''' operations; any of the optional ones may be Nothing and is then skipped.
    ''' </summary>
    Public Sub New(ByRef in_pg_TotalBar As ProgressBar, Optional ByRef in_pg_SonotaBar As ProgressBar = Nothing _
                  , Optional ByRef in_label_Kind As Label = Nothing, Optional ByRef in_label_sozai_finish As Label = Nothing _
                  , Optional ByRef in_label_sozai_start_finish As Label = Nothing)
        ' Starts the log empty for a fresh instance.
        Me._Log.Length = 0
        Me.pg_TotalBar = in_pg_TotalBar
        Me.pg_SonotaBar = in_pg_SonotaBar
        Me.label_Kind = in_label_Kind
        Me.label_KaitouKensu = in_label_sozai_finish
        Me.label_sozai_start_finish = in_label_sozai_start_finish
    End Sub

    ''' <summary>
    ''' アンマネージリソースの解放
    ''' </summary>
    Public Overridable Sub Release(Optional ByVal disposing As Boolean = False)
        ' Exceptions are swallowed, so Release never throws; after it, the handlers see Nothing
        ' for every control and update nothing.
        Try
            If Me._isDisposed = False Then
                '____________________________________
                '確定   1方向リンクしかないもの
                pg_TotalBar = Nothing
                pg_SonotaBar = Nothing
                label_Kind = Nothing
                label_KaitouKensu = Nothing
                label_sozai_start_finish = Nothing
            End If
            Me._isDisposed = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 圧縮と解凍処理のログ(Log)</summary>
    Public ReadOnly Property Log() As String
        Get
            ' Holds only the most recent operation's output, because each operation (and
            ' ReadEntries when called internally) clears it first.
            Return Me._Log.ToString
        End Get
    End Property

    ''' <summary>
    ''' Zip 圧縮 解凍</summary>
    ''' <param name="pvsZip">(I  )圧縮：圧縮対象のパス　、解凍：zipファイルのフルパス</param>
    ''' <param name="pvsCmop_Dst_Path">(I  )圧縮：zipファイルのフルパス　、解凍：指定フォルダ</param>
    ''' <param name="pvsPass">(I  )パスワード　、圧縮でパスワードを入れなければ、パスワードなし</param>
    ''' <param name="pvCompF">(I  )圧縮     true:圧縮を行う      , false:解凍を行う</param>
    ''' <param name="pvHasSubFloDemo">(I  )圧縮する[True:する,False:しない]</param>
    ''' <param name="pvErrMsg">(O  )Err時のメッセージ  </param>
    ''' <param name="pv_label">未使用</param>
    ''' <returns>-1:Err, else 処理数</returns>
    Public Function RunArchive(pvsZip As String, pvsCmop_Dst_Path As String, pvsPass As String _
                                   , pvCompF As Boolean, pvHasSubFloDemo As Boolean _
                                   , Optional ByRef pvErrMsg As Object = Nothing _
                                   , Optional ByRef pv_label As Label = Nothing _
                                   , Optional pvIsEncrypt As Boolean = True) As Integer
        ' Only dispatches; the meaning of pvsZip and pvsCmop_Dst_Path swaps with pvCompF, and
        ' pv_label is not forwarded.
        Dim IntReturn As Integer = 0
        Me._Log.Length = 0 'ログ初期化
        ' For compression the destination argument is the zip path and pvsZip is the source;
        ' pvHasSubFloDemo becomes the compress-or-store flag and the archive comment is always
        ' empty.
        If pvCompF = True Then
            '___________________________
            '  圧縮
            IntReturn = CompressFile(pvsCmop_Dst_Path, pvsZip, pvsPass, pvHasSubFloDemo, pvErrMsg, "", pvIsEncrypt)
            Return IntReturn
        Else
            '___________________________
            'DotNetZip 解凍
            IntReturn = ExtractFile(pvsZip, pvsCmop_Dst_Path, pvsPass, pvErrMsg)
            Return IntReturn
        End If
    End Function

    ''' <summary>
    ''' DotNetZipのバージョン</summary>
    Public Function GetLibraryVersion() As String
        ' Reports the loaded DotNetZip assembly's version, not this class's VersionText.
        Return Ionic.Zip.ZipFile.LibraryVersion.ToString()
    End Function

    ''' <summary>
    ''' DotNetZipを利用し、1ファイル、フォルダを圧縮する</summary>
    ''' <param name="pvsZip">(I  )Zip圧縮ファイル (フルパス)</param>
    ''' <param name="pvsSrcFZ">(I  )圧縮対象ファイル(フォルダ) (フルパス) </param>
    ''' <param name="pvsPassword">(I  )パスワード 暗号化しない場合は省略</param>
    ''' <param name="pvbCompf">(I  )true:圧縮する(Default) 圧縮なし:false</param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <param name="pvStrComment">(I  )圧縮の説明</param>
    ''' <returns>-1) 処理失敗     1) 成功</returns>
    Public Function CompressFile(pvsZip As String, pvsSrcFZ As String _
                                                   , Optional pvsPassword As String = "" _
                                                   , Optional pvbCompf As Boolean = True _
                                                   , Optional ByRef pvErrMsg As Object = Nothing _
                                                   , Optional pvStrComment As String = "" _
                                                   , Optional pvIsEncrypt As Boolean = True) As Integer
        Dim IntRet As Integer
        Dim StrErrMsg As String
        Dim FileFG As Boolean = True    'ファイルだったらTrueフォルダ・ディレクトリだったらfalse
        Try
            Me._Log.Length = 0 'ログ初期化
            ' Decides file versus directory before opening the archive, so a missing path fails
            ' fast with -1 and no zip is created.
            If System.IO.File.Exists(pvsSrcFZ) Then
                FileFG = True
            ElseIf System.IO.Directory.Exists(pvsSrcFZ) Then
                FileFG = False
            Else
                StrErrMsg = "指定されたパスは、ファイルでも、フォルダでもありません。" & vbCrLf & vbCrLf & "Path=" & pvsSrcFZ
                ' Shared reporting rule: a caller that wants no dialog must pass an initialised
                ' object such as "" for pvErrMsg, because a Nothing argument sends the text to a
                ' MessageBox.
                If Not IsNothing(pvErrMsg) Then
                    pvErrMsg = StrErrMsg
                Else
                    MessageBox.Show(StrErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return -1
            End If

            ' shift_jis is used so Japanese entry names round-trip with the readers in this class,
            ' which open archives with the same encoding.
            Using m_zip1 As New ZipFile(System.Text.Encoding.GetEncoding("shift_jis"))
                If Me.pg_SonotaBar IsNot Nothing Then
                    ' The handler is attached only when the byte bar exists, so labels given
                    ' without that bar stay untouched during saving.
                    AddHandler m_zip1.SaveProgress, AddressOf Me.zip_SaveProgress
                End If
                ' pvbCompf False stores entries without compression instead of deflating them.
                If pvbCompf Then
                    m_zip1.CompressionLevel = CompressionLevel.BestCompression
                Else
                    m_zip1.CompressionLevel = CompressionLevel.None
                End If
                ' Zip64 records are written only when sizes or counts exceed the classic zip
                ' limits.
                m_zip1.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary '必要な場合、Zip64形式で圧縮
                ' With Skip, DotNetZip passes over files it cannot read while saving instead of
                ' aborting the whole save.
                m_zip1.ZipErrorAction = ZipErrorAction.Skip
                m_zip1.Comment = pvStrComment
                ' AES-256 is selected before the password is assigned; with pvIsEncrypt False the
                ' library's default encryption setting remains.
                If pvIsEncrypt Then
                    m_zip1.Encryption = EncryptionAlgorithm.WinZipAes256 '暗号化
                End If
                ' The test uses the trimmed text but the untrimmed password is stored, so "   "
                ' means no password while " ab " keeps its spaces.
                If pvsPassword.Trim <> "" Then
                    m_zip1.Password = pvsPassword    'パスワード設定※解凍時も必要
                End If
                If FileFG Then
                    Dim objFinfo As New System.IO.FileInfo(pvsSrcFZ)
                    Dim LongFSizeByte As Long = objFinfo.Length 'バイト Byte
                    ' A file whose length is an exact multiple of 65536 bytes, including a 0-byte
                    ' file, gets parallel deflate switched off; for example 131072 bytes gives -1,
                    ' while 100000 bytes gives a threshold of 65536.
                    If LongFSizeByte Mod _BUFFER_SIZE = 0 Then
                        m_zip1.ParallelDeflateThreshold = -1 '－１で、常に並列圧縮を無効
                    Else
                        m_zip1.ParallelDeflateThreshold = _BUFFER_SIZE  '並列圧縮を有効にする
                    End If
                    ' An empty directory-in-archive puts the file at the root of the zip under its
                    ' own name.
                    m_zip1.AddFile(pvsSrcFZ, "")
                Else
                    m_zip1.ParallelDeflateThreshold = -1 '－１で、常に並列圧縮を無効
                    ' The folder's contents go to the archive root, so the top folder's own name
                    ' does not appear in entry paths.
                    m_zip1.AddDirectory(pvsSrcFZ, "")
                End If
                ' All entries are compressed and written here, which is when SaveProgress events
                ' fire.
                m_zip1.Save(pvsZip)

                ' Detached inside the Using block so the handler does not stay attached to the
                ' ZipFile instance.
                If Me.pg_SonotaBar IsNot Nothing Then
                    RemoveHandler m_zip1.SaveProgress, AddressOf Me.zip_SaveProgress
                End If
            End Using
            ' Success is always 1, whatever the number of entries the folder held.
            IntRet = 1
        Catch ex As Exception
            ' The message records which path and which branch (file or folder) failed, for the
            ' caller's diagnostics.
            StrErrMsg = "Error On ClsDotNetZip.Compress  Zip=" & pvsZip & _
                "  SrcF=" & pvsSrcFZ & _
                "  FileFG=" & FileFG & vbCrLf & _
                ex.Message
            If Not IsNothing(pvErrMsg) Then
                pvErrMsg = StrErrMsg
            Else
                MessageBox.Show(StrErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            IntRet = -1
        End Try
        Return IntRet
    End Function

    ''' <summary>
    ''' ZIPファイルに複数のフォルダ,ファイルを圧縮する</summary>
    ''' <param name="pvsZip">(I    )圧縮ファイル (フルパス)</param>
    ''' <param name="pvsSrcFZ">(I    )圧縮対象ファイル(フォルダ)</param>
    ''' <param name="pvsPassword">(I    )パスワード 暗号化しない場合は省略</param>
    ''' <param name="pvbCompf">(I    )true:圧縮する(Default) 圧縮なし:false</param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <param name="pvStrComment">(I  )圧縮の説明</param>
    ''' <param name="strNoCompExt">(I  )圧縮しない拡張子 (カンマ区切り)</param>
    ''' <param name="strComp">(I  )対象外の指定 (カンマ区切り)</param>
    ''' <returns>-1) 処理失敗     0以上  圧縮したファイル数</returns>
    Public Function CompressFiles(pvsZip As String, pvsSrcFZ As String() _
                                              , Optional pvsPassword As String = "" _
                                              , Optional pvbCompf As Boolean = True _
                                              , Optional ByRef pvErrMsg As Object = Nothing _
                                              , Optional pvStrComment As String = "" _
                                              , Optional pvIsEncrypt As Boolean = True _
                                              , Optional ByRef pLabelHakken As Label = Nothing _
                                              , Optional strNoCompExt As String = "" _
                                              , Optional strComp As String = "") As Integer
        Dim IntRet_Kensu As Integer
        Dim bFG As Boolean
        Dim strFullPath As String
        Dim Pt As Integer
        Dim efiles() As FileCollector.BlockEntry = {}
        Dim IntRet As Integer
        Dim IntFileCount As Integer
        Dim strErrMsg As String
        Dim FileFG As Boolean = True    'ファイルだったらTrueフォルダ・ディレクトリだったらfalse
        strFullPath = ""
        bFG = True
        Pt = 0
        IntRet_Kensu = 0
        IntFileCount = 0
        Dim StrCompExtNot() As String
        Dim I As Integer
        Dim objFinfo As System.IO.FileInfo
        Dim LongFSizeByte As Long
        Dim StrCompExt_toLowerSeikei As String           '圧縮拡張子小文字整形
        Dim FName As String            'ファイル名のみ
        Dim strDirPath As String
        Try
            Me._Log.Length = 0 'ログ初期化
            '___________________________
            '   圧縮しない拡張子小文字整形
            strNoCompExt = strNoCompExt.Trim.ToLower
            ' Spaces are removed and the list is wrapped in commas so each extension can be
            ' matched whole; "JPG, Zip" becomes ",jpg,zip,", where ",jpg," matches and a partial
            ' ",zi," would not.
            strNoCompExt = strNoCompExt.Replace(" ", "")
            If strNoCompExt <> "" Then
                strNoCompExt = "," & strNoCompExt & ","
            End If
            ' The overall bar is cleared before collection, then resized to the real item count
            ' once bvk has run.
            If Me.pg_TotalBar IsNot Nothing Then
                Me.pg_TotalBar.Minimum = 0
                Me.pg_TotalBar.Maximum = 0
                Me.pg_TotalBar.Value = 0
                Me.pg_TotalBar.Refresh()
            End If

            ' A blank exclusion list is passed to bvk as Nothing; otherwise it is split on commas
            ' as written, without trimming the pieces.
            If strComp.Trim = "" Then
                StrCompExtNot = Nothing
            Else
                StrCompExtNot = Split(strComp, ",")
            End If
            ' Fills efiles with entries whose ezm and ezl parts are joined below into a full path.
            IntFileCount = Me.DZip_folder.bvk(pvsSrcFZ, efiles, "", StrCompExtNot, Nothing)

            '読 込 圧 縮
            Using m_zip1 As New ZipFile(System.Text.Encoding.GetEncoding("shift_jis"))
                If Me.pg_SonotaBar IsNot Nothing Then
                    AddHandler m_zip1.SaveProgress, AddressOf Me.zip_SaveProgress
                End If
                If pvbCompf Then
                    m_zip1.CompressionLevel = CompressionLevel.BestCompression
                Else
                    m_zip1.CompressionLevel = CompressionLevel.None
                End If
                ' Default for the archive; it is reset per file before each AddFile.
                m_zip1.ParallelDeflateThreshold = -1 '－１で、常に並列圧縮を無効
                m_zip1.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary '必要な場合、Zip64形式で圧縮
                m_zip1.ZipErrorAction = ZipErrorAction.Skip
                m_zip1.Comment = pvStrComment
                If pvIsEncrypt Then
                    m_zip1.Encryption = EncryptionAlgorithm.WinZipAes256 '暗号化
                End If
                ' As in CompressFile, a password made only of blanks is not set.
                If pvsPassword.Trim <> "" Then
                    m_zip1.Password = pvsPassword    'パスワード設定※解凍時も必要
                End If
                If Me.pg_TotalBar IsNot Nothing Then
                    Me.pg_TotalBar.Minimum = 0
                    ' Maximum is the collected item count, including items later skipped as
                    ' folders or missing paths.
                    Me.pg_TotalBar.Maximum = efiles.Length
                    Me.pg_TotalBar.Value = 0
                    Me.pg_TotalBar.Refresh()
                End If
                ' Pt is a stage marker written into the error message so a failure can be placed
                ' within the loop.
                Pt = 1
                IntRet_Kensu = 0
                For I = 0 To efiles.Length - 1
                    ' Lets the form repaint and handle input between items, which also means UI
                    ' events can run while the archive is open.
                    System.Windows.Forms.Application.DoEvents()

                    ' Rebuilds the full path from the base part ezm and the relative part ezl.
                    strFullPath = efiles(I).ezm & "\" & efiles(I).ezl
                    bFG = True
                    Pt = 2
                    ' Only existing files are added; directories and vanished paths are skipped
                    ' but still advance the bar.
                    If System.IO.File.Exists(strFullPath) Then
                        FileFG = True
                    ElseIf System.IO.Directory.Exists(strFullPath) Then
                        FileFG = False
                        bFG = False
                    Else
                        bFG = False
                    End If
                    Pt = 3
                    ''圧 縮 実 行
                    If bFG = True Then
                        If FileFG = True Then
                            '_________________________________________
                            '  圧縮しない拡張子
                            StrCompExt_toLowerSeikei = System.IO.Path.GetExtension(strFullPath)
                            ' Strips the leading dot and lowercases, so ".JPG" becomes "jpg" for
                            ' the comma lookup.
                            StrCompExt_toLowerSeikei = Me.DZip.RemovePrefix(StrCompExt_toLowerSeikei, ".").ToLower
                            ' An empty extension never matches; "photo.JPG" with the list
                            ' ",jpg,zip," is stored uncompressed even when pvbCompf is True.
                            If StrCompExt_toLowerSeikei <> "" And strNoCompExt.IndexOf("," & StrCompExt_toLowerSeikei & ",") >= 0 Then
                                ' The level is set on the ZipFile just before AddFile so that the
                                ' entry added next uses it.
                                m_zip1.CompressionLevel = CompressionLevel.None
                            ElseIf pvbCompf Then
                                m_zip1.CompressionLevel = CompressionLevel.BestCompression
                            Else
                                m_zip1.CompressionLevel = CompressionLevel.None
                            End If
                            Pt = 4

                            objFinfo = New System.IO.FileInfo(strFullPath)
                            LongFSizeByte = objFinfo.Length 'バイト Byte
                            objFinfo = Nothing
                            ' Same size test as in CompressFile, applied per file.
                            If LongFSizeByte Mod _BUFFER_SIZE = 0 Then
                                m_zip1.ParallelDeflateThreshold = -1 '－１で、常に並列圧縮を無効
                            Else
                                m_zip1.ParallelDeflateThreshold = _BUFFER_SIZE  '並列圧縮を有効にする
                            End If
                            Pt = 5
                            ' The directory part of the relative path becomes the entry's folder
                            ' in the zip; "sub\a.txt" goes under "sub", and "a.txt" goes to the
                            ' root.
                            strDirPath = System.IO.Path.GetDirectoryName(efiles(I).ezl)
                            FName = System.IO.Path.GetFileName(efiles(I).ezl)   '拡張子ありファイル名
                            ' Shows progress such as "3/1,200 F:a.txt" in the caller's label.
                            Call Me.DZip.SetLabelText((I + 1).ToString("#,0") & "/" & efiles.Length.ToString("#,0") & " F:" & FName _
                                   , pLabelHakken)
                            Pt = 6
                            m_zip1.AddFile(strFullPath, strDirPath)
                            ' The count rises before Save; if Save throws, the catch block returns
                            ' -1 regardless of this count.
                            IntRet_Kensu += 1
                            ' Each Save rewrites the whole archive with every entry added so far,
                            ' so the file on disk already holds earlier files if a later one
                            ' fails, and SaveProgress restarts from Saving_Started on each call.
                            m_zip1.Save(pvsZip) '追加のたびに保存
                            Me._Log.Append("   " & strFullPath & vbCrLf)
                        End If
                    End If
                    Pt = 7

                    ' Updated after every item, skipped or not, so the bar reaches Maximum when
                    ' the loop ends.
                    If Me.pg_TotalBar IsNot Nothing Then
                        Me.pg_TotalBar.Minimum = 0
                        Me.pg_TotalBar.Maximum = efiles.Length
                        Me.pg_TotalBar.Value = I + 1
                        Me.pg_TotalBar.Refresh()
                    End If
                Next I

                ' Clears the per-file text once all items are processed.
                Call Me.DZip.SetLabelText("", pLabelHakken)
                Pt = 8

                If Me.pg_SonotaBar IsNot Nothing Then
                    RemoveHandler m_zip1.SaveProgress, AddressOf Me.zip_SaveProgress
                End If
            End Using

            ' Returns only the count of files added; skipped directories and missing paths are not
            ' counted.
            IntRet = IntRet_Kensu
        Catch ex As Exception
            ' Includes the last path and Pt stage reached so the failing item can be identified.
            strErrMsg = "Error On ClsDotNetZip.Compress 2  Zip=" & pvsZip & _
            "  SrcF=" & pvsSrcFZ(0) & _
            "  _FullPath=" & strFullPath & _
            "  _Pt=" & Pt & _
            "  FileFG=" & FileFG & vbCrLf & _
            ex.Message

            If Not IsNothing(pvErrMsg) Then
                pvErrMsg = strErrMsg
            Else
                MessageBox.Show(strErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            IntRet = -1
        End Try
        Return IntRet
    End Function

    ''' <summary>
    ''' 解凍。圧縮されているファイル郡を解凍する</summary>
    ''' <param name="srcCZip">(I  )Zip圧縮ファイル (フルパス)</param>
    ''' <param name="DestF_Path">(I  )解凍先。ディレクトリ (フルパス)、または書庫内のファイル</param>
    ''' <param name="strPassword">(I  )パスワード </param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <returns>-1) 処理失敗     0以上  解凍したファイル数</returns>
    Public Function ExtractFile(ByVal srcCZip As String, ByVal DestF_Path As String _
                                     , Optional ByVal strPassword As String = "" _
                                     , Optional ByRef pvErrMsg As Object = Nothing) As Integer
        Dim IntRet As Integer
        Dim ro As New ReadOptions()
        Dim msg As String = ""
        Dim strErrMsg As String
        Dim BlFileFG As Boolean = False    'ファイル指定ならTrue、フォルダならFalse
        Dim intKensu As Integer = 0
        Dim fi As System.IO.FileInfo
        Dim LongFSizeByte As Long
        Dim szeext As String
        Dim szefnam As String
        Dim szep As String

        Try
            Me._Log.Length = 0 'ログ初期化
            ' DestF_Path is split into folder, name and extension for the single-entry case below.
            szep = System.IO.Path.GetDirectoryName(DestF_Path)
            szefnam = System.IO.Path.GetFileNameWithoutExtension(DestF_Path)
            szeext = System.IO.Path.GetExtension(DestF_Path)    'e.g ".txt",""

            ' An existing directory means extract everything; any other path is read as folder
            ' plus the entry name to extract into that folder.
            If System.IO.Directory.Exists(DestF_Path) = True Then
                '全ファイル解凍
                BlFileFG = False
            Else
                BlFileFG = True
            End If

            ' FileInfo.Length throws for a missing zip, which the catch turns into -1.
            fi = New System.IO.FileInfo(srcCZip)
            LongFSizeByte = fi.Length
            ' An empty download or placeholder file is rejected before DotNetZip tries to parse
            ' it.
            If LongFSizeByte <= 0 Then
                strErrMsg = "ファイルサイズがゼロです。" & vbCrLf & _
                 "可能性）Web上に存在していない。 " & vbCrLf & _
                 "File=" & srcCZip
                If Not IsNothing(pvErrMsg) Then
                    pvErrMsg = strErrMsg
                Else
                    MessageBox.Show(strErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return -1
            End If

            intKensu = 0
            ' Must match the shift_jis used when compressing, or Japanese entry names are garbled.
            ro.Encoding = System.Text.Encoding.GetEncoding("shift_jis") 'ファイル名:日本語 文字化け防止
            ' DotNetZip's status messages go to the console while reading.
            ro.StatusMessageWriter = System.Console.Out
            Using m_zip1 As ZipFile = ZipFile.Read(srcCZip, ro)
                ' The archive is read a second time only to know the file-entry total for the
                ' overall bar; this also resets _Log, which is still empty at this point.
                If Me.pg_TotalBar IsNot Nothing Then
                    Dim ol_File As EntryInfo() = {}
                    Dim ol_Dir As String() = {}
                    Dim ol_kensu As Integer = 0
                    Dim ol_StrComment As String = ""
                    ' The returned count is not used; only the length of the file list is taken,
                    ' so directory entries are not part of the total.
                    ol_kensu = Me.ReadEntries(srcCZip, ol_Dir, ol_File, pvErrMsg, ol_StrComment, False)
                    Me._all_kaitokensu = ol_File.Length
                    Me._now_searching_kaitokensu = 0
                End If

                If Me.pg_SonotaBar IsNot Nothing Then
                    AddHandler m_zip1.ExtractProgress, AddressOf Me.zip_ExtractProgress
                End If
                ' A blank password is not set.
                If Not strPassword.Trim = "" Then
                    m_zip1.Password = strPassword  '※パスワード必要
                End If
                m_zip1.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                If False = BlFileFG Then
                    '__________________________
                    'すべてのファイル解凍
                    For Each e As ZipEntry In m_zip1
                        ' Every entry name is checked before anything is written; the first name
                        ' resolving outside DestF_Path throws, entries already extracted stay on
                        ' disk, and the method returns -1.
                        If Not IsInsideFolder(DestF_Path, e.FileName) Then
                            Throw New IOException("書庫内のファイル名が解凍先フォルダの外を指しています。 File=" & e.FileName)
                        End If
                        ' Entry folder paths inside the zip are recreated under DestF_Path.
                        e.Extract(DestF_Path, ExtractExistingFileAction.OverwriteSilently)
                        Me._Log.Append("   " & e.FileName & vbCrLf)
                        intKensu += 1 '解凍ファイル数
                    Next
                Else
                    'ファイル名指定あり
                    Dim dsdir As ZipEntry = m_zip1.Item(szefnam & szeext)
                    ' The lookup uses only the name and extension of DestF_Path, so "C:\out\a.txt"
                    ' finds the root entry "a.txt" but not "sub/a.txt". The text built here is
                    ' kept so the catch block can include it in its message.
                    If dsdir Is Nothing Then
                        If szeext.Trim = "" Then
                            msg &= "★解凍ファイルが指定されていない。File= " & DestF_Path & vbCrLf
                        Else
                            msg &= "★書庫内に指定された解凍ファイルが存在していない File=" & szefnam & szeext & vbCrLf
                        End If
                        msg &= vbCrLf
                    End If
                    ' The entry goes into the folder part of DestF_Path; with "C:\out\a.txt" it is
                    ' written under "C:\out".
                    dsdir.Extract(szep, ExtractExistingFileAction.OverwriteSilently)
                    intKensu += 1
                End If

                If Me.pg_SonotaBar IsNot Nothing Then
                    RemoveHandler m_zip1.ExtractProgress, AddressOf Me.zip_ExtractProgress
                End If
            End Using
            ' In extract-all mode this counts directory entries as well as files.
            IntRet = intKensu
        Catch ex As Exception
            ' The message always suggests a password mismatch as a possible cause, since wrong or
            ' missing passwords show up as exceptions here.
            strErrMsg = "Error On ClsDotNetZip.DeCompress " & vbCrLf &
                vbCrLf & ex.Message & vbCrLf &
                msg & vbCrLf &
                "可能性）パスワードが一致しない。指定されていない。 Zip=" & srcCZip & vbCrLf &
                " DstF=" & DestF_Path & vbCrLf &
                " FileFG=" & BlFileFG & vbCrLf

            If Not IsNothing(pvErrMsg) Then
                pvErrMsg = strErrMsg
            Else
                MessageBox.Show(strErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            '_______________________________
            '処理に失敗
            IntRet = -1
        End Try
        Return IntRet
    End Function

    ''' <summary>
    ''' 書庫内のファイル名が解凍先フォルダの中に収まるか</summary>
    Private Shared Function IsInsideFolder(baseDir As String, entryName As String) As Boolean
        ' A trailing separator is added so "C:\out" does not accept "C:\output\x" as a prefix
        ' match.
        Dim root As String = Path.GetFullPath(baseDir)
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        ' Zip names use "/", which is converted before combining; GetFullPath then resolves ".."
        ' segments, so "../evil.txt" under "C:\out\" becomes "C:\evil.txt". A rooted entry name
        ' replaces the root entirely in Path.Combine and then fails the prefix test.
        Dim target As String = Path.GetFullPath(Path.Combine(root, entryName.Replace("/"c, Path.DirectorySeparatorChar)))
        ' Accepts an entry that resolves to the root itself, such as "sub/..", whose full path
        ' lacks the trailing separator the root was given.
        If Not target.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso _
           String.Equals(target & Path.DirectorySeparatorChar, root, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        ' Comparison ignores letter case, so "C:\OUT\a" counts as inside "c:\out\".
        Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Zip書庫一覧 (文字列)</summary>
    ''' <param name="pvsZip">(I  )zipファイルのフルパス</param>
    ''' <param name="poDirText">(  O)フォルダ名リスト 全行</param>
    ''' <param name="poFileText">(  O)ファイル名、日付、サイズ、圧縮サイズ、圧縮率、CRC、暗号化 全行</param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <param name="pvStrComment">(  O)書庫のコメント</param>
    ''' <returns>-1:Err, else 書庫内の件数</returns>
    Public Function GetEntryListText(pvsZip As String _
                        , ByRef poDirText As String _
                        , ByRef poFileText As String _
                        , Optional ByRef pvErrMsg As Object = Nothing _
                        , Optional ByRef pvStrComment As String = "") As Integer
        Dim ol_File() As EntryInfo = {}
        Dim ol_Dir() As String = {}
        Dim intReturnKaitou As Integer = 0
        Dim next1 As Integer
        Dim next2 As Integer
        Me._Log.Length = 0 'ログ初期化
        ' Outputs start empty, so a failed read leaves them empty.
        poDirText = ""
        poFileText = ""
        '___________________________
        '  書庫中の一覧の取得
        intReturnKaitou = Me.ReadEntries(pvsZip, ol_Dir, ol_File, pvErrMsg, pvStrComment, False)
        If intReturnKaitou < 0 Then
            Return intReturnKaitou
        End If

        'フォルダ情報格納
        For next1 = 0 To ol_Dir.Length - 1
            ' One directory entry name per line, as DotNetZip stores it with a trailing "/".
            poDirText &= ol_Dir(next1) & vbCrLf
        Next next1

        'ファイル情報格納
        For next2 = 0 To ol_File.Length - 1
            ' One comma-separated line per file: name, time, size, compressed size, ratio, CRC,
            ' encryption flag.
            poFileText &= ol_File(next2).FileName & ","
            poFileText &= ol_File(next2).ModifiedTime.ToString("yyyy/MM/dd HH:mm:ss") & ","
            poFileText &= ol_File(next2).UncompressedSize.ToString() & ","
            poFileText &= ol_File(next2).CompressedSize.ToString() & ","
            ' With the "#.#" format a ratio of 45.67 prints as "45.7" and a ratio of 0 prints as
            ' an empty field.
            poFileText &= ol_File(next2).CompressionRatio.ToString("#.#") & ","
            poFileText &= ol_File(next2).Crc & ","
            ' Boolean text is "True" or "False".
            poFileText &= ol_File(next2).IsEncrypted & vbCrLf
        Next next2
        ' The returned count covers directories and files together.
        Return intReturnKaitou
    End Function

    ''' <summary>
    ''' Zip書庫一覧 (フォルダとファイル詳細)</summary>
    ''' <param name="pvsZip">(I  )zipファイルのフルパス</param>
    ''' <param name="poDirs">(  O)フォルダ名リスト</param>
    ''' <param name="poFiles">(  O)ファイル詳細</param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <param name="pvStrComment">(  O)書庫のコメント</param>
    ''' <param name="pvFirstOnly">(I  )True:先頭1ファイルのみ</param>
    ''' <returns>-1:Err, else 読み込んだ件数</returns>
    Public Function ReadEntries(pvsZip As String _
                        , ByRef poDirs As String() _
                        , ByRef poFiles As EntryInfo() _
                        , Optional ByRef pvErrMsg As Object = Nothing _
                        , Optional ByRef pvStrComment As String = "" _
                        , Optional pvFirstOnly As Boolean = False) As Integer
        ' Results go into the caller's arrays: each kind is grown one slot at a time from index 0,
        ' so an array passed with old items is cut down as soon as one entry of that kind is
        ' found, and is left untouched when none is.
        Dim IntRet As Integer
        Dim ro As New ReadOptions()
        Dim kensu As Integer = 0
        Dim strErrMsg As String
        Dim intFileKensu As Integer = 0
        Dim intDirKensu As Integer = 0
        Try
            Me._Log.Length = 0 'ログ初期化
            ro.Encoding = System.Text.Encoding.GetEncoding("shift_jis") 'ファイル名:日本語 文字化け防止
            ro.StatusMessageWriter = System.Console.Out
            Using m_zip1 As ZipFile = ZipFile.Read(pvsZip, ro)
                ' An archive without a comment leaves the caller's pvStrComment value as it was.
                If Not String.IsNullOrEmpty(m_zip1.Comment) Then
                    pvStrComment = m_zip1.Comment
                End If
                For Each e As ZipEntry In m_zip1
                    ' kensu counts every entry visited, directories included, and is the return
                    ' value.
                    kensu += 1
                    If e.IsDirectory Then
                        intDirKensu += 1
                        ' ReDim Preserve keeps earlier names while adding one slot; this also
                        ' works on a Nothing array.
                        ReDim Preserve poDirs(intDirKensu - 1)
                        poDirs(intDirKensu - 1) = e.FileName
                    Else
                        intFileKensu += 1
                        ReDim Preserve poFiles(intFileKensu - 1)
                        poFiles(intFileKensu - 1).FileName = e.FileName
                        poFiles(intFileKensu - 1).ModifiedTime = e.ModifiedTime
                        poFiles(intFileKensu - 1).UncompressedSize = e.UncompressedSize
                        poFiles(intFileKensu - 1).CompressedSize = e.CompressedSize
                        poFiles(intFileKensu - 1).CompressionRatio = e.CompressionRatio
                        ' The CRC is stored as uppercase hex without padding; 0x0A1B becomes
                        ' "A1B".
                        poFiles(intFileKensu - 1).Crc = e.Crc.ToString("X")
                        poFiles(intFileKensu - 1).IsEncrypted = e.UsesEncryption
                        ' intFileKensu is already at least 1 here, so with pvFirstOnly the loop
                        ' ends at the first file; directories before it are still counted.
                        If pvFirstOnly AndAlso intFileKensu > 0 Then
                            Exit For
                        End If
                    End If
                Next
            End Using
            ' With pvFirstOnly the returned count stops at the first file and does not describe
            ' the whole archive.
            IntRet = kensu
        Catch ex As Exception
            strErrMsg = "Error On ClsDotNetZip.GetList " & vbCrLf &
                " Zip=" & pvsZip & vbCrLf &
                ex.Message
            If Not IsNothing(pvErrMsg) Then
                pvErrMsg = strErrMsg
            Else
                MessageBox.Show(strErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            IntRet = -1 '処理に失敗する
        End Try
        Return IntRet
    End Function

    ''' <summary>
    ''' Zipファイルの確認</summary>
    ''' <param name="Zip">(I  )zipファイルのフルパス</param>
    ''' <returns>戻り値 - True,False</returns>
    Public Function IsZipArchive(Zip As String) As Boolean
        ' Always reports errors by MessageBox, since there is no pvErrMsg parameter; it checks the
        ' format only, not a password.
        Try
            'Zip形式を判定します。 パスワードについては調べられません。
            Return ZipFile.IsZipFile(Zip)
        Catch ex As Exception
            MessageBox.Show("Error On ClsDotNetZip.IiZip " & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zipファイルの暗号化 判定 (先頭１ファイル)</summary>
    ''' <param name="Zip">(I  )zipファイルのフルパス </param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <returns>-1:Err, 0:暗号化なし, 1:暗号化あり</returns>
    Public Function CheckEncryption(ByVal Zip As String _
                                         , Optional ByRef pvErrMsg As Object = Nothing) As Integer
        Dim EncF As Integer
        Dim IntRet As Integer
        Dim ol_Dir As String() = {}
        Dim ol_File() As EntryInfo = {}
        IntRet = 0
        EncF = 0
        '先頭１ファイルの暗号化チェック
        EncF = Me.ReadEntries(Zip, ol_Dir, ol_File, pvErrMsg, "", True)
        If EncF < 0 Then
            IntRet = -1
        ElseIf ol_File.Length < 1 Then
            IntRet = -1   '少なくても１ファイル
        ElseIf ol_File(0).IsEncrypted = True Then
            IntRet = 1
        Else
            'パスワードはかかっていない
            IntRet = 0
        End If
        Return IntRet
    End Function

    ''' <summary>
    ''' Zipファイル内 ファイル情報 取得</summary>
    ''' <param name="Zip">(I  )zipファイルのフルパス </param>
    ''' <param name="SrcFZ_chuk">(I  )Zip ファイル内のファイルまたはディレクトリ</param>
    ''' <param name="ExtObjC_Detail">(  O)ファイル、フォルダ情報 </param>
    ''' <param name="pvErrMsg">(I/O)エラーメッセージ,標準メッセージBox以外に出力</param>
    ''' <returns>-1:Error, 1:成功</returns>
    Public Function GetEntryInfo(ByVal Zip As String _
                                                         , ByRef SrcFZ_chuk As String _
                                                         , ByRef ExtObjC_Detail As EntryInfo _
                                                         , Optional ByRef pvErrMsg As Object = Nothing _
            ) As Integer
        Dim IntRet As Integer
        Dim ro As New ReadOptions()
        Dim msg As String = ""
        Dim StrErrMsg As String
        Dim ObjC_Zip As ZipEntry

        Try
            ' Also clears the log, although this method appends nothing to it.
            Me._Log.Length = 0 'ログ初期化
            ro.Encoding = System.Text.Encoding.GetEncoding("shift_jis") 'ファイル名:日本語 文字化け防止
            ro.StatusMessageWriter = System.Console.Out

            Using m_zip1 As ZipFile = ZipFile.Read(Zip, ro)
                ' Looks up the exact entry name as stored in the archive, including any folder
                ' path with "/".
                ObjC_Zip = m_zip1.Item(SrcFZ_chuk)
                ' The text is kept so the catch block's message says the name was not found in the
                ' archive.
                If ObjC_Zip Is Nothing Then
                    msg &= "書庫内に指定されたファイルが存在しない File=" & SrcFZ_chuk & vbCrLf
                End If

                ' Fields are copied the same way ReadEntries fills its list, including the hex
                ' CRC.
                ExtObjC_Detail.FileName = ObjC_Zip.FileName
                ExtObjC_Detail.ModifiedTime = ObjC_Zip.ModifiedTime
                ExtObjC_Detail.UncompressedSize = ObjC_Zip.UncompressedSize
                ExtObjC_Detail.CompressedSize = ObjC_Zip.CompressedSize
                ExtObjC_Detail.CompressionRatio = ObjC_Zip.CompressionRatio
                ExtObjC_Detail.Crc = ObjC_Zip.Crc.ToString("X")
                ExtObjC_Detail.IsEncrypted = ObjC_Zip.UsesEncryption
            End Using

            ' Success is 1, not a count.
            IntRet = 1
        Catch ex As Exception
            StrErrMsg = "Error On ClsDotNetZip.GetAttributes " & vbCrLf &
                msg & " Zip=" & Zip & "  File=" & SrcFZ_chuk & vbCrLf &
                ex.Message

            If Not IsNothing(pvErrMsg) Then
                pvErrMsg = StrErrMsg
            Else
                MessageBox.Show(StrErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            IntRet = -1
        End Try
        Return IntRet
    End Function

#Region "イベントハンドラー"
    ''' <summary>
    ''' 圧縮中
    ''' </summary>
    Private Sub zip_SaveProgress(ByVal sender As Object, _
                                        ByVal e As SaveProgressEventArgs)

        ' In CompressFiles this event repeats on every per-file Save, so the bar and labels reset
        ' for each one.
        If e.EventType = ZipProgressEventType.Saving_Started Then
            If Me.pg_SonotaBar IsNot Nothing Then
                Me.pg_SonotaBar.Minimum = 0
                Me.pg_SonotaBar.Maximum = 0
                Me.pg_SonotaBar.Value = 0
                Me.pg_SonotaBar.Refresh()
            End If
            If Me.label_Kind IsNot Nothing Then
                ' The label shows the archive name while saving starts and again on completion.
                Me.label_Kind.Text = e.ArchiveName
                Me.label_Kind.Refresh()
            End If
            If Me.label_KaitouKensu IsNot Nothing Then
                Me.label_KaitouKensu.Text = ""
                Me.label_KaitouKensu.Refresh()
            End If
            If Me.label_sozai_start_finish IsNot Nothing Then
                Me.label_sozai_start_finish.Text = ""
                Me.label_sozai_start_finish.Refresh()
            End If
        ElseIf e.EventType = ZipProgressEventType.Saving_BeforeWriteEntry Then
            If Me.pg_SonotaBar IsNot Nothing Then
                Me.pg_SonotaBar.Minimum = 0
                Me.pg_SonotaBar.Maximum = 0
                Me.pg_SonotaBar.Value = 0
                Me.pg_SonotaBar.Refresh()
            End If
            If Me.label_Kind IsNot Nothing Then
                Me.label_Kind.Text = e.CurrentEntry.FileName
                Me.label_Kind.Refresh()
            End If
            If Me.label_KaitouKensu IsNot Nothing Then
                Me.label_KaitouKensu.Text = ""
                Me.label_KaitouKensu.Refresh()
            End If
            If Me.label_sozai_start_finish IsNot Nothing Then
                Me.label_sozai_start_finish.Text = ""
                Me.label_sozai_start_finish.Refresh()
            End If
        ElseIf e.EventType = ZipProgressEventType.Saving_EntryBytesRead Then
            If Me.pg_SonotaBar IsNot Nothing Then
                ' Counts below Int32.MaxValue go to the bar as they are; otherwise both are
                ' divided by 10000 so they fit, keeping value and maximum in the same scale, e.g.
                ' 3,000,000,000 bytes gives a maximum of 300,000.
                If 2147483647 > e.TotalBytesToTransfer And 2147483647 > e.BytesTransferred Then
                    Me.pg_maximam = e.TotalBytesToTransfer
                    Me.pg_value = e.BytesTransferred
                Else
                    Me.pg_maximam = e.TotalBytesToTransfer \ pg_ONEMAN
                    Me.pg_value = e.BytesTransferred \ pg_ONEMAN
                End If
                Me.pg_SonotaBar.Minimum = 0
                Me.pg_SonotaBar.Maximum = CInt(Me.pg_maximam)
                Me.pg_SonotaBar.Value = CInt(Me.pg_value)
                Me.pg_SonotaBar.Refresh()
            End If
            If Me.label_sozai_start_finish IsNot Nothing Then
                ' The label always shows the raw byte counts, unscaled.
                Me.label_sozai_start_finish.Text = e.BytesTransferred & "/" & e.TotalBytesToTransfer
                Me.label_sozai_start_finish.Refresh()
            End If
        ElseIf e.EventType = ZipProgressEventType.Saving_AfterWriteEntry Then
            If Me.label_KaitouKensu IsNot Nothing Then
                ' Shows entries written so far against the total in this save, e.g. "3/10".
                Me.label_KaitouKensu.Text = e.EntriesSaved & "/" & e.EntriesTotal
                Me.label_KaitouKensu.Refresh()
            End If
        ElseIf e.EventType = ZipProgressEventType.Saving_Completed Then
            If Me.label_Kind IsNot Nothing Then
                ' The archive name is shown again once saving completes.
                Me.label_Kind.Text = e.ArchiveName
                Me.label_Kind.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 解凍中
    ''' </summary>
    Private Sub zip_ExtractProgress(ByVal sender As Object, _
                                             ByVal e As ExtractProgressEventArgs)
        ' Incremented on every event; the two "before" events reset it to 0, so the modulo test
        ' below counts from the start of each entry.
        cpy2Counter += 1
        ' Exceptions from updating controls are swallowed so they do not propagate into
        ' DotNetZip's extraction.
        Try
            If e.EventType = ZipProgressEventType.Extracting_BeforeExtractAll Then
                cpy2Counter = 0
                If Me.pg_TotalBar IsNot Nothing Then
                    Me.pg_TotalBar.Minimum = 0
                    Me.pg_TotalBar.Maximum = 0
                    Me.pg_TotalBar.Value = 0
                    Me.pg_TotalBar.Refresh()
                End If
                If Me.pg_SonotaBar IsNot Nothing Then
                    Me.pg_SonotaBar.Minimum = 0
                    Me.pg_SonotaBar.Maximum = 0
                    Me.pg_SonotaBar.Value = 0
                    Me.pg_SonotaBar.Refresh()
                End If

                If Me.label_Kind IsNot Nothing Then
                    Me.label_Kind.Text = e.ArchiveName
                    Me.label_Kind.Refresh()
                End If
                If Me.label_KaitouKensu IsNot Nothing Then
                    Me.label_KaitouKensu.Text = ""
                    Me.label_KaitouKensu.Refresh()
                End If
                If Me.label_sozai_start_finish IsNot Nothing Then
                    Me.label_sozai_start_finish.Text = ""
                    Me.label_sozai_start_finish.Refresh()
                End If
                ' Restarts the per-entry counter used for the overall bar.
                _now_searching_kaitokensu = 0
            ElseIf e.EventType = ZipProgressEventType.Extracting_BeforeExtractEntry Then
                cpy2Counter = 0
                If Me.pg_SonotaBar IsNot Nothing Then
                    Me.pg_SonotaBar.Minimum = 0
                    Me.pg_SonotaBar.Maximum = 0
                    Me.pg_SonotaBar.Value = 0
                    Me.pg_SonotaBar.Refresh()
                End If

                If Me.label_Kind IsNot Nothing Then
                    ' Shows the entry about to be extracted and clears the count and byte labels.
                    Me.label_Kind.Text = e.CurrentEntry.FileName
                    Me.label_Kind.Refresh()
                End If
                If Me.label_KaitouKensu IsNot Nothing Then
                    Me.label_KaitouKensu.Text = ""
                    Me.label_KaitouKensu.Refresh()
                End If
                If Me.label_sozai_start_finish IsNot Nothing Then
                    Me.label_sozai_start_finish.Text = ""
                    Me.label_sozai_start_finish.Refresh()
                End If
            ElseIf e.EventType = ZipProgressEventType.Extracting_EntryBytesWritten Then
                If Me.pg_SonotaBar IsNot Nothing Then
                    ' Same Int32 scaling as the save handler, e.g. a 3,000,000,000-byte entry
                    ' gives a maximum of 300,000.
                    If 2147483647 > e.TotalBytesToTransfer And 2147483647 > e.BytesTransferred Then
                        Me.pg_maximam = e.TotalBytesToTransfer
                        Me.pg_value = e.BytesTransferred
                    Else
                        Me.pg_maximam = e.TotalBytesToTransfer \ pg_ONEMAN
                        Me.pg_value = e.BytesTransferred \ pg_ONEMAN
                    End If
                    Me.pg_SonotaBar.Minimum = 0
                    Me.pg_SonotaBar.Maximum = CInt(Me.pg_maximam)
                    Me.pg_SonotaBar.Value = CInt(Me.pg_value)
                    Me.pg_SonotaBar.Refresh()
                End If
                If Me.label_sozai_start_finish IsNot Nothing Then
                    ' The "L" text shows bytes written against the entry's total, with digit
                    ' grouping.
                    Me.label_sozai_start_finish.Text = "L " & e.BytesTransferred.ToString("#,0") & "/" & e.TotalBytesToTransfer.ToString("#,0")
                    Me.label_sozai_start_finish.Refresh()
                    ' Yields to the message loop on every 100th event rather than every chunk,
                    ' which limits redraw cost.
                    If cpy2Counter Mod 100 = 0 Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            ElseIf e.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
                _now_searching_kaitokensu += 1
                ' Keeps the bar value within its maximum if more entries finish than the file-only
                ' total counted, since directory entries were not counted.
                If _now_searching_kaitokensu <= _all_kaitokensu Then
                    If Me.pg_TotalBar IsNot Nothing Then
                        Me.pg_TotalBar.Minimum = 0
                        Me.pg_TotalBar.Maximum = _all_kaitokensu
                        Me.pg_TotalBar.Value = _now_searching_kaitokensu
                        Me.pg_TotalBar.Refresh()
                    End If
                    If Me.label_KaitouKensu IsNot Nothing Then
                        ' The "F" text shows completed entries out of the precounted file total,
                        ' e.g. "F 12/40".
                        Me.label_KaitouKensu.Text = "F " & _now_searching_kaitokensu.ToString("#,0") & "/" & _all_kaitokensu.ToString("#,0")
                        Me.label_KaitouKensu.Refresh()
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            ElseIf e.EventType = ZipProgressEventType.Extracting_AfterExtractAll Then
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' 書庫内ファイルの詳細情報 構造体</summary>
    Public Structure EntryInfo
        ''' <summary>
        ''' Value-type record filled by ReadEntries and GetEntryInfo; array elements are updated in
        ''' place field by field.
        ''' </summary>
        Public FileName As String
        Public ModifiedTime As DateTime
        Public UncompressedSize As Long
        Public CompressedSize As Long
        ''' <summary>
        ''' Stored as DotNetZip reports it; GetEntryListText formats it with one decimal.
        ''' </summary>
        Public CompressionRatio As Double
        ''' <summary>
        ''' Uppercase hex text of the entry's CRC-32, not the numeric value.
        ''' </summary>
        Public Crc As String
        Public IsEncrypted As Boolean
    End Structure

End Class
