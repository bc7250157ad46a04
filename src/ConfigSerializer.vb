Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' 設定ファイルに保存するパスワード・ID の暗号化と復号（AES 128bit, CBC）。
''' キーは InitKey に渡した文字列から作る（起動時は PC 名 ＋ 既定パスワード）。
''' 暗号文は IV（16 バイト）＋ 暗号データの Base64。空文字は空文字のまま。
''' </summary>
Public Class ConfigSerializer

    ''' <summary>暗号キー</summary>
    Public Class CryptoKey
        ''' <summary>
        ''' Holds the 16-byte AES key that InitKey derives. The encrypt and decrypt methods copy it
        ''' straight into Aes.Key, so InitKey must have filled it before either of them is called.
        ''' </summary>
        Public KeyBytes() As Byte
    End Class

    ''' <summary>設定が使えない（未設定、または復号できない値があった）。True の時、設定シートを作らない。</summary>
    Public Shared HasConfigError As Boolean = False

    ''' <summary>DecryptString128Bit の第３引数に渡すと、復号できない時に HasConfigError を立てる。</summary>
    Public Shared DecryptFlag As Boolean = True

    ''' <summary>
    ''' The salt is fixed, so the same key text gives the same key in every run. Values saved in one
    ''' session can therefore be decrypted in the next.
    ''' </summary>
    Private Shared ReadOnly KeySalt() As Byte = Encoding.ASCII.GetBytes("Fonline.ConfigKey")

    '----------------------------------------------------
    '   text からキーを作る（key が Nothing なら作成する）
    '----------------------------------------------------
    Public Shared Sub InitKey(ByRef key As CryptoKey, ByVal text As String)

        ' The caller's CryptoKey object is reused when one is passed in, so every holder of that
        ' object sees the new key bytes. A new object is created only when key is Nothing.
        If key Is Nothing Then key = New CryptoKey
        ' A Nothing text is treated as an empty string. PBKDF2 with this salt and 1000 iterations
        ' turns the text into key material.
        Using derive As New Rfc2898DeriveBytes(If(text, ""), KeySalt, 1000)
            ' Sixteen bytes make a 128-bit AES key, which matches the 128Bit in the method names.
            key.KeyBytes = derive.GetBytes(16)
        End Using

    End Sub

    '----------------------------------------------------
    '   キーを決める。text を渡すと text から作り直す。
    '   省くと、key.KeyBytes に戻したキーをそのまま使う。
    '----------------------------------------------------
    Public Shared Sub SaveKey(ByRef key As CryptoKey, Optional ByVal text As String = "")

        ' When text is empty, the key is left exactly as it is; InitKey is called only for a
        ' non-empty text.
        If text <> "" Then InitKey(key, text)

    End Sub

    '----------------------------------------------------
    '   暗号化   戻り値  Base64 文字列
    '----------------------------------------------------
    Public Shared Function EncryptString128Bit(ByVal key As CryptoKey, ByVal text As String) As String

        ' Empty or Nothing input is returned as "" without encryption. DecryptString128Bit maps ""
        ' back to "", so blank settings round-trip as blank.
        If String.IsNullOrEmpty(text) Then Return ""

        Using cipher As Aes = Aes.Create()
            cipher.Key = key.KeyBytes
            ' A new random IV is made on every call, so encrypting the same text twice gives
            ' different Base64 output. The IV is stored in front of the data so that decryption
            ' can read it back.
            cipher.GenerateIV()
            Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
            Using encryptor As ICryptoTransform = cipher.CreateEncryptor()
                Dim body() As Byte = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                ' The output buffer is the IV followed by the cipher body. For example, 5 bytes of
                ' UTF-8 pad to one 16-byte block; with the 16-byte IV that makes 32 bytes, or 44
                ' Base64 characters.
                Dim data(cipher.IV.Length + body.Length - 1) As Byte
                Array.Copy(cipher.IV, data, cipher.IV.Length)
                Array.Copy(body, 0, data, cipher.IV.Length, body.Length)
                Return Convert.ToBase64String(data)
            End Using
        End Using

    End Function

    '----------------------------------------------------
    '   復号
    '   復号できない時  checkError = True なら HasConfigError を立て、
    '                   keepText = True なら text をそのまま、False なら "" を返す。
    '----------------------------------------------------
    Public Shared Function DecryptString128Bit(ByVal key As CryptoKey, ByVal text As String, Optional ByVal checkError As Boolean = False, Optional ByVal keepText As Boolean = True) As String

        If String.IsNullOrEmpty(text) Then Return ""

        Try
            Dim data() As Byte = Convert.FromBase64String(text.Trim)
            Using cipher As Aes = Aes.Create()
                ' AES BlockSize is 128 bits, so this is a 16-byte buffer, the same length that
                ' EncryptString128Bit writes in front.
                Dim iv(cipher.BlockSize \ 8 - 1) As Byte
                ' There must be at least one byte of cipher data after the IV. Anything shorter is
                ' sent to the failure path below.
                If data.Length <= iv.Length Then Throw New CryptographicException()
                Array.Copy(data, iv, iv.Length)
                cipher.Key = key.KeyBytes
                cipher.IV = iv
                Using decryptor As ICryptoTransform = cipher.CreateDecryptor()
                    Dim plain() As Byte = decryptor.TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
                    ' The encoder is set to throw on invalid bytes. Output that is not valid UTF-8
                    ' then counts as a failed decryption instead of being returned with
                    ' replacement characters.
                    Return New UTF8Encoding(False, True).GetString(plain)
                End Using
            End Using
        Catch ex As Exception
            ' Every failure ends here: bad Base64, data that is too short, a padding error or
            ' invalid UTF-8.
            If checkError Then HasConfigError = True
            If keepText Then Return text
            Return ""
        End Try

    End Function

End Class
