''' <summary>
''' パス暗号の暗号化・復号化（AES-256-CBC）
''' ewj(text, key) gives Base64 of IV(16) + ciphertext of the UTF-8 text. The IV is the first 16
''' bytes of HMAC-SHA256 over the text, so one name under one key always gives the same segment
''' (the server path of a file is rebuilt from its name), and ewk checks it on the way back: a
''' wrong key raises an error instead of giving other text.
''' </summary>
Module CipherCore

    Private Const IvLength As Integer = 16

    '----------------------------------------------------
    '   暗号化   戻り値  Base64
    '----------------------------------------------------
    Public Function ewj(ByVal plainText As String, ByVal key() As Byte) As String

        Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(plainText)
        Dim iv() As Byte = MakeIv(key, plain)
        Dim cipher() As Byte
        Dim result() As Byte

        Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            aes.Key = DeriveKey(key, "E")
            aes.IV = iv
            Using encryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
                cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
            End Using
        End Using

        ReDim result(IvLength + cipher.Length - 1)
        Array.Copy(iv, 0, result, 0, IvLength)
        Array.Copy(cipher, 0, result, IvLength, cipher.Length)
        Return Convert.ToBase64String(result)

    End Function

    '----------------------------------------------------
    '   復号化   encoded は ewj の Base64
    '----------------------------------------------------
    Public Function ewk(ByVal encoded As String, ByVal key() As Byte) As String

        Dim data() As Byte = Convert.FromBase64String(encoded)
        Dim iv(IvLength - 1) As Byte
        Dim plain() As Byte
        Dim check() As Byte
        Dim i As Integer

        If data.Length < IvLength * 2 Then
            Throw New System.Security.Cryptography.CryptographicException("暗号データが短すぎます。")
        End If
        Array.Copy(data, 0, iv, 0, IvLength)

        Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            aes.Key = DeriveKey(key, "E")
            aes.IV = iv
            Using decryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor()
                plain = decryptor.TransformFinalBlock(data, IvLength, data.Length - IvLength)
            End Using
        End Using

        check = MakeIv(key, plain)
        For i = 0 To IvLength - 1
            If check(i) <> iv(i) Then
                Throw New System.Security.Cryptography.CryptographicException("暗号キーが違います。")
            End If
        Next
        Return System.Text.Encoding.UTF8.GetString(plain)

    End Function

    Private Function MakeIv(ByVal key() As Byte, ByVal plain() As Byte) As Byte()

        Dim iv(IvLength - 1) As Byte

        Using mac As New System.Security.Cryptography.HMACSHA256(DeriveKey(key, "M"))
            Array.Copy(mac.ComputeHash(plain), iv, IvLength)
        End Using
        Return iv

    End Function

    ''' <summary>A 32-byte key per use ("E" encryption, "M" IV), from SHA-256 of use + key.</summary>
    Private Function DeriveKey(ByVal key() As Byte, ByVal use As String) As Byte()

        Dim material As New List(Of Byte)

        material.AddRange(System.Text.Encoding.ASCII.GetBytes(use))
        If key IsNot Nothing Then material.AddRange(key)
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(material.ToArray)
        End Using

    End Function

End Module
