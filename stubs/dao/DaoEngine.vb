Imports System.Data.Odbc
Imports System.IO

' Stand-in for DAO's DBEngine (the Access/Jet database engine object), used by AccessDbCompactor.
' Here the databases are SQLite files reached through the program's ODBC data source:
' CompactDatabase writes a compacted copy with VACUUM INTO, OpenDatabase opens the file.
Public Class DaoEngine

    ' Compacts src into dst, which must not exist yet (as with DAO). The locale, format and
    ' password arguments have no meaning for a SQLite file.
    Public Sub CompactDatabase(ByVal src As String, ByVal dst As String, Optional ByVal locale As String = "", Optional ByVal options As DbFormatOption = DbFormatOption.dbVersion40, Optional ByVal password As String = "")
        CompactFile(src, dst)
    End Sub

    Public Function OpenDatabase(ByVal name As String, Optional ByVal exclusive As Boolean = False, Optional ByVal readOnlyMode As Boolean = False, Optional ByVal connect As String = "") As DaoDatabase
        Dim conn As New OdbcConnection(New DbCommandRunner().BuildConnectionString(name, ""))
        conn.Open()
        Return New DaoDatabase(conn)
    End Function

    Friend Shared Sub CompactFile(ByVal src As String, ByVal dst As String)
        dst = dst.Replace("\"c, Path.DirectorySeparatorChar)
        If File.Exists(dst) Then Throw New IOException("File already exists: " & dst)
        Using conn As New OdbcConnection(New DbCommandRunner().BuildConnectionString(src, ""))
            conn.Open()
            Using command As New OdbcCommand("VACUUM INTO ?", conn)
                command.Parameters.AddWithValue("@dst", dst)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
