Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

''' <summary>
''' Tables, conditional formats, hyperlinks and anchors. In the table helpers no table on both
''' sides counts as the same, and a table on one side only does not.
''' </summary>
Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>Whether the tables have the same alternative text: title (altText) and description (altTextSummary).</summary>
    Protected Function IsSameTableAltText(ByVal workTable As Table, ByVal answerTable As Table) As Boolean
        If workTable Is Nothing OrElse answerTable Is Nothing Then Return workTable Is answerTable
        Dim work As X14.Table = workTable.Descendants(Of X14.Table)().FirstOrDefault()
        Dim answer As X14.Table = answerTable.Descendants(Of X14.Table)().FirstOrDefault()
        Return String.Equals(work?.AltText?.Value, answer?.AltText?.Value) AndAlso
            String.Equals(work?.AltTextSummary?.Value, answer?.AltTextSummary?.Value)
    End Function

    ''' <summary>
    ''' Whether the tables have the same style and style options: the style name, the first and
    ''' last column and stripe flags, the header row and the total row.
    ''' </summary>
    Protected Function IsSameTableStyle(ByVal workTable As Table, ByVal answerTable As Table) As Boolean
        If workTable Is Nothing OrElse answerTable Is Nothing Then Return workTable Is answerTable
        Dim work As TableStyleInfo = workTable.TableStyleInfo
        Dim answer As TableStyleInfo = answerTable.TableStyleInfo
        ' Missing values take the schema's defaults: a flag off, one header row, no total row.
        Return String.Equals(work?.Name?.Value, answer?.Name?.Value) AndAlso
            IsTableFlagOn(work?.ShowFirstColumn) = IsTableFlagOn(answer?.ShowFirstColumn) AndAlso
            IsTableFlagOn(work?.ShowLastColumn) = IsTableFlagOn(answer?.ShowLastColumn) AndAlso
            IsTableFlagOn(work?.ShowRowStripes) = IsTableFlagOn(answer?.ShowRowStripes) AndAlso
            IsTableFlagOn(work?.ShowColumnStripes) = IsTableFlagOn(answer?.ShowColumnStripes) AndAlso
            If(workTable.HeaderRowCount?.Value, 1UI) = If(answerTable.HeaderRowCount?.Value, 1UI) AndAlso
            If(workTable.TotalsRowCount?.Value, 0UI) = If(answerTable.TotalsRowCount?.Value, 0UI)
    End Function

    Private Shared Function IsTableFlagOn(ByVal flag As BooleanValue) As Boolean
        Return flag IsNot Nothing AndAlso flag.Value
    End Function

    ''' <summary>
    ''' Whether the tables filter alike: the same filter on the same columns, known by their
    ''' names. Given columnNames, only the filters on those columns are compared.
    ''' </summary>
    Protected Function IsSameTableAutoFilter(ByVal workTable As Table, ByVal answerTable As Table, Optional ByVal columnNames As List(Of String) = Nothing) As Boolean
        If workTable Is Nothing OrElse answerTable Is Nothing Then Return workTable Is answerTable
        Dim work As Dictionary(Of String, String) = TableFilters(workTable, columnNames)
        Dim answer As Dictionary(Of String, String) = TableFilters(answerTable, columnNames)
        Return work.Count = answer.Count AndAlso work.All(Function(f) answer.ContainsKey(f.Key) AndAlso answer(f.Key) = f.Value)
    End Function

    ''' <summary>The table's filters (as ElementText), by the names of their columns.</summary>
    Private Shared Function TableFilters(ByVal table As Table, ByVal columnNames As List(Of String)) As Dictionary(Of String, String)
        Dim names As List(Of String) = table.TableColumns.Elements(Of TableColumn)().Select(Function(c) c.Name.Value).ToList()
        Dim filters As IEnumerable(Of FilterColumn) = If(table.AutoFilter?.Elements(Of FilterColumn)(), Enumerable.Empty(Of FilterColumn)())
        Return filters.Where(Function(f) columnNames Is Nothing OrElse columnNames.Contains(names(CInt(f.ColumnId.Value)))).
            ToDictionary(Function(f) names(CInt(f.ColumnId.Value)), Function(f) ElementText(f, "colId"))
    End Function

    ''' <summary>
    ''' Whether the tables are sorted alike: the same sort options and the same keys in the same
    ''' order. Key references listed in equivalentReferences count as the same as one another.
    ''' </summary>
    Protected Function IsSameTableSortState(ByVal workTable As Table, ByVal answerTable As Table, Optional ByVal equivalentReferences As List(Of String) = Nothing) As Boolean
        If workTable Is Nothing OrElse answerTable Is Nothing Then Return workTable Is answerTable
        ' Excel keeps a table's sort state in the table or in its auto filter.
        Dim work As SortState = If(workTable.SortState, workTable.AutoFilter?.GetFirstChild(Of SortState)())
        Dim answer As SortState = If(answerTable.SortState, answerTable.AutoFilter?.GetFirstChild(Of SortState)())
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer

        ' The sort state's own range is the table's data, so it is left out.
        Dim workKeys As List(Of SortCondition) = work.Elements(Of SortCondition)().ToList()
        Dim answerKeys As List(Of SortCondition) = answer.Elements(Of SortCondition)().ToList()
        Return ElementText(work, "ref", "sortCondition") = ElementText(answer, "ref", "sortCondition") AndAlso
            workKeys.Count = answerKeys.Count AndAlso
            workKeys.Zip(answerKeys, Function(w, a) ElementText(w, "ref") = ElementText(a, "ref") AndAlso
                             (String.Equals(w.Reference?.Value, a.Reference?.Value) OrElse
                              (equivalentReferences IsNot Nothing AndAlso equivalentReferences.Contains(w.Reference?.Value) AndAlso equivalentReferences.Contains(a.Reference?.Value)))).
                All(Function(same) same)
    End Function

    ''' <summary>
    ''' Whether the same conditional formatting applies to the cells of this range (e.g. "G9:G93"
    ''' or "G8") in the work and in the answer: the same rules, on the same of its cells, in the
    ''' same order of priority, with the same formats; so too the x14 rules of the extension list
    ''' (data bars, icon sets...). Given expectedFontColor (e.g. "FF9C6500"), a rule's font of that
    ''' colour also passes where the answer's colour differs.
    ''' </summary>
    Protected Function IsSameConditionalFormatting(ByVal sheetIndex As Integer, ByVal address As String, ByVal answerSheetIndex As Integer, Optional ByVal expectedFontColor As String = Nothing) As Boolean
        Dim work As List(Of KeyValuePair(Of String, DifferentialFormat)) = RulesOn(WorkDocument, sheetIndex, address)
        Dim answer As List(Of KeyValuePair(Of String, DifferentialFormat)) = RulesOn(AnswerDocument, answerSheetIndex, address)
        Return work.Count = answer.Count AndAlso
            work.Zip(answer, Function(w, a) w.Key = a.Key AndAlso IsSameRuleFormat(w.Value, a.Value, expectedFontColor)).All(Function(same) same)
    End Function

    ''' <summary>
    ''' The rules that apply to some cell of the address, classic ones then x14 ones, each in order
    ''' of priority: as text (which of the address's cells they cover, then the rule without its
    ''' priority, format index and ids), with the classic rule's differential format.
    ''' </summary>
    Private Shared Function RulesOn(ByVal document As SpreadsheetDocument, ByVal sheetIndex As Integer, ByVal address As String) As List(Of KeyValuePair(Of String, DifferentialFormat))
        Dim area As Integer() = ReferenceBounds(address)
        Dim formats As DifferentialFormats = document.Document.WorkbookPart.WorkbookStylesPart?.Stylesheet?.DifferentialFormats
        Dim classic = From block In document.GetConditionalFormattings(sheetIndex)
                      Let cover = Coverage(block.SequenceOfReferences.InnerText.Split(" "c), area)
                      Where cover IsNot Nothing
                      From rule In block.Elements(Of ConditionalFormattingRule)()
                      Order By rule.Priority?.Value
                      Select New KeyValuePair(Of String, DifferentialFormat)(cover & RuleText(rule),
                          If(rule.FormatId Is Nothing, Nothing, formats?.Elements(Of DifferentialFormat)().ElementAtOrDefault(CInt(rule.FormatId.Value))))
        Dim x14 = From block In document.GetX14ConditionalFormattings(sheetIndex)
                  Let cover = Coverage(SpreadsheetDocument.X14References(block), area)
                  Where cover IsNot Nothing
                  From rule In block.Elements(Of X14.ConditionalFormattingRule)()
                  Order By rule.Priority?.Value
                  Select New KeyValuePair(Of String, DifferentialFormat)(cover & RuleText(rule), Nothing)
        Return classic.Concat(x14).ToList()
    End Function

    Private Shared Function RuleText(ByVal rule As OpenXmlElement) As String
        ' The id and extLst tie a classic data bar to its x14 rule, and differ between files.
        Return ElementText(rule, "priority", "dxfId", "id", "extLst")
    End Function

    ''' <summary>Which cells of the area (row by row) the ranges cover, as 1 and 0; Nothing when they cover none.</summary>
    Private Shared Function Coverage(ByVal references As IEnumerable(Of String), ByVal area As Integer()) As String
        Dim ranges As List(Of Integer()) = references.Where(Function(r) r <> String.Empty).Select(AddressOf ReferenceBounds).ToList()
        Dim cells As String = String.Concat(From row In Enumerable.Range(area(0), area(2) - area(0) + 1)
                                            From column In Enumerable.Range(area(1), area(3) - area(1) + 1)
                                            Select If(ranges.Any(Function(r) Covers(r, row, column)), "1", "0"))
        Return If(cells.Contains("1"), cells, Nothing)
    End Function

    ''' <summary>Whether the rules' formats are the same, or differ only in a work font colour that is the expected one.</summary>
    Private Shared Function IsSameRuleFormat(ByVal work As DifferentialFormat, ByVal answer As DifferentialFormat, ByVal expectedFontColor As String) As Boolean
        If ElementText(work) = ElementText(answer) Then Return True
        Return expectedFontColor IsNot Nothing AndAlso expectedFontColor.Equals(work?.Font?.Color?.Rgb?.Value) AndAlso
            ElementText(work, "font") = ElementText(answer, "font") AndAlso
            ElementText(work.Font, "color") = ElementText(answer?.Font, "color")
    End Function

    ''' <summary>Whether the merged range (e.g. "C1:F1") has the same hyperlink as the answer's, found at its first cell.</summary>
    Protected Function IsSameMergeCellHyperLink(ByVal sheetIndex As Integer, ByVal mergeReference As String, ByVal answerSheetIndex As Integer) As Boolean
        Dim bounds As Integer() = ReferenceBounds(mergeReference)
        Return IsSameCellHyperLink(sheetIndex, bounds(0), bounds(1), answerSheetIndex)
    End Function

    ''' <summary>
    ''' Whether the cell has the same hyperlink as the answer's: the same address, place in the
    ''' document and screen tip (the text shown is the cell's own). No hyperlink on both sides is
    ''' the same.
    ''' </summary>
    Protected Function IsSameCellHyperLink(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return String.Equals(HyperlinkText(WorkDocument, sheetIndex, rowNumber, columnNumber),
                             HyperlinkText(AnswerDocument, answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameCellHyperLink(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellHyperLink(sheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex)
    End Function

    ''' <summary>The address, place and screen tip of the hyperlink over the cell, or Nothing when there is none.</summary>
    Private Shared Function HyperlinkText(ByVal document As SpreadsheetDocument, ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As String
        Dim part As WorksheetPart = document.GetWorkSheetPart(sheetIndex)
        Dim link As Hyperlink = part.Worksheet.Descendants(Of Hyperlink)().
            FirstOrDefault(Function(h) Covers(ReferenceBounds(h.Reference.Value), rowNumber, columnNumber))
        If link Is Nothing Then Return Nothing
        Dim target As HyperlinkRelationship = part.HyperlinkRelationships.FirstOrDefault(Function(r) r.Id = link.Id?.Value)
        Return String.Join(vbLf, target?.Uri.ToString(), link.Location?.Value, link.Tooltip?.Value)
    End Function

    ''' <summary>
    ''' Whether the anchor runs from the cell at fromRow, fromColumn to the cell at toRow,
    ''' toColumn (rows from 1, columns as letters). An end exactly on the far edge of its cell
    ''' (stored as the next row or column at offset 0) counts as in it.
    ''' </summary>
    Protected Function IsSameCellAddress(ByVal anchor As Xdr.TwoCellAnchor, ByVal fromRow As Integer, ByVal fromColumn As String, ByVal toRow As Integer, ByVal toColumn As String) As Boolean
        Dim start As Xdr.FromMarker = anchor.FromMarker
        Dim [end] As Xdr.ToMarker = anchor.ToMarker
        If start Is Nothing OrElse [end] Is Nothing Then Return False
        Return IsAnchorAt(start.RowId.Text, start.RowOffset.Text, fromRow, False) AndAlso
            IsAnchorAt(start.ColumnId.Text, start.ColumnOffset.Text, SpreadsheetDocument.GetColumnNumberFromLetter(fromColumn), False) AndAlso
            IsAnchorAt([end].RowId.Text, [end].RowOffset.Text, toRow, True) AndAlso
            IsAnchorAt([end].ColumnId.Text, [end].ColumnOffset.Text, SpreadsheetDocument.GetColumnNumberFromLetter(toColumn), True)
    End Function

    ''' <summary>Whether a marker's 0-based index (and offset) puts it in row or column number (from 1).</summary>
    Private Shared Function IsAnchorAt(ByVal index As String, ByVal offset As String, ByVal number As Integer, ByVal isEnd As Boolean) As Boolean
        Dim at As Integer = CInt(index) + 1
        Return at = number OrElse (isEnd AndAlso at = number + 1 AndAlso CLng(offset) = 0)
    End Function

    ''' <summary>
    ''' "B4:C23" gives {4, 2, 23, 3}: top, left, bottom, right; "B4" a single cell; "A:A" and
    ''' "3:3" whole columns and rows.
    ''' </summary>
    Private Shared Function ReferenceBounds(ByVal reference As String) As Integer()
        Dim corners As String() = reference.Replace("$", String.Empty).Split(":"c)
        Dim first As Integer() = CellPosition(corners(0), 1, 1)
        Dim last As Integer() = CellPosition(corners(corners.Length - 1), 1048576, 16384)
        Return {first(0), first(1), last(0), last(1)}
    End Function

    ''' <summary>"B4" gives {4, 2}; a missing row or column takes the default.</summary>
    Private Shared Function CellPosition(ByVal cell As String, ByVal defaultRow As Integer, ByVal defaultColumn As Integer) As Integer()
        Dim letters As New String(cell.TakeWhile(Function(c) Char.IsLetter(c)).ToArray())
        Dim digits As String = cell.Substring(letters.Length)
        Return {If(digits = String.Empty, defaultRow, CInt(digits)),
                If(letters = String.Empty, defaultColumn, SpreadsheetDocument.GetColumnNumberFromLetter(letters))}
    End Function

    Private Shared Function Covers(ByVal bounds As Integer(), ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Boolean
        Return bounds(0) <= rowNumber AndAlso rowNumber <= bounds(2) AndAlso bounds(1) <= columnNumber AndAlso columnNumber <= bounds(3)
    End Function

    ''' <summary>
    ''' The element as text that does not hang on prefixes or the order of attributes: its name,
    ''' attributes and child elements (or its text), less the attributes and children named in
    ''' skipped. Nothing gives an empty string.
    ''' </summary>
    Private Shared Function ElementText(ByVal element As OpenXmlElement, ByVal ParamArray skipped() As String) As String
        If element Is Nothing Then Return String.Empty
        Dim attributes = element.GetAttributes().Where(Function(a) Not skipped.Contains(a.LocalName)).
            Select(Function(a) $"{a.NamespaceUri}:{a.LocalName}={a.Value}").OrderBy(Function(a) a, StringComparer.Ordinal)
        Dim children = element.ChildElements.Where(Function(c) Not skipped.Contains(c.LocalName)).Select(Function(c) ElementText(c))
        Dim text As String = If(element.HasChildren, String.Empty, element.InnerText)
        Return $"<{element.NamespaceUri}:{element.LocalName} {String.Join(" ", attributes)}>{String.Concat(children)}{text}</>"
    End Function
End Class
