Imports System.IO

' Stand-in for ADOX's Catalog.Create (creates an empty Access/Jet database from a Jet OLE DB
' connection string), used by JetDbCompactor. Here it creates an empty SQLite file (a file of
' length 0 is an empty SQLite database) at the string's Data Source; an existing file is an error.
Public Class JetCreator

    Public Sub Create(ByVal connectionString As String)
        Dim fileName As String = JetCompacter.DataSourceOf(connectionString)
        If File.Exists(fileName) Then Throw New IOException("Database already exists: " & fileName)
        File.Create(fileName).Dispose()
    End Sub

End Class
