Imports System.IO

''' <summary>
''' The main window's browse, restore and delete jobs (its grid, context menus and their dialogs)
''' against the WebDAV host and the ODBC stand-in. The window is built as the program builds it and
''' brought to the state its Load leaves before the licence check; data reach the server through
''' the program's own upload, so the index and the server agree.
''' Test files sit in the test's folder "Docs" and go by their Linux path ("/tmp/afs_.../Docs/Sub/A.bin"),
''' which the index keeps in its share form ("\\tmp\afs_...\docs\sub\a.bin").
''' </summary>
<TestFixture>
Public Class MainWindowBrowseTests
    Inherits ProgramFixture

    ''' <summary>
    ''' The window under test, opened by each test through OpenWindow; TearDown disposes it when a
    ''' test has opened one.
    ''' </summary>
    Private _window As MainForm
    ''' <summary>
    ''' Linux path of the test's Docs folder, set in SetUp; every file Upload writes lies beneath
    ''' it, and Remote builds server names from it.
    ''' </summary>
    Private _docs As String
    ''' <summary>The index's folder of _docs, "\\tmp\afs_...\docs\".</summary>
    Private _indexDocs As String

    <SetUp>
    Public Sub SetUp()
        ' Server 0 is the one that Upload (TestHost.Connect(0), Servers(0)) and the window both
        ' use.
        TestHost.UseDavServer(0, makeRoot:=True)
        _docs = Path.Combine(TestHost.TestFolder, "Docs")
        ' Example: "/tmp/afs_x/Docs" loses its leading "/", turns its slashes into backslashes and
        ' is lowered, giving "\\tmp\afs_x\docs\"; the trailing backslash lets a relative name be
        ' appended straight on.
        _indexDocs = "\\" & _docs.TrimStart("/"c).Replace("/", "\").ToLower & "\"
    End Sub

    <TearDown>
    Public Sub TearDown()
        If _window IsNot Nothing Then _window.Dispose()
    End Sub

    ''' <summary>Writes Docs/(name) and uploads it by its Linux path as a dropped file is uploaded; returns its path in the index.</summary>
    Private Function Upload(ByVal name As String, ByVal size As Integer, Optional ByVal seed As Integer = 1) As String
        Dim localPath As String = Path.Combine(_docs, name)
        Dim errors As Integer = 0
        Dim message As Object = ""
        Directory.CreateDirectory(Path.GetDirectoryName(localPath))
        File.WriteAllBytes(localPath, TestHost.Content(size, seed))
        ' Each seed moves the write time by that many minutes, so a second upload of the same name
        ' with a new seed differs in time as well as in content from the earlier one.
        File.SetLastWriteTime(localPath, DateTime.Now.AddMinutes(seed))
        TestHost.Connect(0)
        ' UploadFile must report 1 for the one file; on failure, the message it fills by reference
        ' becomes the assertion text.
        Assert.AreEqual(1, BackupModule.UploadFile(0, StartupModule.Ini.Settings.Servers(0).BasePath, localPath, "0001", 0, "", "lot", errors, message), CStr(message))
        ' Example: "Sub/Deep/B.bin" gives "\\tmp\afs_x\docs\sub\deep\b.bin", the form that the
        ' grid's column 7 and dav010.fullfname hold.
        Return _indexDocs & name.Replace("/", "\").ToLower
    End Function

    ''' <summary>Server path of an uploaded test file: archive mode 3 adds ".Fx", the one part "-s001", an older generation "_bN".</summary>
    Private Function Remote(ByVal name As String, Optional ByVal generation As Integer = 0) As String
        ' Example: Remote("Sub/A.bin", 1) gives
        ' "/<RemoteRoot>/bkup/^tmp/afs_x/docs/sub/a.bin.Fx-s001_b1"; generation 0 names the
        ' current copy, with no "_b" suffix.
        Return "/" & TestHost.RemoteRoot & "/bkup/^" & (_docs.TrimStart("/"c) & "/" & name).ToLower & ".Fx-s001" & If(generation > 0, "_b" & generation, "")
    End Function

    Private Sub OpenWindow(Optional ByVal folder As String = "")
        _window = TestHost.OpenMainWindow(folder)
    End Sub

    Private Function Run(ByVal name As String, ParamArray args() As Object) As Object
        Return TestHost.CallPrivate(_window, name, args)
    End Function

    Private Sub Click(ByVal handler As String)
        ' Handlers are run with no sender and empty event arguments, as a menu click would run
        ' them.
        Run(handler, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>The grid's rows as "name|mark|kind".</summary>
    Private Function Listed() As List(Of String)
        ' Column 1 holds the name, 2 the mark and 10 the kind; in these tests the up row "! ↑" has
        ' kind 1, folders 5 and files 6, and a logically deleted file shows the mark "*".
        Return _window._dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value) & "|" & CStr(r.Cells(2).Value) & "|" & CStr(r.Cells(10).Value)).ToList()
    End Function

    Private Function RowOf(ByVal name As String) As Integer
        ' The match is on "name|", so looking up "arch" never finds the "arch2" row, and "main"
        ' never finds "main_old".
        Dim row As Integer = Listed().FindIndex(Function(r) r.StartsWith(name & "|"))
        Assert.That(row, [Is].GreaterThanOrEqualTo(0), name & " not listed")
        Return row
    End Function

    Private Sub DoubleClick(ByVal name As String)
        Run("dgv_CellDoubleClick", _window._dgv, New DataGridViewCellEventArgs(1, RowOf(name)))
    End Sub

    ''' <summary>Right-clicks the row of <paramref name="name"/> (its context menu picks that row) and closes the menu.</summary>
    Private Sub RightClick(ByVal name As String)
        ' The cell click with the right button is what selects the row the menu handlers act on;
        ' all three menus are then closed, whichever one opened, so none stays open for the next
        ' step.
        Run("dgv_CellMouseClick", _window._dgv, New DataGridViewCellMouseEventArgs(1, RowOf(name), 1, 1, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0)))
        For Each menu In {_window.CMSRightButtons_File, _window.CMSRightButtons_Folder, _window.CMSRightButtons_親}
            menu.Close()
        Next
    End Sub

    Private Function Count(ByVal sql As String, ParamArray values() As Object) As Integer
        ' Counts rows of the main index database, with values bound in order to the "?"
        ' placeholders.
        Return TestHost.RowCount(AppGlobals.MainConnection, sql, values)
    End Function

    ' ---- browse the index ----

    ''' <summary>Goes down from the root to Docs by double-click, one folder of its index path at a time.</summary>
    Private Sub OpenDocsFromTheRoot()
        ' Example: "\\tmp\afs_x\docs\" is trimmed to "tmp\afs_x\docs" and split, so "tmp", then
        ' "afs_x", then "docs" are double-clicked in turn.
        For Each folder In _indexDocs.Trim("\"c).Split("\"c)
            DoubleClick(folder)
        Next
    End Sub

    <Test>
    Public Sub BrowseShowsFoldersAndFilesAndMovesThroughTheIndex()
        Upload("A.bin", 3000)
        Dim nested As String = Upload("Sub/Deep/B.bin", 5000, 2)
        OpenWindow()
        ' At the root the grid holds only the up row and the first folder of the Linux path.
        CollectionAssert.AreEqual({"! ↑||1", "tmp||5"}, Listed())
        OpenDocsFromTheRoot()
        CollectionAssert.AreEqual({"! ↑||1", "sub||5", "a.bin||6"}, Listed())
        Assert.AreEqual(3D, _window._dgv(3, RowOf("a.bin")).Value)

        DoubleClick("sub")
        CollectionAssert.AreEqual({"! ↑||1", "deep||5"}, Listed())
        DoubleClick("deep")
        CollectionAssert.AreEqual({"! ↑||1", "b.bin||6"}, Listed())
        Assert.AreEqual(nested, _window._dgv(7, RowOf("b.bin")).Value)
        ' The grid paints its icons.
        Using picture As New Bitmap(300, 200)
            ' Drawing to a bitmap makes the grid paint its cells, so any exception thrown while
            ' painting the icons fails the test.
            _window._dgv.DrawToBitmap(picture, New Rectangle(0, 0, 300, 200))
        End Using

        Click("TSM再表示2_Click")
        Assert.AreEqual(2, Listed().Count)
        Click("TSM上表示_Click")
        CollectionAssert.AreEqual({"! ↑||1", "deep||5"}, Listed())
        Click("BtnRootDisp_Click")
        CollectionAssert.AreEqual({"! ↑||1", "tmp||5"}, Listed())
        ' Changing the combo alone reloads the grid; this entry, like server entry 1 below, lists
        ' none of the uploaded folders.
        _window.CmbProjC.SelectedIndex = 1
        CollectionAssert.AreEqual({"! ↑||1"}, Listed())
        ' The project is set back first, so that only the server selection differs in the next
        ' check.
        _window.CmbProjC.SelectedIndex = 0
        _window.CmbWebServer.SelectedIndex = 1
        CollectionAssert.AreEqual({"! ↑||1"}, Listed())
    End Sub

    ' ---- restore ----

    <Test>
    Public Sub FileDownloadRestoresTheBytesToTheDownloadFolder()
        Upload("Sub/A.bin", 20000)
        ' The window opens directly at the sub folder, so no navigation is needed before the
        ' right-click.
        OpenWindow(_indexDocs & "sub\")
        RightClick("a.bin")
        Using answers As New DialogAnswerer(DialogResult.OK)
            Click("TSMFile_DownLoad_Click")
            ' A file download with OK answers shows no message box at all.
            CollectionAssert.IsEmpty(answers.Texts)
        End Using
        CollectionAssert.AreEqual(TestHost.Content(20000, 1), File.ReadAllBytes(AppGlobals.DownloadFolder & "a.bin"))
        ' The first shell request, when its lines are joined, must name the download folder
        ' without its trailing backslash.
        StringAssert.Contains(AppGlobals.DownloadFolder.TrimEnd("\"c), String.Join(vbLf, TestHost.ShellRequests(1)))
    End Sub

    <Test>
    Public Sub OlderGenerationIsListedAndRestored()
        Upload("A.bin", 8000, 1)
        Upload("A.bin", 9000, 2)
        ' After the second upload, the first copy survives on the server under its "_b1" name.
        Assert.That(TestHost.DavFiles("/" & TestHost.RemoteRoot), Has.Member(Remote("A.bin", 1)))
        OpenWindow(_indexDocs)
        RightClick("a.bin")
        ' On the first BackFileDownloadForm whose grid has rows and whose ExecuteButton is
        ' enabled, the answerer clicks Execute; all other boxes are answered Yes.
        Using New DialogAnswerer(DialogResult.Yes, TestHost.OnceOn(Of BackFileDownloadForm)(Sub(f) f.ExecuteButton.PerformClick(), Function(f) f.FileGrid.Rows.Count > 0 AndAlso f.ExecuteButton.Enabled))
            Click("TSMBackFileDownLoad_Click")
        End Using
        ' The bytes restored are those of seed 1, i.e. the older generation, not the current 9000
        ' bytes.
        CollectionAssert.AreEqual(TestHost.Content(8000, 1), File.ReadAllBytes(AppGlobals.DownloadFolder & "a.bin"))
    End Sub

    <Test>
    Public Sub FolderDownloadRestoresTheFolderWithItsLayout_NotItsSibling()
        Upload("Main/A.bin", 4000, 1)
        Upload("Main/Sub/B.bin", 6000, 2)
        ' "Main_old" begins with "main", so it checks that the folder download does not select by
        ' bare prefix.
        Upload("Main_old/C.bin", 500, 3)
        OpenWindow(_indexDocs)
        RightClick("main")
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMFolder_DownLoad_Click")
            StringAssert.Contains("エラー=0", answers.Texts.Last())
        End Using
        CollectionAssert.AreEqual(TestHost.Content(4000, 1), File.ReadAllBytes(AppGlobals.DownloadFolder & "main/a.bin"))
        CollectionAssert.AreEqual(TestHost.Content(6000, 2), File.ReadAllBytes(AppGlobals.DownloadFolder & "main/sub/b.bin"))
        ' Exactly two files are restored, so nothing from main_old was fetched.
        Assert.AreEqual(2, Directory.GetFiles(AppGlobals.DownloadFolder, "*", SearchOption.AllDirectories).Length)
    End Sub

    ' ---- delete ----

    <Test>
    Public Sub LogicalFileDeleteMarksTheIndexAndKeepsTheFileAsHistory()
        Dim indexed As String = Upload("A.bin", 3000)
        Upload("B.bin", 3000, 2)
        OpenWindow(_indexDocs)
        RightClick("a.bin")
        Using answers As New DialogAnswerer(DialogResult.Yes, TestHost.OnceOn(Of FileDeleteForm)(Sub(f) f.ExecuteButton.PerformClick()))
            Click("TSMFile_Delete_Click")
            Assert.That(answers.Texts, Has.Some.Contains("論理削除  完了"))
        End Using
        ' A logical delete keeps the index row and marks it with enabled '0' and wkfg 2.
        Assert.AreEqual(1, Count("select count(*) from dav010 where fullfname = ? and enabled = '0' and wkfg = 2", indexed))
        ' The current copy of A is renamed to its "_b1" history name instead of being removed; B
        ' keeps its current name.
        CollectionAssert.AreEquivalent({Remote("A.bin", 1), Remote("B.bin")}, TestHost.DavFiles("/" & TestHost.RemoteRoot))
        ' Deleted entries are hidden from the listing until Chk削除も表示 is checked and the grid is
        ' refreshed.
        CollectionAssert.AreEqual({"! ↑||1", "b.bin||6"}, Listed())
        _window.Chk削除も表示.Checked = True
        Click("TSM再表示2_Click")
        Assert.That(Listed(), Has.Member("a.bin|*|6"))
    End Sub

    <Test>
    Public Sub LogicalFolderDeleteMarksEveryFileAndKeepsThemAsHistory()
        Upload("Sub/A.bin", 3000)
        Upload("Sub/B.bin", 3000, 2)
        OpenWindow(_indexDocs)
        RightClick("sub")
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMFolder_Delete_Click")
        End Using
        ' Both files in the folder are marked, the same way a single logical delete marks one.
        Assert.AreEqual(2, Count("select count(*) from dav010 where enabled = '0' and wkfg = 2"))
        CollectionAssert.AreEquivalent({Remote("Sub/A.bin", 1), Remote("Sub/B.bin", 1)}, TestHost.DavFiles("/" & TestHost.RemoteRoot))
    End Sub

    <Test>
    Public Sub PhysicalFileDeleteRemovesAllGenerationsAndTheIndexRow()
        Dim indexed As String = Upload("A.bin", 3000, 1)
        Upload("A.bin", 3000, 2)
        Upload("B.bin", 3000, 3)
        OpenWindow(_indexDocs)
        RightClick("a.bin")
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMファイル物理削除_Click")
            Assert.That(answers.Texts, Has.Some.Contains("物理削除  完了"))
        End Using
        Assert.AreEqual(0, Count("select count(*) from dav010 where fullfname = ?", indexed))
        ' A physical delete removes both of A's generations from the server, leaving only B.
        CollectionAssert.AreEqual({Remote("B.bin")}, TestHost.DavFiles("/" & TestHost.RemoteRoot))
        CollectionAssert.AreEqual({"! ↑||1", "b.bin||6"}, Listed())
    End Sub

    <Test>
    Public Sub PhysicalFolderDeleteRemovesTheServerFolderAndItsIndexRows_NotItsSibling()
        Upload("Arch/A.bin", 3000)
        Upload("Arch/Sub/B.bin", 3000, 2)
        ' Arch2 shares the prefix "arch", so it must survive the folder delete with its server
        ' file and index row.
        Dim sibling As String = Upload("Arch2/C.bin", 3000, 3)
        OpenWindow(_indexDocs)
        RightClick("arch")
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSpM物理削除_フォルダ_Click")
        End Using
        CollectionAssert.AreEqual({Remote("Arch2/C.bin")}, TestHost.DavFiles("/" & TestHost.RemoteRoot))
        Assert.AreEqual(1, Count("select count(*) from dav010 where fullfname = ?", sibling))
        ' The backslash before "%" keeps arch2's folder rows out of the LIKE match.
        Assert.AreEqual(0, Count("select count(*) from dav013 where folder like ?", _indexDocs & "arch\%"))
        CollectionAssert.AreEqual({"! ↑||1", "arch2||5"}, Listed())
    End Sub

    ' ---- the server side ----

    <Test>
    Public Sub FolderSizeSumsCurrentFilesAndHistoryApart()
        Upload("Sub/A.bin", 30000, 1)
        Upload("Sub/A.bin", 50000, 2)
        Upload("Sub/B.bin", 70000, 3)
        ' The expected sums are measured from the copies stored on the server rather than from the
        ' written sizes.
        Dim current As Long = TestHost.DavGet(Remote("Sub/A.bin")).Length + TestHost.DavGet(Remote("Sub/B.bin")).Length
        Dim history As Long = TestHost.DavGet(Remote("Sub/A.bin", 1)).Length
        OpenWindow(_indexDocs)
        RightClick("sub")
        Using answers As New DialogAnswerer(DialogResult.OK)
            Click("TSpMフォルダサイズ調査_Click")
            ' CInt rounds the quotient; e.g. if the stored copies kept their written sizes, 120000
            ' / 1024 = 117.19 gives "117". Single requires that exactly one box was shown.
            StringAssert.Contains("ファイルサイズ= " & CInt(current / 1024) & " Kb", answers.Texts.Single())
            StringAssert.Contains("削除＆過去履歴= " & CInt(history / 1024) & " Kb", answers.Texts.Single())
        End Using
    End Sub

    <Test>
    Public Sub FolderCheckListsTheServerFolder()
        Upload("A.bin", 3000)
        OpenWindow(_indexDocs)
        Dim shown As String = Nothing
        ' The answerer copies the text a ListLookupForm was given and closes it, so Click returns.
        Using answers As New DialogAnswerer(DialogResult.OK, Sub(f)
                                                                 If TypeOf f Is ListLookupForm Then shown = CType(f, ListLookupForm).QueryText : f.Close()
                                                             End Sub)
            Click("TSMフォルダ確認_Click")
        End Using
        StringAssert.Contains("a.bin.Fx", shown)
    End Sub

    <Test>
    Public Sub FileListImportRebuildsTheIndexFromTheServer()
        Dim indexed As String = Upload("Sub/A.bin", 3000)
        ' An index that no longer agrees with the server.
        Call New DbCommandRunner().ExecuteSql(AppGlobals.MainConnection, "update dav010 set fullfname = 'x:\stale.bin', enabled = '0'", Nothing)
        OpenWindow()
        Using answers As New DialogAnswerer(DialogResult.Yes)
            Click("TSMファイル一覧取込_Click")
        End Using
        ' Exactly one row is left after the import, so the stale row was replaced, not added to.
        Assert.AreEqual(1, Count("select count(*) from dav010"))
        Assert.AreEqual(1, Count("select count(*) from dav010 where fullfname = ? and enabled = '1'", indexed))
        OpenDocsFromTheRoot()
        DoubleClick("sub")
        CollectionAssert.AreEqual({"! ↑||1", "a.bin||6"}, Listed())
    End Sub

End Class
