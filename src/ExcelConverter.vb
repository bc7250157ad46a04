Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' 一覧をエクセルのファイルにする。ファイルは XML スプレッドシート（SpreadsheetML）で書き、
''' エクセルや表計算ソフトで開く（拡張子 .xls のままでよい）。
''' </summary>
Public Class ExcelConverter

    ''' <summary>
    ''' This is the main SpreadsheetML namespace. It is bound to the "ss" prefix both in XPath
    ''' lookups and in written attributes.
    ''' </summary>
    Private Const SheetNs As String = "urn:schemas-microsoft-com:office:spreadsheet"
    ''' <summary>
    ''' This namespace holds the worksheet options ("x" prefix) that the formatting step writes:
    ''' page setup, header, footer and frozen panes.
    ''' </summary>
    Private Const ExcelNs As String = "urn:schemas-microsoft-com:office:excel"

    '-----------------------------------------------------------
    ' 書式の設定（出力済みのファイル）
    '   sheetName           : シート名
    '   headerLeft/Center/Right, footer : 印刷時のヘッダ・フッタ（"" は無し）
    '   landscape           : 印刷の向きを横にする
    '   rowHeight           : 行の高さ（ポイント、0 は既定）
    '   autoFit             : 列幅を内容に合わせる
    '   freezeRow/freezeCol : 固定する行数・列数（見出し行など）
    '   戻り値              : データの行数（見出しを除く）、負の値 = エラー
    '-----------------------------------------------------------
    Public Function Excel出力_詳細(ByVal fileName As String, ByVal sheetName As String, ByVal headerLeft As String, ByVal headerCenter As String, ByVal headerRight As String, ByVal footer As String,
                                 Optional ByVal label As Label = Nothing, Optional ByVal landscape As Boolean = False, Optional ByVal rowHeight As Single = 0,
                                 Optional ByVal autoFit As Boolean = True, Optional ByVal freezeRow As Integer = 0, Optional ByVal freezeCol As Integer = 0) As Integer
        ' The method reloads a file in the layout WriteSheet produces, changes it in memory and
        ' saves it back under the same name.
        Dim doc As New XmlDocument
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        Dim sheet, table, options, setup As XmlElement
        Dim rows As XmlNodeList
        Dim header As String = ""

        BackupSettings.SetLabelText(label, "書式設定中  " & fileName)
        Using stream As FileStream = File.OpenRead(fileName)
            doc.Load(stream)
        End Using
        ns.AddNamespace("ss", SheetNs)
        ' Only the first Worksheet is formatted. The file must contain Workbook/Worksheet/Table;
        ' if it does not, the lookups return Nothing and the next lines throw.
        sheet = CType(doc.SelectSingleNode("/ss:Workbook/ss:Worksheet", ns), XmlElement)
        table = CType(sheet.SelectSingleNode("ss:Table", ns), XmlElement)
        ' The row list includes the header row. It is used both for column fitting and for the
        ' returned count.
        rows = table.SelectNodes("ss:Row", ns)

        ' The sheet name goes through the same cleanup as in WriteSheet.
        If Trim(sheetName) <> "" Then sheet.SetAttribute("Name", SheetNs, SheetTitle(sheetName))
        ' The invariant culture keeps a height such as 15.5 written with a dot whatever the
        ' locale.
        If rowHeight > 0 Then table.SetAttribute("DefaultRowHeight", SheetNs, rowHeight.ToString(Globalization.CultureInfo.InvariantCulture))
        If autoFit Then FitColumns(table, rows, ns)

        ' WithExcel adds the "x" prefix to the same namespace manager, so later lookups can use
        ' either prefix.
        options = CType(sheet.SelectSingleNode("x:WorksheetOptions", WithExcel(ns)), XmlElement)
        If options Is Nothing Then options = CType(sheet.AppendChild(doc.CreateElement("x", "WorksheetOptions", ExcelNs)), XmlElement)
        ' Existing options are cleared so that repeated formatting does not pile up duplicate page
        ' setup or pane entries.
        options.RemoveAll()
        setup = AddElement(options, "PageSetup", "")
        If landscape Then AddElement(setup, "Layout", "").SetAttribute("Orientation", ExcelNs, "Landscape")
        ' The header codes are built in left, center, right order. For example, left "A" and right
        ' "B" give "&LA&RB".
        If Trim(headerLeft) <> "" Then header &= "&L" & headerLeft
        If Trim(headerCenter) <> "" Then header &= "&C" & headerCenter
        If Trim(headerRight) <> "" Then header &= "&R" & headerRight
        If header <> "" Then AddElement(setup, "Header", "").SetAttribute("Data", ExcelNs, header)
        ' The footer is always centered.
        If Trim(footer) <> "" Then AddElement(setup, "Footer", "").SetAttribute("Data", ExcelNs, "&C" & footer)
        ' FreezePanes and FrozenNoSplit turn on frozen panes. The split and pane entries that
        ' follow give the number of frozen rows and columns.
        If freezeRow > 0 Or freezeCol > 0 Then
            AddElement(options, "FreezePanes", "")
            AddElement(options, "FrozenNoSplit", "")
            If freezeRow > 0 Then
                AddElement(options, "SplitHorizontal", freezeRow.ToString)
                AddElement(options, "TopRowBottomPane", freezeRow.ToString)
            End If
            If freezeCol > 0 Then
                AddElement(options, "SplitVertical", freezeCol.ToString)
                AddElement(options, "LeftColumnRightPane", freezeCol.ToString)
            End If
            ' The active pane follows the frozen area: 0 (bottom right) when both rows and columns
            ' are frozen, 2 (bottom left) for rows only and 1 (top right) for columns only.
            AddElement(options, "ActivePane", If(freezeRow > 0 And freezeCol > 0, "0", If(freezeRow > 0, "2", "1")))
        End If

        ' File.Create truncates the file, so the whole document is written back in place.
        Using stream As FileStream = File.Create(fileName)
            doc.Save(stream)
        End Using
        BackupSettings.SetLabelText(label, "")
        ' The first row is taken to be the header, so the count excludes it and never goes below
        ' 0.
        Return Math.Max(rows.Count - 1, 0)
    End Function

    '-----------------------------------------------------------
    ' 一覧をファイルに書く。names は見出し（表示指定 __C 等が付いていてもよい。Nothing は見出し無し）
    '   戻り値： 書いた行数
    '-----------------------------------------------------------
    Friend Shared Function WriteSheet(ByVal fileName As String, ByVal names() As String, ByVal rows As List(Of Object()), Optional ByVal sheetName As String = "") As Integer
        ' There is one kind per header name. When names is Nothing the upper bound is -1, which
        ' gives empty arrays, no Column elements and no styled cells.
        Dim kinds(If(names Is Nothing, 0, names.Length) - 1) As String
        Dim titles(kinds.Length - 1) As String
        Dim settings As New XmlWriterSettings
        Dim c, width As Integer

        For c = 0 To kinds.Length - 1
            ' ParseHeader returns the display title and sets the kind. The width value it returns
            ' is not used here.
            titles(c) = GridPopulator.ParseHeader(names(c), kinds(c), width)
        Next
        ' A blank sheet name falls back to the file name without its extension.
        If Trim(sheetName) = "" Then sheetName = Path.GetFileNameWithoutExtension(fileName)
        settings.Indent = True
        ' The file is written as UTF-8 without a byte order mark.
        settings.Encoding = New UTF8Encoding(False)

        Using stream As FileStream = File.Create(fileName), w As XmlWriter = XmlWriter.Create(stream, settings)
            w.WriteStartDocument()
            ' This processing instruction marks the XML as a spreadsheet document for programs
            ' that open it.
            w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            w.WriteStartElement("", "Workbook", SheetNs)
            ' Declaring both prefixes on the root keeps the "ss:" attributes written below from
            ' adding their own namespace declarations.
            w.WriteAttributeString("xmlns", "x", Nothing, ExcelNs)
            w.WriteAttributeString("xmlns", "ss", Nothing, SheetNs)
            w.WriteStartElement("", "Styles", SheetNs)
            ' The style IDs must match the values used by WriteCell: "h" is the bold header, "C"
            ' is a number with thousands separators and "L" is a plain integer.
            WriteStyle(w, "h", "", True)
            WriteStyle(w, "C", "#,##0", False)
            WriteStyle(w, "L", "0", False)
            w.WriteEndElement()
            w.WriteStartElement("", "Worksheet", SheetNs)
            w.WriteAttributeString("ss", "Name", SheetNs, SheetTitle(sheetName))
            w.WriteStartElement("", "Table", SheetNs)
            For c = 0 To kinds.Length - 1
                w.WriteStartElement("", "Column", SheetNs)
                w.WriteAttributeString("ss", "Index", SheetNs, (c + 1).ToString)
                ' A column of kind "s" is written as hidden.
                If kinds(c) = "s" Then w.WriteAttributeString("ss", "Hidden", SheetNs, "1")
                w.WriteEndElement()
            Next
            If names IsNot Nothing Then
                w.WriteStartElement("", "Row", SheetNs)
                For c = 0 To titles.Length - 1
                    WriteCell(w, titles(c), "h")
                Next
                w.WriteEndElement()
            End If
            For Each row As Object() In rows
                w.WriteStartElement("", "Row", SheetNs)
                For c = 0 To row.Length - 1
                    ' Only the "C" and "L" kinds get a style. Cells beyond the number of header
                    ' names are left unstyled, so rows may be longer than names.
                    WriteCell(w, row(c), If(c < kinds.Length AndAlso (kinds(c) = "C" Or kinds(c) = "L"), kinds(c), ""))
                Next
                w.WriteEndElement()
            Next
            ' These three end tags close Table, Worksheet and Workbook in that order.
            w.WriteEndElement()
            w.WriteEndElement()
            w.WriteEndElement()
            w.WriteEndDocument()
        End Using
        ' The count is the number of data rows; the header row is not included.
        Return rows.Count
    End Function

    ''' <summary>
    ''' The method writes one Style element. Bold adds a Font child, and a non-empty format adds a
    ''' NumberFormat child.
    ''' </summary>
    Private Shared Sub WriteStyle(ByVal w As XmlWriter, ByVal id As String, ByVal format As String, ByVal bold As Boolean)
        w.WriteStartElement("", "Style", SheetNs)
        w.WriteAttributeString("ss", "ID", SheetNs, id)
        If bold Then
            w.WriteStartElement("", "Font", SheetNs)
            w.WriteAttributeString("ss", "Bold", SheetNs, "1")
            w.WriteEndElement()
        End If
        If format <> "" Then
            w.WriteStartElement("", "NumberFormat", SheetNs)
            w.WriteAttributeString("ss", "Format", SheetNs, format)
            w.WriteEndElement()
        End If
        w.WriteEndElement()
    End Sub

    ''' <summary>
    ''' A Nothing or DBNull value still writes an empty Cell element, so the cells after it keep
    ''' their column positions.
    ''' </summary>
    Private Shared Sub WriteCell(ByVal w As XmlWriter, ByVal value As Object, ByVal style As String)
        Dim number As Boolean
        w.WriteStartElement("", "Cell", SheetNs)
        If style <> "" Then w.WriteAttributeString("ss", "StyleID", SheetNs, style)
        If value IsNot Nothing AndAlso Not IsDBNull(value) Then
            ' Only the built-in numeric types count as numbers. Dates and any other values are
            ' written as strings through CStr.
            number = TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
                     TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal
            w.WriteStartElement("", "Data", SheetNs)
            w.WriteAttributeString("ss", "Type", SheetNs, If(number, "Number", "String"))
            If number Then
                ' The invariant culture keeps a dot as the decimal point, for example 1234.5.
                w.WriteString(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Else
                ' XML に書けない制御文字は除く
                w.WriteString(New String(CStr(value).Where(Function(ch) ch >= " "c OrElse ch = vbTab OrElse ch = vbCr OrElse ch = vbLf).ToArray))
            End If
            w.WriteEndElement()
        End If
        w.WriteEndElement()
    End Sub

    ' 列幅を内容に合わせる（全角は半角 2 文字分）
    Private Shared Sub FitColumns(ByVal table As XmlElement, ByVal rows As XmlNodeList, ByVal ns As XmlNamespaceManager)
        Dim widths As New List(Of Integer)
        Dim column As XmlElement
        Dim c As Integer
        For Each row As XmlNode In rows
            c = 0
            For Each cell As XmlNode In row.SelectNodes("ss:Cell", ns)
                ' Characters below code 256 count as 1 and all others as 2. For example, "abc"
                ' counts 3 and a two-character kanji text counts 4.
                Dim length As Integer = cell.InnerText.Sum(Function(ch) If(AscW(ch) < 256, 1, 2))
                If widths.Count <= c Then widths.Add(0)
                ' The width is the longest cell in the column, capped at 100 character units.
                widths(c) = Math.Max(widths(c), Math.Min(length, 100))
                c += 1
            Next
        Next
        For c = 0 To widths.Count - 1
            ' A Column element that WriteSheet already wrote with this Index is reused when it
            ' exists.
            column = CType(table.SelectSingleNode("ss:Column[@ss:Index='" & (c + 1).ToString & "']", ns), XmlElement)
            If column Is Nothing Then
                ' A new Column is placed before the first Row, because column definitions must
                ' come before the rows. With no rows, InsertBefore appends it at the end.
                column = CType(table.InsertBefore(table.OwnerDocument.CreateElement("Column", SheetNs), table.SelectSingleNode("ss:Row", ns)), XmlElement)
                column.SetAttribute("Index", SheetNs, (c + 1).ToString)
            End If
            ' The width is the character count times 6 plus 12. For example, 10 characters give a
            ' width of 72.
            column.SetAttribute("Width", SheetNs, (widths(c) * 6 + 12).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Every element it creates is in the "x" namespace. An empty text leaves the element empty,
    ''' which is the form used by flags such as FreezePanes.
    ''' </summary>
    Private Shared Function AddElement(ByVal parent As XmlElement, ByVal name As String, ByVal text As String) As XmlElement
        Dim element As XmlElement = parent.OwnerDocument.CreateElement("x", name, ExcelNs)
        If text <> "" Then element.InnerText = text
        parent.AppendChild(element)
        Return element
    End Function

    ''' <summary>
    ''' The method changes the manager it is given and returns that same object, not a copy.
    ''' </summary>
    Private Shared Function WithExcel(ByVal ns As XmlNamespaceManager) As XmlNamespaceManager
        ns.AddNamespace("x", ExcelNs)
        Return ns
    End Function

    ' シート名：31 文字まで、使えない文字は _ にする
    Private Shared Function SheetTitle(ByVal name As String) As String
        ' Each character that a sheet name cannot contain is replaced by "_", one at a time.
        For Each ch As Char In "[]:*?/\"
            name = name.Replace(ch, "_"c)
        Next
        ' Names longer than 31 characters are cut to the first 31.
        Return If(name.Length > 31, name.Substring(0, 31), name)
    End Function

End Class
