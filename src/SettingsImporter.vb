''' <summary>
''' Imports settings from an exported text file into the XML store it inherits. ImportSettingsFile
''' reads the file and finds the UserPassWd line. It decrypts that line to derive a number, and the
''' user must type the same number into PasswordForm. Only then does it walk every line, decrypt
''' each one and pass it to ReadSettingValue. ReadSettingValue splits the decrypted text on the `^|~
''' delimiter and writes the last three fields under DefaultSection through WriteSettingValue, which
''' logs and then calls the inherited SaveValue. The caller owns the wrong-password counter passed
''' in ioCnt, and it persists across calls.
''' </summary>
Public Class SettingsImporter
    Inherits XmlSettingsStore

    ''' <summary>
    ''' Reader for the import file's text, separate from the base class's own FileCollector
    ''' instance.
    ''' </summary>
    Private _fileReader As FileCollector = New FileCollector()

    '********************************************************************************
    '　概要　   :　クラスコンストラクタ
    '********************************************************************************
    Public Sub New(ByVal cpiPath As String, Optional ByVal cpiSection As String = "")

        '継承もとのコンストラクタを実行
        MyBase.New(cpiPath)


    End Sub

    '********************************************************************************
    '　概要　   :　取込んだ1行の内容を設定ファイルへ書き込む
    '　機能説明 :　
    '　備考     :　
    '********************************************************************************
    Public Function ReadSettingValue(ByRef cp As String) As Integer

        Dim cpa() As String

        ' Exactly four fields are required, e.g. "g`^|~k`^|~c`^|~v"; any other count returns -1
        ' without writing anything.
        cpa = Split(cp, "`^|~")
        If cpa.Length <> 4 Then
            Return -1
        End If

        Dim sret As String
        ' Field 0 is dropped and DefaultSection is used as the group, so the example above lands
        ' at /システム環境設定/k/c. No section is passed, so AppendLogEntry adds nothing to the log for
        ' imported lines.
        sret = WriteSettingValue(DefaultSection, cpa(1), cpa(2), cpa(3))
        Return sret

    End Function


    '********************************************************************************
    '　概要　   :　設定ファイルの取込
    '　機能説明 :　パスワード確認後、各行を設定ファイルへ書き込む
    '　備考     :　
    '********************************************************************************
    Public Overloads Function ImportSettingsFile(ByVal cpPath As String, ByVal cpModel As String, ByRef ioCnt As Integer, Optional ByRef cpLabel As Label = Nothing) As Integer
        Dim iCount As Integer
        Dim frmPass As PasswordForm
        Dim iRet As Integer
        Dim stLine() As String
        Dim stParam() As String
        Dim stColValues() As String
        Dim x As String = ""
        iRet = 0

        'キーファイルを読み込む
        Dim iTo As Integer
        Dim idkey As String
        ' A blank or whitespace-only result stops the import with 0 before any password prompt.
        Dim str As String = _fileReader.btq(cpPath, "shift_jis")
        If str.Trim = "" Then
            MessageBox.Show("ファイルが空です。" & vbCrLf & vbCrLf & cpPath, "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return 0
        End If

        'キー情報を取り出す
        stLine = Split(str, vbCrLf)

        Dim sta As Integer = 0
        Dim sDec As String
        Dim buf As String
        Dim iRow As Integer
        Dim iLine As Integer
        Dim stCols() As String
        Dim sLine As String
        ' Only the first line whose trimmed text starts with UserPassWd is used as the key line;
        ' later ones are ignored.
        For iRow = sta To stLine.Length - 1
            If stLine(iRow).Trim.IndexOf("UserPassWd") = 0 Then
                x = stLine(iRow).Trim
                Exit For
            End If

        Next

        If x.Trim = "" Then
            MessageBox.Show("このファイルは壊れています。" & vbCrLf & "再度、取得して下さい。" & vbCrLf & vbCrLf & cpPath, "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return 0
        End If

        ' The key line must have exactly one comma, as in "UserPassWd,<encrypted>"; the second
        ' part is decrypted into four `^|~ fields.
        stParam = Split(x, ",")
        If stParam.Length <> 2 Then
            MessageBox.Show("この文字列は壊れています。" & vbCrLf & "再度、取得して下さい。" & vbCrLf & vbCrLf & x, "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return 0
        End If

        sDec = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, stParam(1), False, False)
        stColValues = Split(sDec, "`^|~")

        If stColValues.Length <> 4 Then
            MessageBox.Show("この文字列は壊れています。" & vbCrLf & "再度、取得して下さい。" & vbCrLf & vbCrLf & sDec, "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            Return 0
        End If

        ' The fourth field is itself encrypted, so it is decrypted a second time before being
        ' turned into the expected number with a limit of 100000.
        buf = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, stColValues(3), False, False).Trim
        iTo = CInt(_helper.HashToNumber(buf, 100000))

        'パスワードの入力
        idkey = ""
        frmPass = New PasswordForm
        frmPass.ShowDialog()

        ' A non-positive IsConfirmed means the dialog was not confirmed, and the method returns 0
        ' without importing.
        If frmPass.IsConfirmed > 0 Then
            idkey = frmPass.EnteredPassword.Trim

            ' Val turns non-numeric input into 0, so letters can only match an expected number of
            ' 0.
            If Val(idkey) <> iTo Then

                MessageBox.Show("パスワードが違います。", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' ioCnt is ByRef, so the count of wrong entries accumulates across calls for as
                ' long as the caller keeps the variable.
                ioCnt += 1

                ' On the third wrong entry the label is recoloured and updated, the thread sleeps
                ' 60 seconds, and End then terminates the whole application.
                If ioCnt >= 3 Then
                    If cpLabel IsNot Nothing Then
                        cpLabel.ForeColor = _helper.WarningColor
                    End If
                    Call _helper.SetLabelText(cpLabel, "設定ファイル取込  終了処理中。。。暫くお待ち下さい。")

                    System.Threading.Thread.Sleep(60000)


                    End
                End If

                frmPass.Dispose()
                Return -1
            End If
        Else
            frmPass.Dispose()
            Return 0
        End If

        frmPass.Dispose()

        '各行を取り込む
        iCount = 0
        ' The UserPassWd line is not skipped here, so it goes through the same checks as every
        ' other line and is written as well.
        For iLine = 0 To stLine.Length - 1
            stLine(iLine) = stLine(iLine).Trim
            ' Blank lines, and lines for which _helper.TrimToLength(line, 2) gives "//", are
            ' skipped. Lines that do not split into exactly two comma parts are also skipped
            ' without any message.
            If stLine(iLine) <> "" AndAlso _helper.TrimToLength(stLine(iLine), 2) <> "//" Then
                stCols = Split(stLine(iLine), ",")
                If stCols.Length = 2 Then
                    sLine = ConfigSerializer.DecryptString128Bit(StartupModule.CryptKey, stCols(1), False, False)
                    iRet = ReadSettingValue(sLine)
                    ' Only lines whose write returns a positive result are counted, so the return
                    ' value can be 0 even after a correct password.
                    If iRet > 0 Then
                        iCount += 1
                    End If
                End If
            End If
        Next

        Return iCount

    End Function

    '********************************************************************************
    '　概要　   :　ログを追記して設定を書き込む
    '********************************************************************************
    Protected Function WriteSettingValue(ByVal cpGroup As String, ByVal cpKey As String, ByVal cpCols As String, ByVal cpValue As String, Optional ByVal cpSection As String = "") As Integer

        AppendLogEntry(cpSection, cpGroup, cpKey, cpCols, cpValue)
        Return SaveValue(cpGroup, cpKey, cpCols, cpValue, cpSection)

    End Function

End Class
