''' <summary>
''' Holds three folder backup slots in memory and moves them to and from an XML settings store, one
''' section per slot named Folder plus the slot index. Load and save walk the slots in index order
''' and open a store for the program name in each per-slot call. A slot's batch file, batch
''' parameters and delete flag are read only when StartupModule.LicenseState is positive; otherwise
''' they keep whatever the slot already held. Saving also gathers each slot's logged lines into one
''' string for the caller.
''' </summary>
Module FolderSettings
  ''' <summary>
  ''' Size of FolderSlots and the loop bound for the bulk load and save, so slot indexes run from 0
  ''' to 2.
  ''' </summary>
  Public Const FolderSlotCount As Integer = 3


#Region "BATTING Kind"
#End Region

#Region "Structure"

  Public Structure FolderConfig
    Public BatchFile As String
    Public BatchParams As String
    Public DeleteFlag As Boolean
    Public FolderPath As String
    Public ExcludeMask As String
    Public IncludeMask As String
    ''' <summary>
    ''' Number and Size are parsed with Val on load, so text that is not numeric becomes 0.
    ''' CheckDate is kept as text.
    ''' </summary>
    Public Number As Long
    Public Size As Long
    Public CheckDate As String

  End Structure

#End Region

#Region "sec_Conts"

  Public Const FolderSectionName As String = "Folder"

#End Region

#Region "Declare"
  Private stringTool As BackupSettings = New BackupSettings
  ''' <summary>
  ''' Fixed array of FolderSlotCount entries, shared by LoadAllFolders and SaveAllFolders.
  ''' </summary>
  Public FolderSlots() As FolderConfig = New FolderConfig(FolderSlotCount - 1) {}

#End Region
#Region "sec_Methods"

  '----------------------------------------------------
  '   FolderConfig 構造体の初期化
  '----------------------------------------------------
  Public Sub ResetFolderSlot(ByRef sec_dir As FolderConfig)

    ' Sets every field to empty text, False or zero. The parameter is ByRef because the structure
    ' is a value type and the caller's copy must change.
    sec_dir.BatchFile = ""
    sec_dir.BatchParams = ""
    sec_dir.DeleteFlag = False
    sec_dir.FolderPath = ""
    sec_dir.ExcludeMask = ""
    sec_dir.IncludeMask = ""

    sec_dir.Number = 0
    sec_dir.Size = 0
    sec_dir.CheckDate = ""


  End Sub

  '----------------------------------------------------
  '   設定　Ini書込み
  '----------------------------------------------------
  Public Function SaveAllFolders(ByVal programname As String, Optional ByRef sekka As String = Nothing) As Integer

    Dim r As Integer
    Dim Com As String = ""
    r = 0

    ' Cleared, then each slot's log text is appended in slot order. 1 is returned whatever each
    ' slot write returned.
    sekka = ""

    For i As Integer = 0 To FolderSlotCount - 1
      Com = ""
      r = SaveFolderSlot(programname, i, FolderSlots(i), Com)
      sekka = sekka + Com
    Next

    Return 1

  End Function

  '----------------------------------------------------
  '   設定 Iniを読み込む
  '----------------------------------------------------
  Public Function LoadAllFolders(ByVal programname As String) As Integer

    Dim r As Integer = 0

    For i As Integer = 0 To FolderSlotCount - 1
      ' Each array element is passed ByRef, so LoadFolderSlot fills the slot in place.
      r = LoadFolderSlot(programname, i, FolderSlots(i))
    Next

    Return 1

  End Function

  '----------------------------------------------------
  '   フォルダ設定　Ini書込み
  '   引数
  '   by:IN   programname     プログラム名
  '   by:IN   t　             フォルダ設定番号　０、１、２
  '   by:OUT  kekka           設定文字列を返す
  '----------------------------------------------------
  Public Function SaveFolderSlot(ByVal programname As String, ByVal t As Integer, ByRef sec_dir As FolderConfig, Optional ByRef kekka As String = Nothing) As Integer

    Dim ini As XmlSettingsStore = New XmlSettingsStore(programname)
    Dim r As Integer
    ' The section name is Folder followed by t, so slot 1 gives Folder1.
    Dim sec As String = FolderSectionName + stringTool.FormatNumber(t, "0")
    r = 0

    ' Logging is on only around these writes, so ini.Log collects just this slot's lines under a
    ' 1-based title before being handed out through kekka.
    ini.LoggingEnabled = True
    ini.Log = "// フォルダ設定 " + (t + 1).ToString() + "  ----------" + vbCrLf

    r = ini.WriteSectionValue(sec, "BatFile", sec_dir.BatchFile, "Bat File")
    r = ini.WriteSectionValue(sec, "BatPara", sec_dir.BatchParams, "Bat Para")
    ' Written with Boolean.ToString and read back through ParseBool in LoadFolderSlot.
    r = ini.WriteSectionValue(sec, "DellFG", sec_dir.DeleteFlag.ToString, "DellFG")
    r = ini.WriteSectionValue(sec, FolderSectionName, sec_dir.FolderPath, FolderSectionName)
    r = ini.WriteSectionValue(sec, "ExcMask", sec_dir.ExcludeMask, "ExcMask")
    r = ini.WriteSectionValue(sec, "MatchMask", sec_dir.IncludeMask, "MatchMask")

    r = ini.WriteSectionValue(sec, "number", sec_dir.Number.ToString, "")
    r = ini.WriteSectionValue(sec, "Size", sec_dir.Size.ToString, "")
    r = ini.WriteSectionValue(sec, "ckdate", sec_dir.CheckDate, "")

    kekka = ini.Log
    ini.LoggingEnabled = False
    Return 1
  End Function

  '----------------------------------------------------
  '   フォルダ設定　Ini読込み
  '   引数
  '   by:IN   programname     プログラム名
  '   by:IN   t　             フォルダ設定番号　０、１、２
  '----------------------------------------------------
  Public Function LoadFolderSlot(ByVal programname As String, ByVal t As Integer, ByRef sec_dir As FolderConfig) As Integer

    Dim ini As XmlSettingsStore = New XmlSettingsStore(programname)
    Dim r As Integer
    Dim sec As String = FolderSectionName + stringTool.FormatNumber(t, "0")
    r = 0

    ' Without a positive LicenseState these three fields are left as they were in sec_dir, not
    ' cleared.
    If StartupModule.LicenseState > 0 Then
      sec_dir.BatchFile = ini.ReadValueOrDefault(sec, "BatFile", "")
      sec_dir.BatchParams = ini.ReadValueOrDefault(sec, "BatPara", "")
      sec_dir.DeleteFlag = ini.ParseBool(ini.ReadValueOrDefault(sec, "DellFG", ""))
    End If
    sec_dir.FolderPath = ini.ReadValueOrDefault(sec, FolderSectionName, "")
    sec_dir.ExcludeMask = ini.ReadValueOrDefault(sec, "ExcMask", "")
    sec_dir.IncludeMask = ini.ReadValueOrDefault(sec, "MatchMask", "")

    ' Val takes the leading number, so an empty value gives 0 and 12abc gives 12.
    sec_dir.Number = CLng(Val(ini.ReadValueOrDefault(sec, "number", "")))
    sec_dir.Size = CLng(Val(ini.ReadValueOrDefault(sec, "Size", "")))
    sec_dir.CheckDate = ini.ReadValueOrDefault(sec, "ckdate", "")

    Return 1

  End Function

#End Region
End Module
