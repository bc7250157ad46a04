''' <summary>
''' フォルダ操作
''' </summary>
''' <remarks></remarks>
Public Class FileSplitter

#Region "　定義"

  ''' <summary>
  ''' Both names begin with a backslash so they can be appended directly to a folder path with no
  ''' separator. For example, C:\in becomes C:\in\_Work, which is where JoinSplitFile writes joined
  ''' files and DecodeFiles reads them back.
  ''' </summary>
  Public Const WorkFolderName As String = "\_Work"
  ''' <summary>
  ''' DecodeFiles creates this folder under SorceDir and writes each unpacked output here.
  ''' </summary>
  Public Const UnpackFolderName As String = "\_解凍"

  ''' <summary>
  ''' ListSplitFiles creates one entry per file. BaseName, PartNumber and GroupId come from
  ''' ParseSplitName, and JoinSplitFile matches entries on GroupId and BaseName.
  ''' </summary>
  Public Structure FileChunk
    ''' <summary>フルパス</summary>
    Dim SourcePath As String
    ''' <summary>ファイル名（結合後）</summary>
    Dim BaseName As String
    ''' <summary>分割_通番</summary>
    Dim PartNumber As Integer
    ''' <summary>グループ番号</summary>
    Dim GroupId As Integer
  End Structure

#End Region

#Region "　フィールド"

  ''' <summary>ファイル加工コード</summary>
  Private p_code_Enc As Integer
  ''' <summary>暗号化 攻撃文字列（別紙１）</summary>
  Private p_Atk1 As String = ""
  ''' <summary>暗号化 攻撃文字列（別紙２）</summary>
  Private p_Atk2 As String = ""
  ''' <summary>暗号化 攻撃文字列（別紙３）</summary>
  Private p_Atk3 As String = ""

  ''' <summary>
  ''' This label is passed to every SetLabelText call and to the unpack routines. It stays Nothing
  ''' when the constructor gets no label.
  ''' </summary>
  Private p_Lbl As Label = Nothing

  '共通クラス
  Private cf As New BackupSettings
  Private cs As New FileCollector
  Private cv As New PathBuilder

#End Region

