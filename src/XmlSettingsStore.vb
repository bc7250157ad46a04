' Stores settings as elements of a UTF-8 XML file addressed by group/key/column paths. When the
' file does not exist, it creates a minimal one with a システム環境設定 root. Public writers turn strings,
' arrays, combo boxes and auto-complete collections into one text value and pass it to SaveValue.
' SaveValue escapes special characters, keeps a .back copy while editing, and adds or updates the
' element. Readers go through ReadRawValue, which returns ReadErrorToken when the file, element or
' query fails, and each public reader maps that token to a default, Nothing or empty text. When
' LoggingEnabled is on, writes that carry a non-blank section also append encrypted lines to the
' in-memory Log.
Imports System.IO
Imports System.Text
Imports System.Xml


''' <summary>
''' Base settings store; subclasses reach the path, log buffer, helper and protected read/write
''' routines directly.
''' </summary>
Public Class XmlSettingsStore

#Region "1.0.0.0,   2014/11/15"

    Public Const Version As String = "1.0.0.0,   2014/11/15"

#End Region

#Region "内部変数宣言"

    ''' <summary>
    ''' Name of the XML root element; writers pass it as the group, so their paths begin with
    ''' /システム環境設定.
    ''' </summary>
    Protected Const DefaultSection As String = "システム環境設定"
    ''' <summary>
    ''' Sentinel returned by ReadRawValue for a missing file, missing element or failed query;
    ''' callers compare against it instead of testing for an empty string.
    ''' </summary>
    Protected Const ReadErrorToken As String = "ReadErr"                 'INI読み込みエラー
    ''' <summary>
    ''' Default file in the application startup folder; the constructor replaces it when given a
    ''' non-blank path.
    ''' </summary>
    Protected _settingsPath As String = Application.StartupPath + "\aInitial.xml"
    ''' <summary>
    ''' Joins group, key, column and value in log lines; SettingsImporter splits on the same literal
    ''' when importing.
    ''' </summary>
    Protected Const FieldDelimiter As String = "`^|~"
    ''' <summary>
    ''' Separator used by JoinArray and SplitList; it can be changed through the Separator property.
    ''' </summary>
    Protected ListSeparator As String = "~!"
    ''' <summary>
    ''' Width passed to _helper.bkz when building the section head of a log line.
    ''' </summary>
    Protected MaxLength As Integer = 30
    Protected _logBuffer As String = ""
    Protected _loggingEnabled As Boolean = False
    Protected _helper As BackupSettings = New BackupSettings

    Private _fileCollector As FileCollector = New FileCollector()


