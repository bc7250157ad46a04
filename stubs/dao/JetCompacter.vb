Imports System.Data.Common

' Stand-in for JRO's JetEngine (Jet Replication Objects, CompactDatabase on two Jet OLE DB
' connection strings), used by JetDbCompactor. Here the databases are SQLite files: the file
' named by the source string's Data Source is compacted into the target's with VACUUM INTO.
Public Class JetCompacter

    Public Sub CompactDatabase(ByVal source As String, ByVal destination As String)
        DaoEngine.CompactFile(DataSourceOf(source), DataSourceOf(destination))
    End Sub

    Friend Shared Function DataSourceOf(ByVal connectionString As String) As String
        Dim builder As New DbConnectionStringBuilder
        builder.ConnectionString = connectionString
        Return CStr(builder("Data Source"))
    End Function

End Class
