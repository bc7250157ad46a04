Imports System.Text

''' <summary>
''' ODBC データソースの登録。DbCommandRunner の接続文字列は、ここで登録したデータソースを使う。
''' </summary>
Public Class DbSetup

    ''' <summary>接続文字列が使うデータソース名（起動時に RegisterDataSource で登録する名前）</summary>
    Public Shared DataSourceName As String = "FonlineDB"

    ''' <summary>ODBC のドライバ名</summary>
    Public Const DriverName As String = "SQLite3"

    ''' <summary>
    ''' These are P/Invoke declarations into the unixODBC installer library. Ansi marshals the
    ''' strings as single-byte text.
    ''' </summary>
    Private Declare Ansi Function SQLGetPrivateProfileString Lib "libodbcinst.so.2" (ByVal section As String, ByVal entry As String, ByVal defaultValue As String, ByVal buffer As StringBuilder, ByVal size As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function SQLWriteDSNToIni Lib "libodbcinst.so.2" (ByVal dsn As String, ByVal driver As String) As Boolean
    Private Declare Ansi Function SQLWritePrivateProfileString Lib "libodbcinst.so.2" (ByVal section As String, ByVal entry As String, ByVal value As String, ByVal fileName As String) As Boolean

    '-------------------------------------------------------------------
    ' データソースの確認・登録
    '   登録済みなら、そのまま使う。無ければ、ユーザーデータソースとして登録する。
    '   戻り値： 1 = 登録済み、2 = 登録した、負の値 = エラー
    '-------------------------------------------------------------------
    Public Shared Function RegisterDataSource(ByVal name As String, ByVal database As String, ByVal description As String) As Integer
        Dim buffer As New StringBuilder(512)
        ' The shared name is set before any check. BuildConnectionString then uses this name even
        ' when registration fails or throws.
        DataSourceName = name
        Try
            ' Any Driver value for the name in odbc.ini counts as already registered. The method
            ' returns 1 and overwrites nothing.
            If SQLGetPrivateProfileString(name, "Driver", "", buffer, buffer.Capacity, "odbc.ini") > 0 Then
                Return 1
            End If
            ' The data source is created with the SQLite3 driver. If that call reports failure,
            ' the method returns -1.
            If Not SQLWriteDSNToIni(name, DriverName) Then
                Return -1
            End If
            ' Database and Description are written only when given. Their results are not checked,
            ' so the method still returns 2.
            If Trim(database) <> "" Then SQLWritePrivateProfileString(name, "Database", database, "odbc.ini")
            If Trim(description) <> "" Then SQLWritePrivateProfileString(name, "Description", description, "odbc.ini")
            Return 2
        Catch ex As Exception
            ' ODBC の設定ライブラリが無い時は、登録済みのデータソースをそのまま使う
            Return -1
        End Try
    End Function

End Class