#End Region

    '********************************************************************************
    '　概要　   :　クラスコンストラクタ
    '********************************************************************************
    Public Sub New(Optional ByVal cpPath As String = "")
        Dim ret As Integer = 0
        ' An empty path keeps the default aInitial.xml location.
        If cpPath <> "" Then _settingsPath = cpPath

        ' The file is created only when missing; an existing file is left untouched, and the
        ' result of creation is not checked.
        If Not IO.File.Exists(_settingsPath) Then ret = CreateSettingsFile()

    End Sub


    '********************************************************************************
    '　概要　   :　初期化する
    '********************************************************************************
    Public Overridable Sub ClearLog(Optional ByVal cbForcedClear As Boolean = False)
        ' Empties the log buffer whether or not logging is enabled.
        Try

            'ログのクリア
            _logBuffer = ""

        Catch ex As Exception

        End Try
    End Sub

    '********************************************************************************
    '　概要　   :　ログ出力の有無を設定または参照する
    '********************************************************************************
    Public Property LoggingEnabled() As Boolean
        Get
            Return _loggingEnabled
        End Get

        Set(ByVal bValue As Boolean)
            ' Switching logging on or off always discards any log text collected so far.
            _loggingEnabled = bValue
            _logBuffer = ""
        End Set
    End Property

    '********************************************************************************
    '　概要　   :　ログ文字列を追記または参照する
    '********************************************************************************
    Public Property Log() As String
        Get
            Return _logBuffer
        End Get

        Set(ByVal bValue As String)
            ' Assigning to Log appends to the buffer instead of replacing it; use ClearLog to
            ' empty it.
            _logBuffer += bValue
        End Set
    End Property

    '********************************************************************************
    '　概要　   :　ファイルパスを設定または参照する
    '********************************************************************************
    Public Property SettingsPath() As String
        Get
            Return _settingsPath
        End Get

        Set(ByVal Value As String)
            ' Changing the path does not create the file; later writes show an error and return -1
            ' if it is missing.
            _settingsPath = Value
        End Set
    End Property

    '********************************************************************************
    '　概要　   :　Multi String用区切り文字
    '********************************************************************************
    Public Property Separator() As String
        Get
            Return ListSeparator
        End Get

        Set(ByVal Value As String)
            ' Affects JoinArray and SplitList, but not the auto-complete writer, which passes its
            ' own literal "~!".
            ListSeparator = Value
        End Set
    End Property

    '********************************************************************************
    '　概要　   :　セクション名
    '********************************************************************************
    Public ReadOnly Property SectionName() As String
        Get
            Return DefaultSection
        End Get
    End Property

    '********************************************************************************
    '　概要　   :　String の設定
    '　機能説明 :　INI書き込み
    '********************************************************************************
    Public Overridable Function WriteSectionValue(ByVal cpKey As String, ByVal cpCols As String, ByVal cpValue As String, Optional ByVal cpSection As String = "") As Integer

        ' Writes under the root group; cpSection only decides whether the change is logged.
        WriteSectionValue = SaveValue(DefaultSection, cpKey, cpCols, cpValue, cpSection)

    End Function

    '********************************************************************************
    '　概要　   :　Multi String の設定
    '　機能説明 :　INI書き込み
    '********************************************************************************
    Public Function WriteArrayValue(ByVal cpKey As String, ByVal cpCols As String, ByVal cpSelValue() As String, Optional ByVal cpSection As String = "") As Integer

        '文字列に整形
        Dim sendstring As String = JoinArray(cpSelValue)

        ' For example, {"a","b"} becomes "a~!b" with the default separator before being saved.
        Return SaveValue(DefaultSection, cpKey, cpCols, sendstring, cpSection)

    End Function

    '********************************************************************************
    '　概要　   :　コンボボックスの内容をMulti stringにしてINI設定する
    '********************************************************************************
    Public Function WriteComboItems(ByVal cpKey As String, ByVal cpCols As String, ByRef cpCombo As ComboBox, Optional ByVal cpSection As String = "") As Integer

        '文字列に整形
        Dim sendstring As String = _helper.brr(cpCombo)

        ' A blank column is replaced by "dmy" so that an element name exists for the XML path and
        ' CreateElement.
        If cpCols.Trim = "" Then cpCols = "dmy"

        Return SaveValue(DefaultSection, cpKey, cpCols, sendstring, cpSection)

    End Function

    '********************************************************************************
    '　概要　   :　ストリングコレクションをINIへ書き込む
    '********************************************************************************
    Public Function WriteAutoCompleteItems(ByVal cpKey As String, ByVal cpCols As String, ByRef cpSelValue As AutoCompleteStringCollection, Optional ByVal cpSection As String = "") As Integer

        '文字列に整形
        Dim sendstring As String = _helper.bro(cpSelValue, "~!", 30)

        ' The separator "~!" and the value 30 are passed as literals here, so changes made through
        ' Separator or MaxLength do not reach this path.
        If cpCols.Trim = "" Then cpCols = "dmy"

        Return SaveValue(DefaultSection, cpKey, cpCols, sendstring, cpSection)

    End Function

    '********************************************************************************
    '　概要　   :　String 文字列
    '　機能説明 :　読み込み失敗時はデフォルト値を返す
    '********************************************************************************
    Public Function ReadValueOrDefault(ByVal cpKey As String, ByVal cpCols As String, ByVal cpDef As String) As String

        Dim fValue As String = ""
        ' An empty group makes the query "//key/cols", which matches the first such element at any
        ' depth. For example, key Form1 and column Width give "//Form1/Width".
        fValue = ReadRawValue("", cpKey, cpCols).Trim
        If fValue = ReadErrorToken Then Return cpDef

        Return fValue

    End Function

    '********************************************************************************
    '　概要　   :　Multi String
    '********************************************************************************
    Public Function ReadArrayValue(ByVal cpKey As String, ByVal cpCols As String) As String()

        Dim fValue As String = ""
        fValue = ReadRawValue("", cpKey, cpCols).Trim

        '読み込み失敗した場合
        If fValue <> ReadErrorToken Then

            ' A found but empty value becomes a one-element array holding an empty string, not
            ' Nothing.
            Return SplitList(fValue)
        Else
            ' Nothing is returned only when the read failed or the element is missing.
            Return Nothing
        End If

    End Function

    Public Sub ReadComboItems(ByVal cpKey As String, ByVal cpCols As String, ByRef cpCombo As ComboBox)

        Dim fValue As String = ""
        fValue = ReadRawValue("", cpKey, cpCols).Trim

        '読み込み失敗した場合
        If fValue = ReadErrorToken Then
            ' A failed read is passed on as empty text, so the combo box is still handed to
            ' _helper.brq.
            fValue = ""
        End If

        '値をセット
        _helper.brq(cpCombo, fValue, True, False)

    End Sub

    '********************************************************************************
    '　概要　   :　ストリングコレクションのセットする
    '********************************************************************************
    Public Sub ReadAutoCompleteItems(ByVal cpKey As String, ByVal cpCols As String, ByRef cpString As AutoCompleteStringCollection)

        Dim fValue As String = ""
        fValue = ReadRawValue("", cpKey, cpCols).Trim

        '読み込み失敗した場合
        If fValue = ReadErrorToken Then
            fValue = ""
        End If

        ' The same "~!" literal as the auto-complete writer is used, so reading and writing stay
        ' paired even if Separator changes.
        _helper.brn(cpString, fValue, "~!", True)

    End Sub

    '********************************************************************************
    '　概要　   :　String 配列からINI文字列へ変換
    '　機能説明 :　文字列をMultiStringに変換
    '********************************************************************************
    Public Function JoinArray(ByRef cpCols() As String) As String

        Dim iCount As Integer
        Dim sRet As String = ""
        iCount = 0

        ' A Nothing array gives an empty string; an empty array also gives an empty string because
        ' the loop does not run.
        If cpCols Is Nothing Then
            Return ""
        End If

        ' The separator is inserted only between elements, so {"x"} gives "x" with no trailing
        ' separator.
        For iCnt As Integer = 0 To cpCols.Length - 1
            If iCnt > 0 Then
                sRet += ListSeparator
            End If
            sRet += cpCols(iCnt)
        Next

        Return sRet

    End Function

    '********************************************************************************
    '　概要　   :　INIファイルのキー内容を削除する
    '********************************************************************************
    Public Function DeleteEntry(ByVal cpKey As String) As Integer

        ' Uses the query "//key", so the first matching key element at any depth has its contents
        ' cleared.
        DeleteEntry = DeleteValueNode("", cpKey)

    End Function

    '********************************************************************************
    '　概要　   :　INIファイルの値を削除する
    '********************************************************************************
    Public Function DeleteValue(ByVal cpKey As String, ByVal cpCols As String) As Integer

        ' Removes the first "//key/cols" match; returns 1 even when nothing matched.
        DeleteValue = RemoveValue("", cpKey, cpCols)

    End Function

    '********************************************************************************
    '　概要　   :　MultiStringをString 配列へ変換
    '********************************************************************************
    Public Function SplitList(ByVal cpCols As String) As String()

        ' Microsoft.VisualBasic Split returns a single empty element for an empty input, never an
        ' empty array.
        Dim sRet() As String = Split(cpCols, ListSeparator)
        Return sRet

    End Function

