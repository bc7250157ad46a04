' PLACEHOLDERS (build skeleton): each owner replaces its member by the real one and deletes it here.
Partial Friend Module AccessBackup
    Public Function BackupDatabase(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function UploadDatabaseFile(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function etf(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function UploadAccessFile(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Friend Module SqlServerBackup
    Public Function UploadSqlBackups(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Module RemoteFileOps
    Public Function w_FileDelete(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Module FolderHelpers
    Public Function SendCriticalData(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Module OnlineDbUploader
    Public Function DownloadManagementDb(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function eqr(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Module StorageSync
    Public Function BuildFileListing(ParamArray a() As Object) As String
        Throw New NotImplementedException()
    End Function
End Module
Partial Module SettingsReport
    Public Sub ShowReport()
        Throw New NotImplementedException()
    End Sub
End Module
Partial Public Module WebSettingsHelper
    Public Function TestConnection(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function TestLogin(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Module
Partial Module FileTransferModule
    Public Function OptimizeDatabase() As Boolean
        Throw New NotImplementedException()
    End Function
End Module
Partial Public Class FileSplitter
    Public Function DecryptFileNames(ParamArray a() As Object) As Integer
        Throw New NotImplementedException()
    End Function
End Class
