''' <summary>
''' 暗号化ファイルの書込み
''' eyd writes "FUE1" (4 bytes), salt (16), IV (16) and the AES-256-CBC (PKCS7) ciphertext of the
''' UTF-8 text. The key is PBKDF2 (Rfc2898DeriveBytes, HMAC-SHA1, 10000 rounds) of the password
''' and the salt, so the file decrypts back with the same password.
''' </summary>
Module FileUtil

    Private ReadOnly FileHeader() As Byte = System.Text.Encoding.ASCII.GetBytes("FUE1")
    Private Const SaltLength As Integer = 16
    Private Const KeyRounds As Integer = 10000

    '----------------------------------------------------
    '   テキストを暗号化してファイルに書く   戻り値  1=正常  -1=失敗
    '----------------------------------------------------
    Public Function eyd(ByVal filePath As String, ByVal body As String, ByVal password As String) As Integer

        Dim salt(SaltLength - 1) As Byte
        Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(If(body, ""))
        Dim cipher() As Byte

        Try
            Using random As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                random.GetBytes(salt)
            End Using

            Using derive As New System.Security.Cryptography.Rfc2898DeriveBytes(If(password, ""), salt, KeyRounds)
                Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                    aes.Key = derive.GetBytes(32)
                    aes.GenerateIV()
                    Using encryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
                        cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                    End Using

                    Using output As New IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write)
                        output.Write(FileHeader, 0, FileHeader.Length)
                        output.Write(salt, 0, salt.Length)
                        output.Write(aes.IV, 0, aes.IV.Length)
                        output.Write(cipher, 0, cipher.Length)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

End Module
