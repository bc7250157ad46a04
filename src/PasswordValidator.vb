' Builds the rule text shown for a password level and checks a candidate password against that
' level. Levels 0 to 4 each pick a character rule, and levels 11 to 14 pick the same rules with
' the extra requirement that every character kind be present. GetRuleDescription and
' ValidatePassword dispatch on the same level numbers to matching pairs of text and check methods.
' The check methods all use the single BackupSettings helper created in New and stop at the first
' failed check, returning False with a note. Lengths appear only in the descriptive text, never in
' the checks.
Partial Public Class PasswordValidator

    ''' <summary>
    ''' Shared helper used by every check method; the constructor creates it, so a check method can
    ''' run as soon as the object exists.
    ''' </summary>
    Private ceIP_pass As BackupSettings             '文字種判定処理クラス

    ''' <summary>
    ''' 定数定義
    ''' </summary>

    Private Const cnt_PassLen1 As Integer = 7           '  1.小文字、数字、アンダーバー
    Private Const cnt_PassLen2 As Integer = 7
    ''' <summary>
    ''' cnt_PassLen1, 3, 4 and 5 are the lengths shown when the caller's prm_len is too small; every
    ''' rule-text method compares prm_len against cnt_PassLen1 but falls back to its own constant.
    ''' </summary>
    Private Const cnt_PassLen3 As Integer = 20          '  2.大小文字、数字、アンダーバー
    Private Const cnt_PassLen4 As Integer = 12          '  3.大小文字、数字、記号
    Private Const cnt_PassLen5 As Integer = 5           '  4.漢字、大小文字、数字、記号
    ''' <summary>
    ''' 新規構築
    ''' </summary>
    Public Sub New()
        'ローカルワーク変数初期化
        ceIP_pass = New BackupSettings               '文字種判定処理クラス
    End Sub

    ''' <summary>
    ''' 条件項目取得
    ''' </summary>
    Public Sub GetRuleDescription(ByVal prm_lebel As Integer, ByRef prm_msg As String, ByRef prm_msgNote As String, ByVal prm_len As Integer)
        ' Levels 11 to 14 reuse the level 1 to 4 methods with prm_flg2 = True; level 0 ignores
        ' prm_len.
        Select Case prm_lebel
            Case Is = 0
                GetBasicRuleText(prm_msg, prm_msgNote)                                      ' 0.制限無し 
            Case Is = 1
                GetLowerDigitRuleText(prm_msg, prm_msgNote, prm_len)                        ' 1.小文字、数字、アンダーバー
            Case Is = 2
                GetUpperLowerDigitRuleText(prm_msg, prm_msgNote, prm_len)                   ' 2.大小文字、数字、アンダーバー
            Case Is = 3
                GetSymbolRuleText(prm_msg, prm_msgNote, prm_len)                            ' 3.大小文字、数字、記号 
            Case Is = 4
                GetKanjiRuleText(prm_msg, prm_msgNote, prm_len)                             ' 4.漢字、大小文字、数字、記号
            Case Is = 11
                GetLowerDigitRuleText(prm_msg, prm_msgNote, prm_len, True)                  ' 1.小文字、数字、アンダーバー
            Case Is = 12
                GetUpperLowerDigitRuleText(prm_msg, prm_msgNote, prm_len, True)             ' 2.大小文字、数字、アンダーバー
            Case Is = 13
                GetSymbolRuleText(prm_msg, prm_msgNote, prm_len, True)                      ' 3.大小文字、数字、記号 
            Case Is = 14
                GetKanjiRuleText(prm_msg, prm_msgNote, prm_len, True)                       ' 4.漢字、大小文字、数字、記号
            Case Else
                ' An unknown level still fills both ByRef outputs, so the caller can show them
                ' without checking for Nothing.
                prm_msg = "レベル設定エラー"
                prm_msgNote = ""
        End Select
    End Sub

    ''' <summary>
    ''' 条件判定
    ''' </summary>
    Public Function ValidatePassword(ByVal prm_lebel As Integer, ByVal prm_str As String, ByRef prm_msgNote As String) As Boolean
        ' These level numbers must stay in step with GetRuleDescription, or the text shown will
        ' not match the check applied.
        Select Case prm_lebel
            Case Is = 0
                Return ValidateBasicPassword(prm_str, prm_msgNote)                         ' 0.制限無し
            Case Is = 1
                Return ValidateLowerDigitPassword(prm_str, prm_msgNote, False)             ' 1.小文字、数字、アンダーバー
            Case Is = 2
                Return ValidateUpperLowerDigitPassword(prm_str, prm_msgNote, False)        ' 2.大小文字、数字、アンダーバー
            Case Is = 3
                Return ValidateSymbolPassword(prm_str, prm_msgNote, False)                 ' 3.大小文字、数字、記号
            Case Is = 4
                Return ValidateKanjiPassword(prm_str, prm_msgNote, False)                  ' 4.漢字、大小文字、数字、記号
            Case Is = 11
                Return ValidateLowerDigitPassword(prm_str, prm_msgNote, True)              ' 1.小文字、数字、アンダーバー
            Case Is = 12
                Return ValidateUpperLowerDigitPassword(prm_str, prm_msgNote, True)         ' 2.大小文字、数字、アンダーバー
            Case Is = 13
                Return ValidateSymbolPassword(prm_str, prm_msgNote, True)                  ' 3.大小文字、数字、記号
            Case Is = 14
                Return ValidateKanjiPassword(prm_str, prm_msgNote, True)                   ' 4.漢字、大小文字、数字、記号
            Case Else
                ' An unknown level shows a modal error dialog with the level number and then
                ' returns False, so the caller treats the password as rejected.
                MessageBox.Show("判定呼出しエラー on Cls_ID_PassWord登録.判定" & vbNewLine & vbNewLine & "Lebel= " & CStr(prm_lebel), _
                                "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
        End Select
    End Function

    ''' <summary>
    ''' 制限無し条件設定
    ''' </summary>
    Public Sub GetBasicRuleText(ByRef prm_msg As String, ByRef prm_msgNote As String)
        prm_msg = "半角大文字、小文字、数字、記号 を使用可"
        prm_msgNote = "注）桁数、使用文字種 の制限はありません。"
    End Sub

    ''' <summary>
    ''' 制限無し 判定
    ''' </summary>
    Public Function ValidateBasicPassword(ByVal prm_str As String, ByRef prm_msgNote As String) As Boolean
        ' 桁数、使用文字種 の制限がないので、常に通る。
        prm_msgNote = ""
        ' prm_str is never read here, so any value passes, including Nothing.
        Return True
    End Function

    ''' <summary>
    ''' 1.小文字、数字、アンダーバー 条件設定
    ''' </summary>
    Public Sub GetLowerDigitRuleText(ByRef prm_msg As String, ByRef prm_msgNote As String, ByVal prm_len As Integer, Optional ByVal prm_flg2 As Boolean = False)
        Dim wst As String
        Dim WLen As Integer = 0

        ' Worked example: with prm_len 5 the text reads "7 文字以上", and with prm_len 10 it reads "10
        ' 文字以上".
        If prm_len >= cnt_PassLen1 Then
            WLen = prm_len
        Else
            WLen = cnt_PassLen1
        End If

        wst = ""
        ' The flag only appends a reminder; the matching extra checks happen in the validator with
        ' the same flag.
        If prm_flg2 = True Then
            wst = "  (全ての文字種を、含めて下さい)"
        End If

        prm_msg = "半角英小文字、数字、アンダーバー を使用"
        prm_msgNote = WLen & " 文字以上" & wst

    End Sub

    ''' <summary>
    ''' 1.小文字、数字、アンダーバー 判定
    ''' </summary>
    Public Function ValidateLowerDigitPassword(ByVal prm_str As String, ByRef prm_msgNote As String, Optional ByVal prm_flg2 As Boolean = False) As Boolean

        ' The note is cleared first, so a True result always leaves an empty note.
        prm_msgNote = ""
        ' Trim works on the ByVal copy, so the caller's string is unchanged, and prm_str must not
        ' be Nothing. Edge spaces are removed before the space check, so " abc1 " is checked as
        ' "abc1" and only inner spaces can fail it.
        prm_str = prm_str.Trim

        ' The checks run in a fixed order and the first failure returns at once, so the order
        ' decides which single message the user sees.
        If Me.ceIP_pass.bko(prm_str) = True Then
            prm_msgNote = "半角空白が含まれています。"
            Return False
        End If

        If ceIP_pass.bkm(prm_str, "0-9a-z_") = False Then
            prm_msgNote = "英小文字,数字、アンダーバー 以外の文字が含まれています。"
            Return False
        End If

        ' The kind checks run only under level 11. A string that passes the level 1 character
        ' check can still be rejected here by bkp or bkq.
        If prm_flg2 = True Then
            If ceIP_pass.bkp(prm_str) = False Then
                prm_msgNote = "数字が含まれていません。" & vbNewLine & "強度の為に、数字を含めて下さい。"
                Return False
            End If
            If ceIP_pass.bkq(prm_str) = False Then
                prm_msgNote = "英小文字が含まれていません。" & vbNewLine & "強度の為に、小文字を含めて下さい。"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    '''  2.大小文字、数字、アンダーバー 条件設定
    ''' </summary>
    Public Sub GetUpperLowerDigitRuleText(ByRef prm_msg As String, ByRef prm_msgNote As String, ByVal prm_len As Integer, Optional ByVal prm_flg2 As Boolean = False)
        Dim wst As String
        Dim WLen As Integer = 0

        ' The comparison uses cnt_PassLen1 (7) but the fallback is cnt_PassLen3 (20). So prm_len 5
        ' shows 20, prm_len 7 shows 7, and prm_len 15 shows 15.
        If prm_len >= cnt_PassLen1 Then
            WLen = prm_len
        Else
            WLen = cnt_PassLen3
        End If

        wst = ""
        If prm_flg2 = True Then
            wst = "  (全ての文字種を、含めて下さい)"
        End If

        prm_msg = "半角英大文字、小文字、数字、アンダーバー のみ"
        prm_msgNote = WLen & " 文字以上" & wst

    End Sub

    ''' <summary>
    '''  2.大小文字、数字、アンダーバー 条件判定
    ''' </summary>
    Public Function ValidateUpperLowerDigitPassword(ByVal prm_str As String, ByRef prm_msgNote As String, Optional ByVal prm_flg2 As Boolean = False) As Boolean

        prm_msgNote = ""
        prm_str = prm_str.Trim

        '半角空白チェック
        If Me.ceIP_pass.bko(prm_str) = True Then
            prm_msgNote = "半角空白が含まれています。"
            Return False
        End If

        '文字制限
        If Me.ceIP_pass.bkm(prm_str, "0-9a-zA-Z_") = False Then
            prm_msgNote = "英大文字、小文字、数字、アンダーバー 以外の文字が含まれています。"
            Return False
        End If

        ' Level 12 adds three kind checks in this order: bkp, bkq, bkr. The first one that returns
        ' False decides the note.
        If prm_flg2 = True Then
            If Me.ceIP_pass.bkp(prm_str) = False Then
                prm_msgNote = "数字が含まれていません。" & vbNewLine & "強度の為に、数字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkq(prm_str) = False Then
                prm_msgNote = "英小文字が含まれていません。" & vbNewLine & "強度の為に、小文字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkr(prm_str) = False Then
                prm_msgNote = "英大文字が含まれていません。" & vbNewLine & "強度の為に、大文字を含めて下さい。"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    '''  3.大小文字、数字、記号 条件設定
    ''' </summary>
    Public Sub GetSymbolRuleText(ByRef prm_msg As String, ByRef prm_msgNote As String, ByVal prm_len As Integer, Optional ByVal prm_flg2 As Boolean = False)

        Dim wst As String
        Dim WLen As Integer = 0

        ' Worked example: prm_len 3 falls back to cnt_PassLen4 and shows 12, while prm_len 8 shows
        ' 8.
        If prm_len >= cnt_PassLen1 Then
            WLen = prm_len
        Else
            WLen = cnt_PassLen4
        End If

        wst = ""
        If prm_flg2 = True Then
            wst = "  (全ての文字種を、含めて下さい)"
        End If

        prm_msg = "半角英大文字、小文字、数字、記号(!#$%&~^/-=+* etc) を使用"
        prm_msgNote = WLen & " 文字以上" & wst

    End Sub

    ''' <summary>
    '''  3.大小文字、数字、記号 条件判定
    ''' </summary>
    Public Function ValidateSymbolPassword(ByVal prm_str As String, ByRef prm_msgNote As String, Optional ByVal prm_flg2 As Boolean = False) As Boolean

        prm_msgNote = ""
        prm_str = prm_str.Trim

        '半角空白チェック
        If Me.ceIP_pass.bko(prm_str) = True Then
            prm_msgNote = "半角空白が含まれています。"
            Return False
        End If

        '文字制限
        If Me.ceIP_pass.bkm(prm_str, "a-zA-Z0-9!-/:-@¥[-`{-~") = False Then
            prm_msgNote = "英大小文字,数字、記号 以外の文字が含まれています。"
            Return False
        End If

        If prm_flg2 = True Then
            If Me.ceIP_pass.bkp(prm_str) = False Then
                prm_msgNote = "数字が含まれていません。" & vbNewLine & "強度の為に、数字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkq(prm_str) = False Then
                prm_msgNote = "英小文字が含まれていません。" & vbNewLine & "強度の為に、小文字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkr(prm_str) = False Then
                prm_msgNote = "英大文字が含まれていません。" & vbNewLine & "強度の為に、大文字を含めて下さい。"
                Return False
            End If
            ' This symbol check is reached only after bkp, bkq and bkr have all passed.
            If Me.ceIP_pass.bkt(prm_str, "!-/:-@¥[-`{-~") = False Then
                prm_msgNote = "記号が含まれていません。" & vbNewLine & "強度の為に、記号（!#$%&~^/-=+* ）を含めて下さい。"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    '''  4.漢字、大小文字、数字、記号 条件設定
    ''' </summary>
    Public Sub GetKanjiRuleText(ByRef prm_msg As String, ByRef prm_msgNote As String, ByVal prm_len As Integer, Optional ByVal prm_flg2 As Boolean = False)

        Dim wst As String
        Dim WLen As Integer = 0

        ' Because the test is against cnt_PassLen1 (7), prm_len 6 shows 5 (cnt_PassLen5), while
        ' prm_len 7 or more is shown as given.
        If prm_len >= cnt_PassLen1 Then
            WLen = prm_len
        Else
            WLen = cnt_PassLen5
        End If

        wst = ""
        If prm_flg2 = True Then
            wst = "  (全ての文字種を、含めて下さい)"
        End If

        prm_msg = "漢字、半角英大文字、小文字、数字、記号(!#$%&~^/-=+* etc) を使用"
        prm_msgNote = WLen & " 文字以上" & wst

    End Sub

    ''' <summary>
    '''  4.漢字、大小文字、数字、記号 条件判定
    ''' </summary>
    Public Function ValidateKanjiPassword(ByVal prm_str As String, ByRef prm_msgNote As String, Optional ByVal prm_flg2 As Boolean = False) As Boolean

        prm_msgNote = ""
        prm_str = prm_str.Trim

        '半角空白チェック
        If Me.ceIP_pass.bko(prm_str) = True Then
            prm_msgNote = "半角空白が含まれています。"
            Return False
        End If

        ' This level calls no bkm character check, so without the flag only the space check can
        ' reject a string.
        If prm_flg2 = True Then
            If Me.ceIP_pass.bkp(prm_str) = False Then
                prm_msgNote = "数字が含まれていません。" & vbNewLine & "強度の為に、数字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkq(prm_str) = False Then
                prm_msgNote = "英小文字が含まれていません。" & vbNewLine & "強度の為に、小文字を含めて下さい。"
                Return False
            End If
            If Me.ceIP_pass.bkr(prm_str) = False Then
                prm_msgNote = "英大文字が含まれていません。" & vbNewLine & "強度の為に、大文字を含めて下さい。"
                Return False
            End If
            ' This fails only when both bkt with the symbol pattern and bks return False. A string
            ' that satisfies either one passes, although the note mentions only kanji.
            If Me.ceIP_pass.bkt(prm_str, "!-/:-@¥[-`{-~") = False _
            AndAlso Me.ceIP_pass.bks(prm_str) = False Then
                prm_msgNote = "漢字が含まれていません。" & vbNewLine & "強度の為に、漢字を含めて下さい。"
                Return False
            End If
        End If

        ' Reaching here means every check that applies to this flag returned the accepting value.
        Return True

    End Function

End Class
