Imports System.IO
Imports System.Xml

''' <summary>
''' 利用者ごとの画面位置・グリッド列幅・設定値の保存（StartupModule.Sync）。
''' Initialize で指定したフォルダ（作業フォルダ）の &lt;利用者名&gt;_settings.xml に、
''' キー（区分\名前\項目）と値の組で持つ。
''' </summary>
Public Class SettingsStore

    ''' <summary>
    ''' Used only to form the default file name when Initialize gets a blank fileName.
    ''' </summary>
    Private _userName As String
    Private _filePath As String = ""
    ''' <summary>
    ''' Keys are compared without regard to case, so keys that differ only in case share one entry,
    ''' both in memory and when the file is loaded.
    ''' </summary>
    Private _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    '----------------------------------------------------
    '   userName  保存ファイル名に使う
    '   key       保存する値の暗号化は呼出し側で行うので、ここでは使わない
    '----------------------------------------------------
    Public Sub New(ByVal userName As String, ByVal key As String)
        _userName = userName
    End Sub

    '----------------------------------------------------
    '   保存先を決めて読込む   戻り値  1=読込 0=ファイルなし -1=失敗
    '----------------------------------------------------
    Public Function Initialize(ByVal folder As String, ByVal fileName As String) As Integer

        ' A folder that already ends with a separator is joined directly; otherwise Path.Combine
        ' adds one.
        If fileName.Trim = "" Then fileName = _userName & "_settings.xml"
        If folder.EndsWith("\") OrElse folder.EndsWith("/") Then
            _filePath = folder & fileName
        Else
            _filePath = Path.Combine(folder, fileName)
        End If

        ' The values are cleared before the existence check, so re-initializing onto a missing
        ' file starts empty. If loading fails partway, whatever was read stays, and _filePath
        ' stays set, so the next Save rewrites the file with those values.
        _values.Clear()
        If Not File.Exists(_filePath) Then Return 0
        Try
            Dim doc As New XmlDocument()
            doc.Load(_filePath)
            ' An Item repeated with the same Key, in any letter case, keeps the last value read.
            For Each item As XmlElement In doc.DocumentElement.SelectNodes("Item")
                _values(item.GetAttribute("Key")) = item.GetAttribute("Value")
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

    '----------------------------------------------------
    '   値の取得・保存
    '----------------------------------------------------
    Public Function GetSetting(ByVal section As String, ByVal appName As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = Nothing
        ' GetSetting and SaveSetting build keys as section\appName\key, while the form and grid
        ' methods build appName\section\name, so the two groups address their values in opposite
        ' order.
        If _values.TryGetValue(MakeKey(section, appName, key), value) Then Return value
        Return defaultValue
    End Function

    Public Function SaveSetting(ByVal section As String, ByVal appName As String, ByVal key As String, ByVal value As String) As Integer
        ' A Nothing value is stored as "". Every call rewrites the whole file.
        _values(MakeKey(section, appName, key)) = If(value, "")
        Return Save()
    End Function

    '----------------------------------------------------
    '   画面の位置と大きさを戻す
    '   width, height  最小の大きさ（保存がない時は、設計の大きさをこれまで広げる）
    '   left, top      保存がない時の位置（0 の時はフォームの既定の位置）
    '----------------------------------------------------
    Public Function LoadFormSettings(ByVal form As Form, ByVal appName As String, ByVal section As String, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer) As Integer

        ' ReadNumber returns 0 when a value is missing or not numeric, so a layout counts as saved
        ' only if both the saved width and the saved height are positive.
        Dim savedWidth As Integer = ReadNumber(appName, section, "Width")
        Dim savedHeight As Integer = ReadNumber(appName, section, "Height")

        If savedWidth > 0 AndAlso savedHeight > 0 Then
            form.StartPosition = FormStartPosition.Manual
            ' The saved size is never smaller than the given minimum: a saved 600x400 with a
            ' minimum of 800x300 gives 800x400. A missing Left or Top reads as 0.
            form.Bounds = New Rectangle(ReadNumber(appName, section, "Left"), ReadNumber(appName, section, "Top"), Math.Max(savedWidth, width), Math.Max(savedHeight, height))
            ' The normal bounds are set before the form is maximized, so restoring the window
            ' returns it to the saved rectangle.
            If ReadNumber(appName, section, "State") = FormWindowState.Maximized Then
                form.WindowState = FormWindowState.Maximized
            End If
            Return 1
        End If

        If width > 0 AndAlso height > 0 Then
            ' Without a saved layout the designed size only grows: a 500x300 form with a minimum
            ' of 640x200 becomes 640x300.
            form.Size = New Size(Math.Max(form.Width, width), Math.Max(form.Height, height))
        End If
        ' If only one of left and top is positive, the other coordinate is still used and is 0.
        If left > 0 OrElse top > 0 Then
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(left, top)
        End If
        Return 0

    End Function

    '----------------------------------------------------
    '   画面の位置と大きさを保存する
    '----------------------------------------------------
    Public Function SaveFormSettings(ByVal form As Form, ByVal appName As String, ByVal section As String) As Integer

        Dim bounds As Rectangle = form.Bounds
        ' When the form is minimized or maximized, RestoreBounds supplies the normal rectangle. A
        ' minimized form is recorded with State Normal.
        If form.WindowState <> FormWindowState.Normal Then bounds = form.RestoreBounds

        _values(MakeKey(appName, section, "Left")) = bounds.Left.ToString
        _values(MakeKey(appName, section, "Top")) = bounds.Top.ToString
        _values(MakeKey(appName, section, "Width")) = bounds.Width.ToString
        _values(MakeKey(appName, section, "Height")) = bounds.Height.ToString
        _values(MakeKey(appName, section, "State")) = If(form.WindowState = FormWindowState.Maximized, CInt(FormWindowState.Maximized), CInt(FormWindowState.Normal)).ToString
        Return Save()

    End Function

    '----------------------------------------------------
    '   画面の位置・大きさと、グリッドの列幅を戻す
    '   列は後から作られるので、列が追加された時に幅を戻す。
    '----------------------------------------------------
    Public Function RetGrid(ByVal form As Form, ByVal appName As String, ByVal section As String, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer) As Integer

        ' Widths are restored for the columns that exist now. The ColumnAdded handler covers
        ' columns created later, such as those made by data binding after this call.
        For Each grid As DataGridView In FindGrids(form)
            Dim gridKey As String = "Grid." & grid.Name & "."
            For Each column As DataGridViewColumn In grid.Columns
                RestoreColumnWidth(column, appName, section, gridKey)
            Next
            ' gridKey is declared inside the loop, so each handler holds the key of its own grid.
            AddHandler grid.ColumnAdded, Sub(sender As Object, e As DataGridViewColumnEventArgs) RestoreColumnWidth(e.Column, appName, section, gridKey)
        Next
        Return LoadFormSettings(form, appName, section, width, height, left, top)

    End Function

    '----------------------------------------------------
    '   画面の位置・大きさと、グリッドの列幅を保存する
    '----------------------------------------------------
    Public Function SetGrid(ByVal form As Form, ByVal appName As String, ByVal section As String) As Integer

        For Each grid As DataGridView In FindGrids(form)
            For Each column As DataGridViewColumn In grid.Columns
                ' Widths are keyed by column index, not by column name, so adding or reordering
                ' columns in the designer shifts which stored width each column receives.
                _values(MakeKey(appName, section, "Grid." & grid.Name & "." & column.Index.ToString)) = column.Width.ToString
            Next
        Next
        ' The column widths are only put in memory here; SaveFormSettings then writes them to the
        ' file together with the form bounds in one Save.
        Return SaveFormSettings(form, appName, section)

    End Function

    '----------------------------------------------------
    '   プロキシの設定（この PC からの通信の既定）
    '   mode  0:使わない  1:システム（IE）の設定を使用  2:明示的に指定
    '----------------------------------------------------
    Public Function ApplyProxy(ByVal mode As Integer, ByVal url As String, ByVal userId As String, ByVal password As String, ByVal bypassList() As String) As Integer

        Try
            Select Case mode
                Case 0
                    ' Nothing as the default proxy means requests connect directly. Any mode other
                    ' than 0 or 1 is treated as an explicit proxy.
                    System.Net.WebRequest.DefaultWebProxy = Nothing
                Case 1
                    System.Net.WebRequest.DefaultWebProxy = System.Net.WebRequest.GetSystemWebProxy()
                Case Else
                    If url.Trim = "" Then
                        System.Net.WebRequest.DefaultWebProxy = Nothing
                    Else
                        ' 除外設定は IE と同じ * の書式なので、WebProxy の正規表現にする
                        Dim bypass() As String = If(bypassList, New String() {}).Where(Function(s) s.Trim <> "").Select(Function(s) "^" & System.Text.RegularExpressions.Regex.Escape(s.Trim).Replace("\*", ".*") & "$").ToArray()
                        ' The bypass list is turned into regular expressions: "*.local" is escaped
                        ' to "\*\.local" and becomes "^.*\.local$". The second argument, True,
                        ' also bypasses local addresses.
                        Dim proxy As New System.Net.WebProxy(url.Trim, True, bypass)
                        ' Credentials are attached only when the user ID is not blank; the
                        ' password is passed without trimming.
                        If userId.Trim <> "" Then
                            proxy.Credentials = New System.Net.NetworkCredential(userId, password)
                        End If
                        System.Net.WebRequest.DefaultWebProxy = proxy
                    End If
            End Select
        Catch ex As Exception
            ' If building the proxy throws, the assignment is never reached and DefaultWebProxy
            ' keeps its previous value.
            Return -1
        End Try
        Return 1

    End Function

    Private Sub RestoreColumnWidth(ByVal column As DataGridViewColumn, ByVal appName As String, ByVal section As String, ByVal gridKey As String)
        ' A missing or non-positive stored width leaves the column at its designed width.
        Dim width As Integer = ReadNumber(appName, section, gridKey & column.Index.ToString)
        If width > 0 Then column.Width = width
    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first, so grids inside panels or tabs are also found, each
    ''' parent listed before the grids inside it.
    ''' </summary>
    Private Function FindGrids(ByVal parent As Control) As List(Of DataGridView)
        Dim grids As New List(Of DataGridView)
        For Each child As Control In parent.Controls
            If TypeOf child Is DataGridView Then grids.Add(DirectCast(child, DataGridView))
            grids.AddRange(FindGrids(child))
        Next
        Return grids
    End Function

    Private Function ReadNumber(ByVal appName As String, ByVal section As String, ByVal name As String) As Integer
        Dim value As String = Nothing
        ' Val reads only the leading number, so "120px" gives 120 and "abc" gives 0.
        If _values.TryGetValue(MakeKey(appName, section, name), value) Then Return CInt(Val(value))
        Return 0
    End Function

    Private Shared Function MakeKey(ByVal first As String, ByVal second As String, ByVal name As String) As String
        Return first & "\" & second & "\" & name
    End Function

    '----------------------------------------------------
    '   ファイルへ書く   戻り値  1=正常  -1=失敗（Initialize 前は書かずに 1）
    '----------------------------------------------------
    Private Function Save() As Integer

        ' Before Initialize, values are kept only in memory and success is reported.
        If _filePath = "" Then Return 1
        Try
            Dim doc As New XmlDocument()
            ' The whole dictionary is written as Item elements carrying Key and Value attributes
            ' under one root, the same shape that Initialize reads back.
            Dim root As XmlElement = doc.CreateElement("SettingsStore")
            doc.AppendChild(root)
            For Each pair As KeyValuePair(Of String, String) In _values
                Dim item As XmlElement = doc.CreateElement("Item")
                item.SetAttribute("Key", pair.Key)
                item.SetAttribute("Value", pair.Value)
                root.AppendChild(item)
            Next
            ' Creates the settings folder if it is missing, so the first save into a new folder
            ' works.
            Directory.CreateDirectory(Path.GetDirectoryName(_filePath))
            doc.Save(_filePath)
        Catch ex As Exception
            Return -1
        End Try
        Return 1

    End Function

End Class
