Imports System.IO
Imports Ionic.Zip

''' <summary>
''' 外部の圧縮・暗号化 DLL（ArchiveApi）の代替。
''' 本物の DLL は入手できないため、呼出し側が使うメンバーだけを DotNetZip（Ionic.Zip）で実装する。
''' PackFiles で作ったファイルは UnpackFile で元のバイト列のまま戻る（パスワード付き zip）。
''' レベル 1（圧縮モード 1）: パスワードで暗号化した AES-256 zip。
''' レベル 5（圧縮モード 3、２重暗号）: レベル 1 の書庫を、外側の鍵で暗号化した AES-256 zip に入れる。
''' 戻り値: 正 = 処理したファイル数、負 = エラー。
''' </summary>
Public Class ArchiveApi

    ''' <summary>２重暗号の外側の書庫に入れる内側の書庫の名前</summary>
    Private Const InnerEntryName As String = "inner.tgz"

    ''' <summary>２重暗号を指定するレベル</summary>
    Private Const DoubleLevel As Integer = 5

    ''' <summary>
    ''' ファイルを圧縮・暗号化して archivePath に出力する。
    ''' </summary>
    ''' <param name="archivePath">出力ファイル</param>
    ''' <param name="files">入力ファイル</param>
    ''' <param name="key">外側の鍵（２重暗号時。空ならパスワードを使う）</param>
    ''' <param name="password">パスワード</param>
    ''' <param name="level">1 = 暗号化、5 = ２重暗号</param>
    ''' <param name="storeExtensions">圧縮しない拡張子（"ZIP,JPG," 形式）</param>
    ''' <param name="baseFolder">基準フォルダ（呼出し側は常に空: ファイル名だけで格納する）</param>
    ''' <param name="label">進捗表示ラベル（表示しない）</param>
    ''' <returns>圧縮したファイル数。-1 = 入力ファイルなし、-2 = 出力エラー</returns>
    Public Shared Function PackFiles(ByVal archivePath As String, ByVal files() As String, ByVal key As String, ByVal password As String,
                                     ByVal level As Integer, ByVal storeExtensions As String, ByVal baseFolder As String, ByVal label As Label,
                                     ByVal reserved1 As Object, ByVal reserved2 As Object, ByVal reserved3 As Object) As Integer
        Dim count As Integer = 0
        Dim innerPath As String = archivePath & ".tgz"
        For Each f As String In files
            If Not File.Exists(f) Then Return -1
        Next
        Try
            Using zip As New ZipFile()
                SetPassword(zip, password)
                For Each f As String In files
                    Dim entry As ZipEntry = zip.AddFile(f, "")
                    If IsStoreTarget(f, storeExtensions) Then
                        entry.CompressionLevel = Ionic.Zlib.CompressionLevel.None
                    End If
                    count += 1
                Next
                zip.Save(If(level = DoubleLevel, innerPath, archivePath))
            End Using
            If level = DoubleLevel Then
                '２重暗号: 内側の書庫を外側の鍵で包む
                Using zip As New ZipFile()
                    SetPassword(zip, If(String.IsNullOrEmpty(key), password, key))
                    zip.AddFile(innerPath, "").FileName = InnerEntryName
                    zip.Save(archivePath)
                End Using
            End If
        Catch ex As Exception
            Return -2
        Finally
            If level = DoubleLevel AndAlso File.Exists(innerPath) Then File.Delete(innerPath)
        End Try
        Return count
    End Function

    ''' <summary>
    ''' PackFiles で作ったファイルを復号・解凍して outputFolder に出力する。
    ''' </summary>
    ''' <param name="outputFolder">出力先フォルダ</param>
    ''' <param name="archivePath">入力ファイル</param>
    ''' <param name="key">外側の鍵（２重暗号時。空ならパスワードを使う）</param>
    ''' <param name="password">パスワード</param>
    ''' <param name="label">進捗表示ラベル（表示しない）</param>
    ''' <returns>解凍したファイル数。-1 = 入力ファイルが書庫でない、-2 = 解凍エラー（パスワード違い等）</returns>
    Public Shared Function UnpackFile(ByVal outputFolder As String, ByVal archivePath As String, ByVal key As String, ByVal password As String,
                                      ByVal label As Label, ByVal reserved1 As Object, ByVal reserved2 As Object, ByVal reserved3 As Object) As Integer
        Dim innerPath As String = archivePath & ".tgz"
        Dim isDouble As Boolean = False
        If Not File.Exists(archivePath) OrElse Not ZipFile.IsZipFile(archivePath) Then Return -1
        Try
            Using zip As ZipFile = ZipFile.Read(archivePath)
                If zip.Count = 1 AndAlso zip(0).FileName = InnerEntryName Then
                    '２重暗号: 外側を外すと内側の書庫（入力ファイル名 + .tgz）
                    isDouble = True
                    zip.Password = If(String.IsNullOrEmpty(key), password, key)
                    Using output As New FileStream(innerPath, FileMode.Create)
                        zip(0).Extract(output)
                    End Using
                Else
                    Directory.CreateDirectory(outputFolder)
                    zip.Password = password
                    zip.ExtractAll(outputFolder, ExtractExistingFileAction.OverwriteSilently)
                    Return zip.Count
                End If
            End Using
            Return UnpackFile(outputFolder, innerPath, password, password, label, reserved1, reserved2, reserved3)
        Catch ex As Exception
            Return -2
        Finally
            If isDouble AndAlso File.Exists(innerPath) Then File.Delete(innerPath)
        End Try
    End Function

    ''' <summary>圧縮ライブラリのバージョン</summary>
    Public Shared Function GetVersionString() As String
        Return "DotNetZip " & ZipFile.LibraryVersion.ToString()
    End Function

    ''' <summary>圧縮レベル（既定値）</summary>
    Public Shared Function GetVariant() As Integer
        Return CInt(Ionic.Zlib.CompressionLevel.Default)
    End Function

    ''' <summary>指定の圧縮レベルで使う deflate の窓サイズ（ビット数）</summary>
    Public Shared Function GetWindowSize(ByVal level As Integer) As Integer
        Dim codec As New Ionic.Zlib.ZlibCodec()
        codec.InitializeDeflate(CType(level, Ionic.Zlib.CompressionLevel))
        GetWindowSize = codec.WindowBits
        codec.EndDeflate()
    End Function

    ''' <summary>指定の圧縮レベルで使う作業バッファの大きさ（ビット数）</summary>
    Public Shared Function GetBlockBits(ByVal level As Integer) As Integer
        Return CInt(Math.Log(Ionic.Zlib.ZlibConstants.WorkingBufferSizeDefault, 2))
    End Function

    Private Shared Sub SetPassword(ByVal zip As ZipFile, ByVal password As String)
        zip.UseZip64WhenSaving = Zip64Option.AsNecessary
        zip.Password = password
        zip.Encryption = EncryptionAlgorithm.WinZipAes256
    End Sub

    Private Shared Function IsStoreTarget(ByVal fileName As String, ByVal storeExtensions As String) As Boolean
        Dim ext As String = Path.GetExtension(fileName).TrimStart("."c).ToUpper()
        Return ext <> "" AndAlso ("," & (storeExtensions & "").ToUpper() & ",").Contains("," & ext & ",")
    End Function

End Class
