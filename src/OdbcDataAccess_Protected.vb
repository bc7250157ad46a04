' Reads and stores a per-application setting through StartupModule.Sync, under section
' DbioSectionName, the assembly name and key MacAddressKey. Reading yields "0" when nothing is
' stored, and writing returns SaveSetting's result.
Partial Public Class OdbcDataAccess
    Protected Const DbioSectionName As String = "DBIO_ODBC"
    Protected Const MacAddressKey As String = "MaxMacAddress"
#Region "_MAC アドレスの取得"
    Protected Function ReadMacAddressLimit() As String
        Return CStr(StartupModule.Sync.GetSetting(DbioSectionName, My.Application.Info.AssemblyName, MacAddressKey, "0"))
    End Function
#End Region
#Region "_サイズ最大"
    Protected Function WriteMacAddressLimit(ByVal limitValue As String) As Integer
        Dim rtn As Integer = 0
        rtn = StartupModule.Sync.SaveSetting(DbioSectionName, My.Application.Info.AssemblyName, MacAddressKey, limitValue)
        Return rtn
    End Function
#End Region
End Class
