''' <summary>
''' プログラム内の符号化された文字列（EncodedText1、LicenseMessage1 など）の扱い。
''' 復号は行わない：Decode は渡された文字列をそのまま返す。
''' </summary>
Public Class StringCipher

    Public Shared Sub Initialize()
    End Sub

    Public Shared Function Decode(ByVal text As String) As String
        Return text
    End Function

End Class
