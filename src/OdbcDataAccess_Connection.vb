' Opens an ODBC connection from a normalized connection string. It returns 1 with conn open, or
' FailureCode with conn set to Nothing after disposing any half-built object.
Imports System.Data.Odbc

Partial Public Class OdbcDataAccess
    '-- DB接続関連
    Protected Function OpenConnection(ByRef conn As OdbcConnection, ByVal connPath As String, Optional ByRef errText As String = Nothing) As Integer
        connPath = SqlHelper.NormalizeConnectionString(connPath)
        If errText IsNot Nothing Then errText = ""
        conn = Nothing
        Try
            conn = New OdbcConnection(connPath)
            conn.ConnectionString = connPath
            conn.Open()
            Return 1
        Catch ex As Exception
            If conn IsNot Nothing Then
                conn.Dispose()
                conn = Nothing
            End If
            ' When the caller passes any non-Nothing errText, the message goes back in it instead
            ' of a dialog. The connection string is masked before it is shown.
            If errText IsNot Nothing Then
                errText = "DBのオープンに失敗しました。on ClsODBC_dav013.DBOpen" & vbCrLf & SqlHelper.MaskConnectionString(connPath) & vbCrLf & ex.Message
            Else
                MsgBox("DBのオープンに失敗しました。on ClsODBC_dav013.DBOpen" & vbCrLf & SqlHelper.MaskConnectionString(connPath) & vbCrLf & ex.Message)
            End If
            Return FailureCode
        End Try
    End Function

End Class
