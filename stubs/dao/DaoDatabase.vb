Imports System.Data.Odbc

' Stand-in for DAO's Database object (an open Access/Jet database), used by AccessDbCompactor.
' Here it is an open SQLite file; Version is the SQLite version that reads it.
Public Class DaoDatabase

    Private ReadOnly _connection As OdbcConnection

    Friend Sub New(ByVal connection As OdbcConnection)
        _connection = connection
    End Sub

    Public ReadOnly Property Version As String
        Get
            Using command As New OdbcCommand("select sqlite_version()", _connection)
                Return CStr(command.ExecuteScalar())
            End Using
        End Get
    End Property

    Public Sub Close()
        _connection.Close()
        _connection.Dispose()
    End Sub

End Class