#Region "エンコーディング/デコーディング"

    '********************************************************************************
    '　概要　   :　String 型  boolean
    '********************************************************************************
    Public Function ParseBool(ByVal csValue As String) As Boolean

        ' Only "true" in any case, ignoring surrounding spaces, gives True; "1" gives False.
        Return ParseBoolText(csValue)

    End Function

    '********************************************************************************
    '　概要　   :　String 型 boolean
    '　機能説明 :　Ｔｒｕｅ→１　Ｆａｌｓｅ→０
    '********************************************************************************
    Public Function FormatBool(ByVal cbValue As Boolean) As String

        ' Writes "1" or "0", so values stored this way must be read back with ParseDigitFlag, not
        ' ParseBool. For example, ParseBool("1") is False.
        Return FormatBoolText(cbValue)

    End Function

    '********************************************************************************
    '　概要　   :　String 型  boolean
    '********************************************************************************
    Public Function ParseDigitFlag(ByVal csValue As String) As Boolean

        ' Only "1", after trimming, gives True; "true" gives False.
        Return ParseBoolDigit(csValue)

    End Function

#End Region

#Region "内部処理"

    '********************************************************************************
    '　概要　   :　INIデフォルトの作成
    '********************************************************************************
    Protected Function CreateSettingsFile() As Integer


        Dim strText As String = ""

        strText = ""
        ' The opening tag is written literally and the closing tag from DefaultSection, so the two
        ' must stay the same text for the file to be valid XML.
        strText += "<?xml version='1.0' encoding='utf-8'?>" + vbCrLf
        strText += "<システム環境設定>" + vbCrLf
        strText += "</" & DefaultSection & ">"


        'ファイルの書き込み
        Try
            ' Overwrites the target (append is False) and encodes it as UTF-8 to match the
            ' declaration in the first line.
            Using sw As StreamWriter = New StreamWriter(Me._settingsPath, False, System.Text.Encoding.GetEncoding("utf-8"))
                sw.Write(strText)
                sw.Close()
                Return 1
            End Using

        Catch ex As Exception
            ' On failure the user is told, and -1 is returned.
            MsgBox("XMLファイルの新規作成に失敗しました。。 on pv初期化雛形書き込み" + vbCrLf & "  フォルダに書き込み権限がない可能性があります。 " + vbCrLf + Me._settingsPath + vbCrLf & ex.Message)
            Return -1
        End Try

    End Function

    '********************************************************************************
    '　概要　   :　変更内容をログへ追記する
    '********************************************************************************
    Protected Sub AppendLogEntry(ByVal cpSection As String, ByVal cpGroup As String, ByVal cpKey As String, ByVal cpCols As String, ByVal cpValue As String)

        ' Nothing is logged while logging is disabled, or when the section is blank, as it is for
        ' every writer that does not pass cpSection.
        If Not _loggingEnabled Then
            Return
        End If

        If cpSection.Trim <> "" Then
            Dim sHead As String = _helper.bkz(cpSection, MaxLength, " "c)
            Dim sLine As String
            ' The raw value is logged before escaping, as group`^|~key`^|~cols`^|~value, and only
            ' the encrypted form goes into the buffer.
            sLine = cpGroup & FieldDelimiter & cpKey & FieldDelimiter & cpCols & FieldDelimiter & cpValue
            ' Each entry is "<padded section>,<encrypted text>" followed by CRLF, which is the
            ' two-part comma line that SettingsImporter splits and decrypts.
            _logBuffer &= sHead & "," & ConfigSerializer.EncryptString128Bit(StartupModule.CryptKey, sLine) & vbCrLf
        End If

    End Sub

    ''' <summary>
    ''' Returns 1 on success and -1 on any reported failure; it adds the element when absent and
    ''' otherwise overwrites the first match.
    ''' </summary>
    Protected Overridable Function SaveValue(ByVal cpGroup As String, ByVal cpKey As String, ByVal cpCols As String, ByVal cpValue As String, Optional ByVal cpSection As String = "") As Integer

        Dim fileBackup As String
        Dim fLine As String = ""                    'ファイルに書き込む1行分の文字列

        AppendLogEntry(cpSection, cpGroup, cpKey, cpCols, cpValue)
        ' Key and column go through _helper.半角変換 before being used as element names and in the
        ' paths.
        cpKey = _helper.半角変換(cpKey)
        cpCols = _helper.半角変換(cpCols)

        ' Escaping keeps characters such as <, >, / and line breaks out of the stored text;
        ' ReadRawValue reverses it with UnescapeValue.
        cpValue = EscapeValue(cpValue)      '特殊文字の置き換え


        ' A missing file is reported before the backup step, so no .back file is created in that
        ' case.
        If Not IO.File.Exists(_settingsPath) Then
            MessageBox.Show("設定ファイルが存在しません" & System.Environment.NewLine & _settingsPath, "設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        '変更するファイルと同じ階層にバックアップファイル名称を作成し
        '存在しない場合、同時に作成する。
        fileBackup = System.IO.Path.ChangeExtension(_settingsPath, ".back")
        ' For example, aInitial.xml gets aInitial.back beside it. An existing .back is kept rather
        ' than refreshed.
        If Not IO.File.Exists(fileBackup) Then
            IO.File.Copy(_settingsPath, fileBackup)
        End If

        Dim doc As New XmlDocument()

        ' Load runs before the Try, so an unreadable or malformed file throws out of this method
        ' instead of returning -1.
        doc.Load(_settingsPath)

        ' ReadErrorToken here means the element is absent, or the read failed, and it decides
        ' between add and update below.
        fLine = ReadRawValue(cpGroup, cpKey, cpCols)

        Dim xnL As XmlNodeList
        Dim nSecL As XmlNodeList
        Dim xnL2 As XmlNodeList

        Try


            'グループ存在チェック
            nSecL = doc.SelectNodes("/" & cpGroup & "/" & cpKey)

            xnL = doc.SelectNodes("/" & cpGroup & "/" & cpKey & "/" & cpCols)

            ' A new element is added only when the read failed and no column element matched;
            ' otherwise the first existing match is updated.
            If fLine = ReadErrorToken AndAlso xnL.Count = 0 Then

                ' The key element exists, so only the column element is created under its first
                ' match.
                If nSecL.Count > 0 Then

                    Dim docManForControlNODE As XmlNode = nSecL(0)
                    '作成したノードを追加する
                    Dim addObj As XmlNode = doc.CreateElement(cpCols)
                    addObj.InnerText = cpValue
                    docManForControlNODE.AppendChild(addObj)
                Else
                    ' Neither key nor column exists, so both are created under the first group
                    ' element.
                    xnL2 = doc.SelectNodes("/" & cpGroup)
                    ' A missing group element, such as a root renamed in the file, means nothing
                    ' can be attached, and the method reports failure.
                    If xnL2.Count > 0 Then

                        'キーセクション自体
                        Dim docManForControlNODE As XmlNode = xnL2(0)
                        Dim KeySection As XmlElement = doc.CreateElement(cpKey)
                        docManForControlNODE.AppendChild(KeySection)

                        '作成したノードを追加する
                        Dim addObj As XmlElement = doc.CreateElement(cpCols)
                        addObj.InnerText = cpValue

                        KeySection.AppendChild(addObj)

                    Else
                        ' This path returns before the backup deletion, so the .back file is left
                        ' beside the settings file.
                        MessageBox.Show("設定が書き込めません" & System.Environment.NewLine & "ファイルが壊れている可能性があります" & System.Environment.NewLine & _settingsPath, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return -1
                    End If

                End If

                doc.Save(_settingsPath)
            Else
                Dim sd As XmlNodeList
                sd = doc.SelectNodes("/" & cpGroup & "/" & cpKey & "/" & cpCols)
                ' Only the first match is updated if duplicates exist.
                sd.Item(0).InnerText = cpValue

                doc.Save(_settingsPath)
            End If

        Catch ex As Exception
            MessageBox.Show("設定が書き込めません" & System.Environment.NewLine & ex.Message, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After any exception the backup file is also kept, because the deletion below is
            ' skipped.
            Return -1

        Finally
            doc = Nothing
        End Try

        'バックアップの削除
        Try
            ' The backup is removed only after a successful save; a deletion failure is ignored
            ' and the method still returns 1.
            IO.File.Delete(fileBackup)

        Catch ex As Exception
            '削除中にアクセス競合が起きた場合
        End Try

        Return 1

    End Function

    ''' <summary>
    ''' Returns the unescaped text of the first matching element, or ReadErrorToken. With an empty
    ''' group the query starts with "//" and searches the whole document.
    ''' </summary>
    Protected Function ReadRawValue(ByVal cpGroup As String, ByVal cpKey As String, ByVal cpCols As String) As String

        Dim sRet As String
        Dim doc As New XmlDocument()
        ' Starts as the sentinel, so a query with no match falls through and returns
        ' ReadErrorToken after unescaping, which leaves the sentinel unchanged.
        Dim fRet As String = ReadErrorToken          'メソッド戻り値

        ' Names are converted the same way as in SaveValue, so reads and writes address the same
        ' elements.
        cpKey = _helper.半角変換(cpKey)
        cpCols = _helper.半角変換(cpCols)

        If Not IO.File.Exists(_settingsPath) Then
            Return ReadErrorToken
        End If

        Dim xnL As XmlNodeList

        Try
            doc.Load(_settingsPath)

            xnL = doc.SelectNodes("/" & cpGroup & "/" & cpKey & "/" & cpCols)
            If xnL.Count > 0 Then
                fRet = xnL(0).InnerText
            End If

            sRet = UnescapeValue(fRet)

        Catch ex As Exception
            ' Load or query errors, such as a name that is not a valid XPath step, are reported
            ' only through the sentinel, with no message.
            sRet = ReadErrorToken

        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' Clears the first key element's children and attributes but keeps the element itself; returns
    ''' 1 even when nothing matched.
    ''' </summary>
    Protected Function DeleteValueNode(ByVal cpGroup As String, ByVal cpKey As String) As Integer

        Dim fBackup As String          'バックアップファイル名称
        Dim x As String = ""

        cpKey = _helper.半角変換(cpKey)

        If Not IO.File.Exists(_settingsPath) Then
            MessageBox.Show("設定ファイルが存在しません" & System.Environment.NewLine & Me._settingsPath, "設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If


        '変更するファイルと同じ階層にバックアップファイル名称を作成し
        '存在しない場合、同時に作成する。
        fBackup = System.IO.Path.ChangeExtension(_settingsPath, ".back")
        ' Same .back handling as SaveValue; it is deleted only on success, and here the deletion
        ' is not guarded by a Try.
        If Not IO.File.Exists(fBackup) Then
            IO.File.Copy(_settingsPath, fBackup)
        End If

        Dim doc As New XmlDocument()
        doc.Load(_settingsPath)

        Try
            'ノードが存在する場合、中身を削除する
            Dim xnL As XmlNodeList = doc.SelectNodes("/" & cpGroup & "/" & cpKey)
            If xnL.Count > 0 Then
                Dim snode As XmlNode
                snode = xnL(0)
                ' RemoveAll leaves an empty key element, so later writes to that key add columns
                ' under it again.
                snode.RemoveAll()
                doc.Save(_settingsPath)
            End If

        Catch ex As Exception

            ' On failure the backup is left in place and -1 is returned.
            MessageBox.Show("設定が書き込めません" & System.Environment.NewLine & ex.Message, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1

        Finally
            doc = Nothing
        End Try

        'バックアップの削除
        IO.File.Delete(fBackup)

        Return 1

    End Function

    ''' <summary>
    ''' Deletes a single column element under a key; returns 1 when nothing matched as well as when
    ''' a node was removed.
    ''' </summary>
    Protected Function RemoveValue(ByVal cpGroup As String, ByVal cpKey As String, ByVal cpCols As String) As Integer

        Dim fBackup As String          'バックアップファイル名称
        Dim fLine As String = ""

        cpKey = _helper.半角変換(cpKey)
        cpCols = _helper.半角変換(cpCols)

        If Not IO.File.Exists(_settingsPath) Then
            MessageBox.Show("設定ファイルが存在しません" & System.Environment.NewLine & Me._settingsPath, "設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        '変更するファイルと同じ階層にバックアップファイル名称を作成し
        '存在しない場合、同時に作成する。
        fBackup = System.IO.Path.ChangeExtension(_settingsPath, ".back")
        If Not IO.File.Exists(fBackup) Then
            IO.File.Copy(_settingsPath, fBackup)
        End If

        Dim doc As New XmlDocument()
        doc.Load(_settingsPath)

        ' The read result is used only to confirm that the value exists before removal.
        fLine = ReadRawValue(cpGroup, cpKey, cpCols)

        Try
            Dim xnL As XmlNodeList
            Dim nSecL As XmlNodeList

            nSecL = doc.SelectNodes("/" & cpGroup & "/" & cpKey)
            xnL = doc.SelectNodes("/" & cpGroup & "/" & cpKey & "/" & cpCols)

            '値が存在する場合、削除する
            If fLine <> ReadErrorToken AndAlso xnL.Count > 0 Then
                ' The parent is taken from the first key match and the child from the first column
                ' match.
                Dim parentNode As XmlNode = nSecL(0)
                Dim valueNode As XmlNode = xnL(0)
                parentNode.RemoveChild(valueNode)
                doc.Save(_settingsPath)
            End If

        Catch ex As Exception

            MessageBox.Show("設定が書き込めません" & System.Environment.NewLine & ex.Message, "環境設定保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1

        Finally
            doc = Nothing
        End Try

        'バックアップの削除
        IO.File.Delete(fBackup)

        ' The backup is deleted unguarded before returning success.
        Return 1

    End Function

    '********************************************************************************
    '　概要　   :　"TRUE" → True
    '********************************************************************************
    Protected Function ParseBoolText(ByVal csValue As String) As Boolean

        ' Trimmed and upper-cased, so " True " and "TRUE" both give True.
        csValue = csValue.Trim.ToUpper
        If csValue = "TRUE" Then
            Return True
        End If

        Return False

    End Function

    '********************************************************************************
    '　概要　   :　Ｔｒｕｅ→１　Ｆａｌｓｅ→０
    '********************************************************************************
    Protected Function FormatBoolText(ByVal cbValue As Boolean) As String

        If cbValue Then
            Return "1"
        End If

        Return "0"

    End Function

    '********************************************************************************
    '　概要　   :　"1" → True
    '********************************************************************************
    Protected Function ParseBoolDigit(ByVal csValue As String) As Boolean

        ' Only the exact digit 1, ignoring spaces, counts as True; "01" or "2" give False.
        If csValue.Trim = "1" Then
            Return True
        End If

        Return False

    End Function

    '********************************************************************************
    '　概要　   :　特殊文字を置き換え文字列に変換する
    '********************************************************************************
    Protected Function EscapeValue(ByVal csValue As String) As String

        Dim sRet As String = ""

        ' A Nothing value is stored as empty text.
        If csValue Is Nothing Then
            Return ""
        End If

        sRet = csValue
        ' None of the replacement tokens contain these characters, so the order among the
        ' single-character replacements does not change the result.
        sRet = sRet.Replace("@", "^~a")
        sRet = sRet.Replace("<", "^~x")
        sRet = sRet.Replace(">", "^~y")
        sRet = sRet.Replace("/", "^~z")
        ' CRLF is replaced before lone CR and LF, so a Windows line break becomes one "^~n" rather
        ' than "^~r^~f".
        sRet = sRet.Replace(vbCrLf, "^~n")
        sRet = sRet.Replace(vbCr, "^~r")
        sRet = sRet.Replace(vbLf, "^~f")
        sRet = sRet.Replace("""", "^~d")
        sRet = sRet.Replace("'", "^~s")
        sRet = sRet.Replace(vbTab, "^~t")
        ' Commas are also replaced, for example "a,b" becomes "a^~cb".
        sRet = sRet.Replace(",", "^~c")

        Return sRet

    End Function

    '********************************************************************************
    '　概要　   :　置き換え文字列を特殊文字に戻す
    '********************************************************************************
    Protected Function UnescapeValue(ByVal csValue As String) As String

        Dim sRet As String = ""

        ' Comparing a string with Nothing in Visual Basic is also true for "", so both cases
        ' continue as empty text.
        If csValue = Nothing Then
            csValue = ""
        End If

        sRet = csValue
        ' Tokens are reversed in the opposite order to EscapeValue, so "^~n" comes back as one
        ' CRLF pair.
        sRet = sRet.Replace("^~c", ",")
        sRet = sRet.Replace("^~t", vbTab)
        sRet = sRet.Replace("^~s", "'")
        sRet = sRet.Replace("^~d", """")
        sRet = sRet.Replace("^~f", vbLf)
        sRet = sRet.Replace("^~r", vbCr)
        sRet = sRet.Replace("^~n", vbCrLf)
        sRet = sRet.Replace("^~z", "/")
        sRet = sRet.Replace("^~y", ">")
        sRet = sRet.Replace("^~x", "<")
        sRet = sRet.Replace("^~a", "@")

        Return sRet

    End Function

#End Region

End Class
