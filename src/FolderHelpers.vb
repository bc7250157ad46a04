''' <summary>
''' Holds two helper instances and no members.
''' </summary>
Module FolderHelpers

    Dim m_cmnFunc As New BackupSettings
    Dim m_clsEncode As New PathBuilder

End Module
