''' <summary>
''' 設定の暗号キーを切り替える
''' </summary>
Module CryptoHelper

    '----------------------------------------------------
    '   key を seed から作り直す。seed を省くと、起動時と同じキー（StartupModule.Main の
    '   InitKey と同じ元）に戻す。
    '----------------------------------------------------
    Public Sub SetKey(ByRef key As ConfigSerializer.CryptoKey, Optional ByVal seed As String = "")

        If seed Is Nothing OrElse seed = "" Then
            seed = StartupModule.MachineName + ConnectionDefaults.DefaultPassword
        End If
        ConfigSerializer.InitKey(key, seed)

    End Sub

End Module
