' Cuts text to a column length before it reaches SQL. Below LengthLimit, text is trimmed by bytes
' when UseEscapedText is set, otherwise by characters; at or above the limit it stays whole.
' FormatText also escapes quotes, and LimitText turns Nothing into "".
Partial Public Class OdbcDataAccess

    Protected Function FormatText(ByVal data As String, ByVal lng As Integer) As String
        If lng < LengthLimit Then
            If UseEscapedText Then
                Return SqlHelper.EscapeQuotes(SqlHelper.TrimByBytes(data, lng, Nothing), EscapeOutput)
            End If
            Return SqlHelper.EscapeQuotes(SqlHelper.TrimToLength(data, lng), EscapeOutput)
        End If
        Return SqlHelper.EscapeQuotes(data, EscapeOutput)
    End Function

    Private Function LimitText(ByVal data As String, ByVal lng As Integer) As String
        If data Is Nothing Then Return ""
        If lng < LengthLimit Then
            If UseEscapedText Then
                Return SqlHelper.TrimByBytes(data, lng, Nothing)
            End If
            Return SqlHelper.TrimToLength(data, lng)
        End If
        Return data
    End Function
End Class