#Region "　初期化"

  ''' <summary>初期化</summary>
  ''' <param name="code_Enc">ファイル加工コード</param>
  ''' <param name="Atk1">攻撃文字列（別紙１）</param>
  ''' <param name="Atk2">攻撃文字列（別紙２）</param>
  ''' <param name="Atk3">攻撃文字列（別紙３）</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal code_Enc As Integer _
              , ByVal Atk1 As String, ByVal Atk2 As String, ByVal Atk3 As String _
              , Optional ByRef lbl As Label = Nothing)

    p_code_Enc = code_Enc
    ' All three strings are trimmed once here. Afterwards the Key and Seed setters store values as
    ' given, and only the Passphrase setter trims again.
    p_Atk1 = Atk1.Trim
    p_Atk2 = Atk2.Trim
    p_Atk3 = Atk3.Trim
    p_Lbl = lbl

  End Sub

#End Region

#Region "　プロパティ"

  ''' <summary>ファイル加工コード</summary>
  Public Property Mode() As Integer
    Get
      Return p_code_Enc
    End Get
    Set
      p_code_Enc = Value
    End Set
  End Property

  ''' <summary>攻撃文字列（別紙１）</summary>
  Public Property Key() As String
    Get
      Return p_Atk1
    End Get
    Set
      p_Atk1 = Value
    End Set
  End Property

  ''' <summary>攻撃文字列（別紙２）</summary>
  Public Property Seed() As String
    Get
      Return p_Atk2
    End Get
    Set
      p_Atk2 = Value
    End Set
  End Property

  ''' <summary>攻撃文字列（別紙３）</summary>
  Public Property Passphrase() As String
    Get
      Return p_Atk3
    End Get
    Set
      p_Atk3 = Value.Trim
    End Set
  End Property

#End Region

#Region "　フォルダ名 復号化"

  ''' <summary>フォルダ名の Decode</summary>
  ''' <param name="SorcePath">フルパス</param>
  ''' <returns>フルパス</returns>
  Public Function DecodeFolderNames(ByVal SorcePath As String) As String

    Application.DoEvents()

    Dim aTmp() As String = Nothing
    Dim aSrc() As String = Nothing
    Dim new_FullPath As String = ""
    Dim src_Path As String = ""
    ' p_Atk3 is the only key used to decode names, both here and in DecryptFileNames.
    Dim pc As New PathCipher(p_Atk3)

    ' The whole path is decoded in one call. Slashes are then turned into backslashes so the
    ' original and decoded paths split on the same separator.
    new_FullPath = pc.DecodePath(SorcePath)
    new_FullPath = new_FullPath.Replace("/", "\")

    ' Segments are compared in order. Equal segments are kept, and each differing segment is moved
    ' on disk, so a parent is renamed before its children. For example, C:\a\X\Y decoding to
    ' C:\a\P\Q moves C:\a\X\ to C:\a\P\, then C:\a\P\Y\ to C:\a\P\Q\.
    aSrc = Split(SorcePath, "\")
    aTmp = Split(new_FullPath, "\")

    src_Path = ""
    new_FullPath = ""

    For i As Integer = 0 To aSrc.Length - 1
      If aSrc(i) = aTmp(i) Then
        new_FullPath = new_FullPath + aTmp(i) + "\"
        src_Path = new_FullPath
      Else
        ' The source is built from the already decoded prefix, because the earlier moves have
        ' given those parent folders their new names.
        src_Path = new_FullPath
        new_FullPath = new_FullPath + aTmp(i) + "\"
        src_Path = src_Path + aSrc(i) + "\"
        Try
          System.IO.Directory.Move(src_Path, new_FullPath)
        Catch ex As Exception
          MessageBox.Show("フォルダ名復号化 失敗" + vbCrLf + vbCrLf _
                          + "Src= " + src_Path + vbCrLf _
                          + "Dst= " + new_FullPath + vbCrLf + vbCrLf _
                          + "Er= " + ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
          ' An empty string is returned on the first failed move, and folders renamed before it
          ' keep their new names.
          Return ""
        End Try

      End If
    Next i

    ' The returned path ends with a backslash, for example C:\a\P\Q\.
    Return new_FullPath

  End Function

  ''' <summary>ファイル名の Decode（フォルダ直下のファイル名を復号して付け替える）</summary>
  ''' <param name="SorceDir">フォルダ</param>
  ''' <returns>付け替えた件数、負 = エラー</returns>
  Public Function DecryptFileNames(ByVal SorceDir As String) As Integer

    Application.DoEvents()

    Dim cnt As Integer = 0
    Dim fn As String = ""
    Dim new_fn As String = ""
    Dim pc As New PathCipher(p_Atk3)

    ' Only files directly inside SorceDir are renamed; subfolders are not entered.
    For Each filePath As String In System.IO.Directory.GetFiles(SorceDir, "*", System.IO.SearchOption.TopDirectoryOnly)
      fn = System.IO.Path.GetFileName(filePath)
      ' 暗号化されていない名前（マーカーで始まらない）は、そのまま。復号できない名前は ""（メッセージは DecodePath が出す）。
      new_fn = pc.DecodePath(fn)
      ' An empty decode result stops the whole pass with -1, and files renamed earlier in the loop
      ' stay renamed.
      If new_fn = "" Then Return -1
      ' Names that decode to themselves are neither moved nor counted, so the result counts only
      ' real renames and is 0 when nothing was encoded.
      If new_fn <> fn Then
        cf.SetLabelText("ファイル名 復号化中 " + CStr(cnt) + "   " + new_fn, p_Lbl)
        Try
          System.IO.File.Move(filePath, cs.NormalizePath(SorceDir + "\" + new_fn))
        Catch ex As Exception
          MessageBox.Show("ファイル名復号化 失敗" + vbCrLf + vbCrLf _
                          + "Src= " + filePath + vbCrLf _
                          + "Dst= " + new_fn + vbCrLf + vbCrLf _
                          + "Er= " + ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return -1
        End Try
        cnt = cnt + 1
      End If
    Next

    Return cnt

  End Function

#End Region

#Region "　Zipファイル__取出し"

  ''' <summary>ファイル名 解析</summary>
  ''' <param name="SorceDir">解凍先 フォルダ</param>
  ''' <remarks></remarks>
  Public Function ListSplitFiles(ByVal SorceDir As String _
                                , ByRef aWF() As FileChunk) As Integer

    Dim i As Integer = 0
    Dim filePath() As String
    Dim fn As String = ""
    Dim cnt As Integer = 0

    Application.DoEvents()
    cf.SetLabelText("ファイル名 解析 ファイルリスト取得中 ", p_Lbl)

    '一覧取得
    filePath = System.IO.Directory.GetFiles(SorceDir, "*", _
                System.IO.SearchOption.TopDirectoryOnly)
    '構造体配列の再定義
    ReDim aWF(0)

    cnt = 0

    For i = 0 To filePath.Length - 1
      '１ファイル取り出し
      cf.SetLabelText("ファイル名 解析中 " + CStr(i), p_Lbl)

      '構造体配列の拡張
      ReDim Preserve aWF(i)
      'フルパス記録
      aWF(i).SourcePath = filePath(i)

      'ファイル名を取得
      fn = System.IO.Path.GetFileName(filePath(i))

      ' PartNumber and GroupId are filled only through this call. JoinSplitFile passes the same
      ' two empty strings to BuildSplitName when it rebuilds part names.
      aWF(i).BaseName = cv.ParseSplitName(fn, aWF(i).PartNumber, aWF(i).GroupId, "", "")

      cnt = cnt + 1

    Next i

    ListSplitFiles = cnt

  End Function

  ''' <summary>ファイル結合</summary>
  ''' <param name="SorceDir">解凍先 フォルダ</param>
  ''' <param name="aWF">ファイルリスト</param>
  ''' <param name="files">結合したファイル名</param>
  ''' <remarks></remarks>
  Public Function CollectJoinTargets(ByVal SorceDir As String _
                                    , ByRef aWF() As FileChunk _
                                    , ByVal enc As Integer _
                                    , ByRef files() As String) As Integer

    Dim i As Integer = 0
    Dim ret As Integer = 0
    Dim cnt As Integer = 0

    cnt = 0

    System.Windows.Forms.Application.DoEvents()

    For i = 0 To aWF.Length - 1
      ' Only part 1 starts a join, so each BaseName in the selected group is joined once even
      ' though every one of its parts is listed in aWF.
      If aWF(i).GroupId = enc And aWF(i).PartNumber = 1 Then
        cf.SetLabelText("ファイル結合中 " + CStr(cnt) + "   " + aWF(i).BaseName, p_Lbl)
        ret = Me.JoinSplitFile(SorceDir, aWF, enc, aWF(i).BaseName)

        ' Joins returning 0 or -1 are not added. If nothing joins, files is left exactly as the
        ' caller passed it.
        If ret > 0 Then
          ReDim Preserve files(cnt)
          files(cnt) = aWF(i).BaseName
          cnt = cnt + 1
        End If
      End If
    Next i

    CollectJoinTargets = cnt

  End Function

  ''' <summary>ファイル__統合（分割ファイルの結合）</summary>
  ''' <param name="SorceDir">解凍先 フォルダ</param>
  ''' <param name="fOut">結合するファイル名</param>
  ''' <remarks></remarks>
  Public Function JoinSplitFile(ByVal SorceDir As String _
                              , ByRef aWF() As FileChunk _
                              , ByVal enc As Integer _
                              , ByVal fOut As String) As Integer

    Dim j As Integer = 0
    Dim nChars As Integer = 1024
    ' VB array bounds are inclusive, so ReadData holds nChars + 1 bytes, but each Read asks for at
    ' most nChars.
    Dim ReadData(nChars) As Byte
    Dim Read_Size As Integer = 0
    Dim Write_Size As Integer = 0
    Dim iFile As Integer = 0
    Dim Split_No As Integer = 0
    Dim Max_Split_No As Integer = 0

    Dim strFOut As String = SorceDir + WorkFolderName + "\" + fOut

    '連番の最大数を求める
    For j = 0 To aWF.Length - 1
      ' The highest matching PartNumber sets how many parts are expected. For example, parts 1, 2
      ' and 4 give 4, and part 3 is then reported missing.
      If aWF(j).GroupId = enc And aWF(j).BaseName = fOut AndAlso aWF(j).PartNumber >= Max_Split_No Then
        Max_Split_No = aWF(j).PartNumber
      End If
    Next j
    ' A result of 0 means no entry matched, and CollectJoinTargets treats that as not joined.
    If Max_Split_No = 0 Then Return 0

    System.IO.Directory.CreateDirectory(SorceDir + WorkFolderName + "\")

    ' FileMode.Create overwrites any earlier output of the same name in the work folder.
    Using rw_Ws As New System.IO.FileStream(strFOut, System.IO.FileMode.Create, System.IO.FileAccess.Write)

      'ファイル数分繰り返し
      For Split_No = 1 To Max_Split_No

        ' The part name is rebuilt from fOut, Split_No and enc rather than read from aWF, so each
        ' part must exist under exactly that rebuilt name.
        Dim strFIn As String = SorceDir + "\" + cv.BuildSplitName(fOut, Split_No, enc, "", "")

        'ファイルの存在を確認
        If System.IO.File.Exists(strFIn) = False Then
          System.Windows.Forms.MessageBox.Show("分割ファイルが欠番で存在しません。" + vbCrLf + vbCrLf _
                  + "Dst= " + strFIn, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
          rw_Ws.Close()
          ' The partly written output stays in the work folder when a part is missing.
          Return -1
        End If

        Using rw_Rs As New System.IO.FileStream(strFIn, System.IO.FileMode.Open, System.IO.FileAccess.Read)

          'ファイル終了まで繰り返し
          Do While True

            'ファイルの読込
            Try
              ' Parts are copied in 1024-byte blocks in part order, so the output is the byte
              ' concatenation of parts 1 to Max_Split_No.
              Read_Size = rw_Rs.Read(ReadData, 0, nChars)
            Catch ex As Exception
              Dim ss As String = "Error on Atファイル分割   ファイルの読込に失敗しました。" + vbCrLf _
                                 + "ファイル名=" + strFIn + vbCrLf _
                                 + ex.Message
              System.Windows.Forms.MessageBox.Show(ss, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
              'ファイルCLOSE
              rw_Rs.Close()
              rw_Ws.Close()
              Return -1
            End Try

            'ファイル終了
            If Read_Size = 0 Then
              Exit Do
            End If

            'ファイルの書込み
            Try
              rw_Ws.Write(ReadData, 0, Read_Size)
            Catch ex As Exception
              Dim ss As String = "Error on Atファイル分割   ファイルの書込みに失敗しました。" + vbCrLf _
                                 + "ファイル名=" + strFOut + vbCrLf _
                                 + ex.Message
              System.Windows.Forms.MessageBox.Show(ss, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
              'ファイルCLOSE
              rw_Rs.Close()
              rw_Ws.Close()
              Return -1
            End Try

          Loop

        End Using

        ' On success, iFile ends equal to Max_Split_No.
        iFile = iFile + 1

      Next Split_No

    End Using

    JoinSplitFile = iFile

  End Function

  ''' <summary>解凍</summary>
  ''' <param name="files">取り出したファイルリスト</param>
  ''' <param name="sound">ファイルリスト</param>
  ''' <remarks></remarks>
  Public Function DecodeFiles(ByVal SorceDir As String _
                                 , ByRef files() As String, ByRef sound() As String) As Integer

    Dim cnt1 As Integer = 0
    Dim cnt2 As Integer = 0

    System.IO.Directory.CreateDirectory(SorceDir + UnpackFolderName + "\")

    System.Windows.Forms.Application.DoEvents()

    For i As Integer = 0 To files.Length - 1
      cf.SetLabelText("ファイル復号中 " + CStr(cnt1) + "   " + files(i), p_Lbl)
      '入力ファイル
      Dim fIn As String = cs.NormalizePath(SorceDir + WorkFolderName + "\" + files(i))
      '出力先
      Dim fOut As String = cs.NormalizePath(SorceDir + UnpackFolderName + "\" _
                                      + System.IO.Path.GetFileNameWithoutExtension(files(i)))

      cnt2 = Me.ProcessByMode( _
                    fIn, _
                    fOut)

      ' The first result of 0 or less ends the loop and is returned as is. Outputs produced before
      ' it are already listed in sound.
      If cnt2 > 0 Then
        ReDim Preserve sound(cnt1)
        sound(cnt1) = fOut
        cnt1 = cnt1 + 1
      Else
        Return cnt2
      End If

    Next i

    DecodeFiles = cnt1

  End Function

  ''' <summary>解凍 1 ファイル</summary>
  ''' <param name="fInWork">入力ファイル</param>
  ''' <param name="fOutWork">出力ファイル</param>
  ''' <remarks></remarks>
  Public Function ProcessByMode(ByVal fInWork As String _
                                    , ByRef fOutWork As String) As Integer

    Dim Move_Zip As New ZipArchiver

    'メソッドのパラメータ
    Dim foldPath As Object = Nothing

    Dim ret As Integer = 0

    ' p_code_Enc chooses the unpack routine. Move_Zip is released before returning in every case.
    Select Case p_code_Enc
      Case 0
        '暗号化なし
        Move_Zip.Release(False)
        ' In mode 0 nothing is unpacked, and -1 is returned, which makes DecodeFiles stop.
        Return -1
      Case 1
        Dim fFold As String = System.IO.Path.GetDirectoryName(fOutWork)
        ' Modes 1 and 3 pass the folder of fOutWork, with Atk2 before Atk1. Case Else passes
        ' fOutWork itself, with Atk1 before Atk2.
        ret = ArchiveApi.UnpackFile(fFold, fInWork, p_Atk2, p_Atk1, p_Lbl, Nothing, Nothing, Nothing)
      Case 2
        ' Mode 2 is the only mode that uses ZipArchiver, and it passes Atk1 alone.
        ret = Move_Zip.RunArchive(fInWork, fOutWork, p_Atk1, False, True, foldPath, p_Lbl, True)
      Case 3
        ' fIn only names a sibling .tgz file that is deleted after unpacking; errors from that
        ' delete are ignored.
        Dim fIn As String = fInWork + ".tgz"
        Dim fFold As String = System.IO.Path.GetDirectoryName(fOutWork)
        ret = ArchiveApi.UnpackFile(fFold, fInWork, p_Atk2, p_Atk1, p_Lbl, Nothing, Nothing, Nothing)
        'ファイルの削除
        Try
          System.IO.File.Delete(fIn)
        Catch ex As Exception
        End Try
      Case Else
        ret = ArchiveApi.UnpackFile(fOutWork, fInWork, p_Atk1, p_Atk2, p_Lbl, Nothing, Nothing, Nothing)
    End Select

    Move_Zip.Release(False)

    '２：戻り値を返す
    ProcessByMode = ret

  End Function

#End Region

End Class
