''' <summary>
''' フォルダ設定の古いファイルの整理
''' </summary>
Module CleanupHelper

    ''' <summary>
    ''' One FileCollector is shared by every call and splits and matches the masks for each slot.
    ''' </summary>
    Private fileTool As New FileCollector

    '----------------------------------------------------
    '   削除フラグ (DellFG) の付いたフォルダ設定毎に、対象マスクに合うファイルを
    '   新しい順に Number 件（世代数）残し、それより古いものを削除する。
    '   戻り値  削除件数
    '----------------------------------------------------
    Public Function CleanupOldFiles() As Integer

        Dim count As Integer = 0
        Dim slot As Integer
        Dim index As Integer
        Dim folder As String
        Dim excludeMasks() As String
        Dim includeMasks() As String
        Dim files As New List(Of IO.FileInfo)

        For slot = 0 To FolderSettings.FolderSlots.Length - 1
            folder = FolderSettings.FolderSlots(slot).FolderPath
            ' A slot is skipped unless DeleteFlag is set, Number is above 0 and the folder is
            ' non-blank and exists, so Number 0 never clears a folder.
            If FolderSettings.FolderSlots(slot).DeleteFlag AndAlso FolderSettings.FolderSlots(slot).Number > 0 _
               AndAlso folder IsNot Nothing AndAlso folder.Trim <> "" AndAlso IO.Directory.Exists(folder.Trim) Then

                excludeMasks = fileTool.SplitPatterns(FolderSettings.FolderSlots(slot).ExcludeMask, True)
                includeMasks = fileTool.SplitPatterns(FolderSettings.FolderSlots(slot).IncludeMask, True)

                ' The list is reused across slots, so it must be cleared first.
                files.Clear()
                ' Only files directly in the folder are listed; subfolders are not searched.
                For Each fileInfo As IO.FileInfo In New IO.DirectoryInfo(folder.Trim).GetFiles()
                    If fileTool.MatchesPatterns(fileInfo.Name, excludeMasks, includeMasks, True) Then
                        files.Add(fileInfo)
                    End If
                Next

                ' Newest first; everything after the kept generations goes.
                files.Sort(Function(x As IO.FileInfo, y As IO.FileInfo) y.LastWriteTime.CompareTo(x.LastWriteTime))
                ' Indexes below Number are the kept generations: with Number 3 and 5 matching
                ' files, indexes 3 and 4 are deleted; with 3 files or fewer, the loop does not
                ' run.
                For index = CInt(FolderSettings.FolderSlots(slot).Number) To files.Count - 1
                    ' A file that cannot be deleted is skipped and not counted, and the loop
                    ' continues.
                    Try
                        files(index).Delete()
                        count += 1
                    Catch ex As Exception
                    End Try
                Next
            End If
        Next
        ' Total across all slots.
        Return count

    End Function

End Module
