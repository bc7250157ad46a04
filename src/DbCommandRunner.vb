Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' ODBC の接続文字列作成、接続・切断、SQL 実行。
''' 接続文字列は、DbSetup が登録するデータソースと .mdb ファイルを指定する。
''' </summary>
Public Class DbCommandRunner

    '-------------------------------------------------------------------
    ' 接続文字列の作成
    '   例） "DSN=FonlineDB;Database=/home/user/work/Fonline.mdb;NoCreat=1;"
    '   パスワードがあれば "PWD=xxx;" を付ける。
    '-------------------------------------------------------------------
    Public Function BuildConnectionString(ByVal mdbPath As String, Optional ByVal password As String = "") As String
        Dim text As String
        ' ファイルの無い時は、作らずにオープンエラーとする（.mdb と同じ）
        text = "DSN=" & DbSetup.DataSourceName & ";Database=" & Trim(mdbPath).Replace("\"c, Path.DirectorySeparatorChar) & ";NoCreat=1;"
        ' The password is trimmed. A blank password adds no PWD entry at all.
        If Trim(password) <> "" Then
            text = text & "PWD=" & Trim(password) & ";"
        End If
        Return text
    End Function

    '-------------------------------------------------------------------
    ' DB Open
    '   戻り値： 1 = 正常、負の値 = エラー
    '   errMsg が Nothing の時は、エラーを画面に表示する。
    '-------------------------------------------------------------------
    Public Function OpenConnection(ByRef conn As OdbcConnection, ByVal connectionText As String, Optional ByRef errMsg As String = Nothing) As Integer
        ' When the caller passes errMsg, it wants the text instead of a message box. It is cleared
        ' first so that an old message does not survive a successful call.
        If errMsg IsNot Nothing Then errMsg = ""
        Try
            ' conn is ByRef. On success the caller owns the open connection and is expected to
            ' release it with CloseConnection.
            conn = New OdbcConnection(connectionText)
            conn.Open()
            Return 1
        Catch ex As Exception
            ' The connection that failed to open is disposed. Callers must judge success by the
            ' return value, not by whether conn is Nothing.
            If conn IsNot Nothing Then conn.Dispose()
            ShowError("DBのオープンに失敗しました。 on DbCommandRunner.OpenConnection" & vbCrLf & ex.Message, errMsg)
            Return -1
        End Try
    End Function

    '-------------------------------------------------------------------
    ' DB Close
    '   戻り値： 1 = 正常、0 = 接続なし、負の値 = エラー
    '-------------------------------------------------------------------
    Public Function CloseConnection(ByVal conn As OdbcConnection, Optional ByRef errMsg As String = Nothing) As Integer
        If errMsg IsNot Nothing Then errMsg = ""
        ' A Nothing connection returns 0 without error, so callers can close without checking
        ' first.
        If conn Is Nothing Then Return 0
        Try
            ' Close runs only when the connection is not already closed. Dispose runs in either
            ' case.
            If conn.State <> ConnectionState.Closed Then conn.Close()
            conn.Dispose()
            Return 1
        Catch ex As Exception
            ShowError("DBのクローズに失敗しました。 on DbCommandRunner.CloseConnection" & vbCrLf & ex.Message, errMsg)
            Return -1
        End Try
    End Function

    '-------------------------------------------------------------------
    ' SQL 実行（更新系）
    '   戻り値： 処理件数、負の値 = エラー
    '-------------------------------------------------------------------
    Public Function ExecuteSql(ByVal conn As OdbcConnection, ByVal sql As String, Optional ByRef errMsg As String = Nothing) As Integer
        If errMsg IsNot Nothing Then errMsg = ""
        Try
            Using command As New OdbcCommand(sql, conn)
                ' On success the value from ExecuteNonQuery is returned as the processed count.
                Return command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The SQL text is put in the message between the heading and the exception text, so
            ' the failing statement can be seen.
            ShowError("SQLの実行に失敗しました。 on DbCommandRunner.ExecuteSql" & vbCrLf & sql & vbCrLf & ex.Message, errMsg)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' This choice is why errMsg defaults to Nothing: a Nothing errMsg shows a message box, and any
    ''' other value, even "", receives the text instead.
    ''' </summary>
    Private Sub ShowError(ByVal text As String, ByRef errMsg As String)
        If errMsg IsNot Nothing Then
            errMsg = text
        Else
            MessageBox.Show(text, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Class
