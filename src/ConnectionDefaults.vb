''' <summary>
''' Module-level default user name and password strings, readable program-wide.
''' </summary>
Module ConnectionDefaults
    Public DefaultUser As String = "appuser"
    Public DefaultPassword As String = "YOUR_DB_PASSWORD"
End Module
