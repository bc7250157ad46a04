''' <summary>
''' 製造元のライセンス部品（LicenseCheck）の代替。
''' 本物は入手できないため、常に拒否する: 解除キーも試用期間もなく、どの確認も False を返す。
''' </summary>
Public Class LicenseCheck

    ''' <summary>起動時のライセンス確認。常に False（未登録）。</summary>
    Public Shared Function Verify(ByVal mode As Integer) As Boolean
        Return False
    End Function

    ''' <summary>ライセンスが有効か。常に False（未登録）。</summary>
    Public Shared Function IsValid() As Boolean
        Return False
    End Function

    ''' <summary>解除キーが有効か（IsValid と同じ確認）。</summary>
    Public Shared Function IsKeyValid() As Boolean
        Return IsValid()
    End Function

    ''' <summary>処理ごとのライセンス確認（IsValid と同じ確認）。</summary>
    Public Shared Function emp() As Boolean
        Return IsValid()
    End Function

End Class
