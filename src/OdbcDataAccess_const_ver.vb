' Holds the private version text for this data access class.
Partial Public Class OdbcDataAccess
    Private Const VersionText As String = "1.1.0.4, 2015/07/08 20:00"
End Class
