Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

''' <summary>
''' Each test builds small workbooks in code and calls Check with the work first and the expected
''' answer second, then asserts whether that task's verifier accepts the pair. The optional third
''' argument turns on real mode, and the fourth hands in extra books for the verifier to read.
''' </summary>
Public Class Chapter3ATests

    ''' <summary>A workbook with these sheets (names split by commas) that change then fills.</summary>
    Private Shared Function Sheets(ByVal names As String, Optional ByVal change As Action(Of XLWorkbook) = Nothing, Optional ByVal name As String = Nothing) As IO.FileInfo
        ' Sheets are added in the order they are named, so the split order becomes the tab order
        ' that the order tests rely on. change runs only after every sheet exists, so it can look
        ' sheets up by name or by index. name goes on to Book; the Verifier3_1_5 test uses it to
        ' give the source book a fixed file name.
        Return Book(Sub(wb)
                        ' Names are split on bare commas and are not trimmed, so a space after a
                        ' comma would become part of the next sheet name.
                        For Each sheetName In names.Split(","c)
                            wb.AddWorksheet(sheetName)
                        Next
                        change?.Invoke(wb)
                    End Sub, name)
    End Function

    <Fact>
    Public Sub Verifier3_1_1_ComparesSheetOrder()
        Dim answer = Sheets("優勝集計,優勝記録")
        Assert.True(Check(Of Verifier3_1_1)(answer, answer))
        ' The same two sheets in swapped order must fail, because order is the only difference
        ' from the answer.
        Assert.False(Check(Of Verifier3_1_1)(Sheets("優勝記録,優勝集計"), answer))
        ' Real mode also takes the copied entry sheet, at the answer's place, or its absence.
        Dim realAnswer = Sheets("優勝集計,優勝記録,2017年秋大会エントリー")
        Assert.True(Check(Of Verifier3_1_1)(realAnswer, realAnswer, True))
        Assert.True(Check(Of Verifier3_1_1)(answer, realAnswer, True))
        Assert.False(Check(Of Verifier3_1_1)(answer, realAnswer))
        ' Here the entry sheet sits between the other two, not at the answer's place, so real mode
        ' rejects it.
        Assert.False(Check(Of Verifier3_1_1)(Sheets("優勝集計,2017年秋大会エントリー,優勝記録"), realAnswer, True))
    End Sub

    <Fact>
    Public Sub Verifier3_1_2_ComparesTextOfE3ToH33()
        Dim answer = Sheet("優勝記録", Sub(ws) ws.Cell("H33").Value = "1位")
        Assert.True(Check(Of Verifier3_1_2)(answer, answer))
        ' Only H33 differs from the answer, so this case shows that the verifier reaches the last
        ' cell of its range.
        Assert.False(Check(Of Verifier3_1_2)(Sheet("優勝記録", Sub(ws) ws.Cell("H33").Value = "2位"), answer))
    End Sub

    Private Shared Function Link(ByVal target As XLHyperlink) As IO.FileInfo
        ' A Nothing target leaves A12 of the first sheet, 優勝集計, with no hyperlink at all.
        ' IsSameCellHyperLink_ComparesAddressAndScreenTip uses this for its no-link cases.
        Return Sheets("優勝集計,優勝記録", Sub(wb) If target IsNot Nothing Then wb.Worksheet(1).Cell("A12").Hyperlink = target)
    End Function

    <Fact>
    Public Sub Verifier3_1_3_ComparesHyperlinkOfA12()
        Dim answer = Link(New XLHyperlink("'優勝記録'!A1"))
        ' The work is a fresh book with the same internal target, and it passes. Changing only the
        ' target cell from A1 to A5 fails.
        Assert.True(Check(Of Verifier3_1_3)(Link(New XLHyperlink("'優勝記録'!A1")), answer))
        Assert.False(Check(Of Verifier3_1_3)(Link(New XLHyperlink("'優勝記録'!A5")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_1_4_ComparesShowFormulas()
        Dim answer = Sheets("優勝集計")
        Assert.True(Check(Of Verifier3_1_4)(answer, answer))
        ' The answer keeps formulas hidden, so turning ShowFormulas on in the work is enough to
        ' fail.
        Assert.False(Check(Of Verifier3_1_4)(Sheet("優勝集計", Sub(ws) ws.ShowFormulas = True), answer))
    End Sub

    ''' <summary>
    ''' names must include 2017年秋大会エントリー, because that sheet is fetched by name. fill runs before
    ''' F16 is written, and F16's bold flag is the only thing the bold argument changes.
    ''' </summary>
    Private Shared Function Entries(ByVal names As String, ByVal bold As Boolean, Optional ByVal fill As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheets(names, Sub(wb)
                                 Dim ws = wb.Worksheet("2017年秋大会エントリー")
                                 fill?.Invoke(ws)
                                 ws.Cell("F16").Value = "16件目"
                                 ws.Cell("F16").Style.Font.Bold = bold
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_1_5_ComparesCopiedSheetAndReadsTheSourceBook()
        ' The source book holds only the entry sheet, under a fixed file name. It goes in as the
        ' fourth argument, and real mode stays off.
        Dim source = Sheets("2017年秋大会エントリー", Nothing, "2017年エントリー_bp.xlsx")
        Dim answer = Entries("優勝集計,2017年秋大会エントリー", True)
        Assert.True(Check(Of Verifier3_1_5)(answer, answer, False, {source}))
        Assert.False(Check(Of Verifier3_1_5)(Entries("優勝集計,2017年秋大会エントリー", False), answer, False, {source}))
        Assert.False(Check(Of Verifier3_1_5)(Entries("2017年秋大会エントリー,優勝集計", True), answer, False, {source}))
        ' Without the source book handed in, it fails.
        Assert.False(Check(Of Verifier3_1_5)(answer, answer))
        ' A cell that the sheet does not store shows its row's style, else its column's.
        Assert.True(Check(Of Verifier3_1_5)(Entries("優勝集計,2017年秋大会エントリー", True, Sub(ws) ws.Range("A1:F1").Style.Font.Bold = True),
                                            Entries("優勝集計,2017年秋大会エントリー", True, Sub(ws) ws.Row(1).Style.Font.Bold = True), False, {source}))
        ' The answer fills all of column F with yellow.
        Dim yellow = Entries("優勝集計,2017年秋大会エントリー", True, Sub(ws) ws.Column("F").Style.Fill.BackgroundColor = XLColor.Yellow)
        ' The work fills only F1:F16, yet it passes. Up to row 16, the last row these sheets use,
        ' every F cell shows yellow either way.
        Assert.True(Check(Of Verifier3_1_5)(Entries("優勝集計,2017年秋大会エントリー", True, Sub(ws) ws.Range("F1:F16").Style.Fill.BackgroundColor = XLColor.Yellow), yellow, False, {source}))
        ' The plain answer fails against the yellow book, so fills are compared and not skipped.
        Assert.False(Check(Of Verifier3_1_5)(answer, yellow, False, {source}))
    End Sub

    ''' <summary>
    ''' A1 always takes title and A1:A6 always turn yellow, while only range gets format. Each test
    ''' therefore varies one of title, format or formatted range.
    ''' </summary>
    Private Shared Function Decades(ByVal title As String, ByVal format As String, ByVal range As String) As IO.FileInfo
        Return Sheet("年代別", Sub(ws)
                                ws.Cell("A1").Value = title
                                ws.Range("A1:A6").Style.Fill.BackgroundColor = XLColor.Yellow
                                ws.Range(range).Style.NumberFormat.Format = format
                            End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_2_1_ComparesTextAndStyleOfA1ToA6()
        Dim answer = Decades("1980年代の売上", "0", "A2")
        Assert.True(Check(Of Verifier3_2_1)(answer, answer))
        Assert.False(Check(Of Verifier3_2_1)(Decades("#REF!", "0", "A2"), answer))
        Assert.False(Check(Of Verifier3_2_1)(Decades("1980年代の売上", "0.0", "A2"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_2_2_ComparesNumberFormatOfB2ToB6AndItsNeighbours()
        ' Red is the yen format that shows negatives in red. The answer puts it on B2:B6 and
        ' leaves the title empty.
        Const Red As String = """¥""#,##0;[Red]""¥""#,##0"
        Dim answer = Decades("", Red, "B2:B6")
        ' The listed yen formats stand for one another.
        Assert.True(Check(Of Verifier3_2_2)(Decades("", """¥""#,##0_);\(""¥""#,##0\)", "B2:B6"), answer))
        ' Stopping at B5 leaves B6 unformatted, and that fails.
        Assert.False(Check(Of Verifier3_2_2)(Decades("", Red, "B2:B5"), answer))
        ' Formatting spread onto B7 is a mistake.
        Assert.False(Check(Of Verifier3_2_2)(Decades("", Red, "B2:B7"), answer))
    End Sub

    Private Shared Function Rule(ByVal range As String) As IO.FileInfo
        ' Every book gets the same rule: a red fill below -10000. So the range is the only
        ' difference between books.
        Return Sheet("年代別", Sub(ws) ws.Range(range).AddConditionalFormat().WhenLessThan(-10000).Fill.SetBackgroundColor(XLColor.Red))
    End Function

    <Fact>
    Public Sub Verifier3_2_3_ComparesConditionalFormatOfG9ToG93AndItsNeighbours()
        Dim answer = Rule("G9:G93")
        Assert.True(Check(Of Verifier3_2_3)(Rule("G9:G93"), answer))
        Assert.False(Check(Of Verifier3_2_3)(Rule("G9:G92"), answer))
        ' A rule spread onto G94 is a mistake.
        Assert.False(Check(Of Verifier3_2_3)(Rule("G9:G94"), answer))
    End Sub

    ''' <summary>Subtotal rows, rows 4 to 30 grouped (and collapsed), a page break under row 31.</summary>
    Private Shared Function Outline(ByVal collapse As Boolean) As IO.FileInfo
        Return Sheet("分類別", Sub(ws)
                                ' Rows 31, 65, 69, 92 and 93 each get a label in D and the same
                                ' SUBTOTAL formula in F. The formula always reads F4:F30, whatever
                                ' row it is on.
                                For Each row In {31, 65, 69, 92, 93}
                                    ws.Cell(row, 4).Value = "集計" & row
                                    ws.Cell(row, 6).FormulaA1 = "SUBTOTAL(9,F4:F30)"
                                Next
                                ws.Rows(4, 30).Group()
                                ' Only a collapsed outline hides rows 4 to 30. The answer is built
                                ' uncollapsed, so a collapsed work fails even when it is sorted.
                                If collapse Then ws.Rows(4, 30).Hide()
                                ' The break goes under row 31, which is the first subtotal row.
                                ws.PageSetup.AddHorizontalPageBreak(31)
                            End Sub)
    End Function

    ''' <summary>A copy with a sort on this key over A4:I91.</summary>
    Private Shared Function Sorted(ByVal file As IO.FileInfo, ByVal key As String) As IO.FileInfo
        ' Edit works on a copy. The SortState goes straight into the first worksheet part's XML,
        ' right after sheetData and ahead of the later elements such as the page breaks. It has
        ' sort range A4:I91 and key as the reference of its single condition.
        Return Edit(file, Sub(d)
                              Dim ws = d.WorkbookPart.WorksheetParts.First().Worksheet
                              ws.InsertAfter(New S.SortState(New S.SortCondition With {.Reference = key}) With {.Reference = "A4:I91"}, ws.GetFirstChild(Of S.SheetData)())
                          End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_2_4_ComparesOutlineSubtotalsSortAndBreaks()
        Dim answer = Outline(False)
        Assert.True(Check(Of Verifier3_2_4)(Sorted(answer, "D4:D91"), answer))
        Assert.False(Check(Of Verifier3_2_4)(answer, answer))
        ' Sorting on column E instead of D fails.
        Assert.False(Check(Of Verifier3_2_4)(Sorted(answer, "E4:E91"), answer))
        Assert.False(Check(Of Verifier3_2_4)(Sorted(Outline(True), "D4:D91"), answer))
    End Sub

    Private Shared Function Fit(ByVal fitted As String, Optional ByVal landscape As Boolean = False) As IO.FileInfo
        Return Sheets("年代別,分類別", Sub(wb)
                                        ' An empty fitted skips fitting. Otherwise the named sheet
                                        ' is fitted to one page wide and one page tall.
                                        If fitted <> "" Then wb.Worksheet(fitted).PageSetup.FitToPages(1, 1)
                                        ' landscape changes only 年代別, the sheet the answer leaves
                                        ' alone.
                                        If landscape Then wb.Worksheet("年代別").PageSetup.PageOrientation = XLPageOrientation.Landscape
                                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_2_5_ComparesFitToPageAndTheOtherSheetsPageSetup()
        Dim answer = Fit("分類別")
        Assert.True(Check(Of Verifier3_2_5)(answer, answer))
        ' Fitting 年代別 instead of 分類別 fails.
        Assert.False(Check(Of Verifier3_2_5)(Fit("年代別"), answer))
        ' The other sheet's page setup changed is a mistake.
        Assert.False(Check(Of Verifier3_2_5)(Fit("分類別", True), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_2_6_ComparesSheetOrderAndAnEmptyReportSheet()
        Const Names As String = "年代別,分類別,売上報告"
        Dim answer = Sheets(Names)
        Assert.True(Check(Of Verifier3_2_6)(answer, answer))
        ' Swapping the first two sheets fails.
        Assert.False(Check(Of Verifier3_2_6)(Sheets("分類別,年代別,売上報告"), answer))
        ' A value left in 売上報告 is a mistake.
        Assert.False(Check(Of Verifier3_2_6)(Sheets(Names, Sub(wb) wb.Worksheet(3).Cell("B3").Value = 5), answer))
        ' A 売上報告 without sheetData holds no values.
        Dim report = Sheets("売上報告")
        ' EditSheet strips every sheetData element from the sheet's part before the check runs.
        Assert.True(Check(Of Verifier3_2_6)(EditSheet(report, Sub(p) p.Worksheet.RemoveAllChildren(Of S.SheetData)()), report))
    End Sub

    ''' <summary>A sheet with a table over this range (headers 列1, 列2...) that change then sets.</summary>
    Private Shared Function WithTable(ByVal sheetName As String, ByVal range As String, Optional ByVal change As Action(Of IXLTable) = Nothing) As IO.FileInfo
        Return Sheet(sheetName, Sub(ws)
                                    ' Headers are written before CreateTable, so the table takes
                                    ' 列1, 列2 and so on as its column names.
                                    Dim header = ws.Range(range).FirstRow()
                                    For i = 1 To header.CellCount()
                                        header.Cell(i).Value = "列" & i
                                    Next
                                    ' Cell(2) of the first column is the first data cell, for
                                    ' example A4 for A3:D20. It holds 東京, the value the
                                    ' Verifier3_3_4 filter keeps.
                                    ws.Range(range).FirstColumn().Cell(2).Value = "東京"
                                    Dim table = ws.Range(range).CreateTable()
                                    ' change runs on the table after it is made, so stripes,
                                    ' totals and filters end up in the table definition.
                                    change?.Invoke(table)
                                End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_3_1_ComparesStyleOfTheTableOverA4ToG86()
        Const Name As String = "営業記録（7月）"
        Dim answer = WithTable(Name, "A4:G86", Sub(t) t.ShowRowStripes = False)
        Assert.True(Check(Of Verifier3_3_1)(answer, answer))
        Assert.False(Check(Of Verifier3_3_1)(WithTable(Name, "A4:G86"), answer))
        Assert.False(Check(Of Verifier3_3_1)(WithTable(Name, "A4:G85", Sub(t) t.ShowRowStripes = False), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_3_2_ComparesTextAndFormulasOfRow33()
        Dim answer = Sheet("6月分集計", Sub(ws) ws.Cell("D33").FormulaA1 = "SUM(D4:D32)")
        Assert.True(Check(Of Verifier3_3_2)(answer, answer))
        Assert.False(Check(Of Verifier3_3_2)(Sheet("6月分集計", Sub(ws) ws.Cell("D33").FormulaA1 = "SUM(D4:D31)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_3_3_ComparesStyleOfTheFirstTable()
        ' Only the totals row separates the answer from a plain table, and the plain table fails.
        Dim answer = WithTable("6月分集計", "A3:D20", Sub(t) t.ShowTotalsRow = True)
        Assert.True(Check(Of Verifier3_3_3)(answer, answer))
        Assert.False(Check(Of Verifier3_3_3)(WithTable("6月分集計", "A3:D20"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_3_4_ComparesFilterOfTheFirstTable()
        Dim answer = WithTable("6月分集計", "A3:D20", Sub(t) t.AutoFilter.Column(1).AddFilter("東京"))
        Assert.True(Check(Of Verifier3_3_4)(answer, answer))
        Assert.False(Check(Of Verifier3_3_4)(WithTable("6月分集計", "A3:D20"), answer))
    End Sub

    ''' <summary>G4:G8 of 営業成績 hold this formula ({0}: the row), boxed when border.</summary>
    Private Shared Function Sums(ByVal formula As String, Optional ByVal border As Boolean = True) As IO.FileInfo
        ' formula is a format string whose {0} becomes the row. "F{0}" gives F4 in row 4 and F8 in
        ' row 8, while a literal F4 stays F4 in every row.
        Return Sheet("営業成績", Sub(ws)
                                 For row = 4 To 8
                                     ws.Cell(row, 7).FormulaA1 = String.Format(formula, row)
                                 Next
                                 If border Then ws.Range("G4:G8").Style.Border.OutsideBorder = XLBorderStyleValues.Thin
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_4_1_ComparesFormulasAndBordersOfG4ToG8()
        Dim answer = Sums("SUMIF(テーブル1[支店名],F{0},テーブル1[売上金額])")
        ' The listed forms with [#All] pass too.
        Assert.True(Check(Of Verifier3_4_1)(Sums("SUMIF(テーブル1[[#All],[支店名]],F{0},テーブル1[売上金額])"), answer))
        Assert.False(Check(Of Verifier3_4_1)(Sums("SUMIF(テーブル1[支店名],F4,テーブル1[売上金額])"), answer))
        Assert.False(Check(Of Verifier3_4_1)(Sums("SUMIF(テーブル1[支店名],F{0},テーブル1[売上金額])", False), answer))
    End Sub

    ''' <summary>A bar chart (or another kind) of these ranges, with this title and value axis content.</summary>
    Private Shared Function Chart(ByVal categories As String, ByVal values As String, Optional ByVal kind As String = "bar", Optional ByVal title As String = "上位5位", Optional ByVal valueAxis As String = "") As String
        ' The result is a bare c:chart element for wrapping in a chartSpace. kind picks the
        ' element: "bar" gives c:barChart and "line" gives c:lineChart. Categories are a string
        ' reference and values a numeric reference, both on 成績上位者. valueAxis is placed raw inside
        ' c:valAx.
        Return $"<c:chart><c:title><c:tx><c:rich><a:p><a:r><a:t>{title}</a:t></a:r></a:p></c:rich></c:tx></c:title><c:plotArea><c:{kind}Chart><c:ser>" &
               $"<c:cat><c:strRef><c:f>成績上位者!{categories}</c:f></c:strRef></c:cat><c:val><c:numRef><c:f>成績上位者!{values}</c:f></c:numRef></c:val>" &
               $"</c:ser></c:{kind}Chart><c:catAx/><c:valAx>{valueAxis}</c:valAx></c:plotArea></c:chart>"
    End Function

    ''' <summary>
    ''' The xdr, a, c and r prefixes are declared here, so the fragments this class builds parse
    ''' once they are wrapped in a chartSpace or wsDr root.
    ''' </summary>
    Private Const Namespaces As String =
        "xmlns:xdr=""http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    ''' <summary>The sheet 成績上位者 with the chart on it, or beside it on the chart sheet 上位5位グラフ.</summary>
    Private Shared Function ChartBook(ByVal chartXml As String, ByVal onChartSheet As Boolean) As IO.FileInfo
        Return Edit(Sheets("成績上位者"),
            Sub(d)
                If Not onChartSheet Then
                    ' With no chart sheet, the chart is drawn on the only sheet, anchored from
                    ' (0,0) to (6,15). Its frame refers to "{chart0}", where the chart-sheet
                    ' branch uses rId1.
                    AddDrawing(d, 0, Anchor(0, 0, 6, 15, ChartFrame("{chart0}")), chartXml)
                    Return
                End If
                ' The chart-sheet branch builds the parts by hand. A chartsheet part owns a
                ' drawing part, and the drawing part owns the chart part.
                Dim part = d.WorkbookPart.AddNewPart(Of ChartsheetPart)()
                Dim drawing = part.AddNewPart(Of DrawingsPart)()
                drawing.AddNewPart(Of ChartPart)("rId1").ChartSpace = New C.ChartSpace($"<c:chartSpace {Namespaces}>{chartXml}</c:chartSpace>")
                drawing.WorksheetDrawing = New Xdr.WorksheetDrawing($"<xdr:wsDr {Namespaces}>{Anchor(0, 0, 9, 20, ChartFrame("rId1"))}</xdr:wsDr>")
                ' The chartsheet's drawing element points at its drawing part by the id the
                ' package assigned.
                part.Chartsheet = New S.Chartsheet(New S.ChartSheetViews(New S.ChartSheetView With {.WorkbookViewId = 0UI}), New S.Drawing With {.Id = part.GetIdOfPart(drawing)})
                ' The chart sheet is appended after 成績上位者, so it is second in tab order. Its
                ' SheetId is fixed at 9, and sheet ids must be unique within a workbook.
                d.WorkbookPart.Workbook.Sheets.Append(New S.Sheet With {.Name = "上位5位グラフ", .SheetId = 9UI, .Id = d.WorkbookPart.GetIdOfPart(part)})
            End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_4_2_ComparesChartKindAndRanges()
        Dim answer = ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8"), False)
        Assert.True(Check(Of Verifier3_4_2)(answer, answer))
        ' A listed range passes too.
        Assert.True(Check(Of Verifier3_4_2)(ChartBook(Chart("$B$8:$B$22", "$D$8:$D$22"), False), answer))
        ' Values taken from column C instead of D fail.
        Assert.False(Check(Of Verifier3_4_2)(ChartBook(Chart("$B$4:$B$8", "$C$4:$C$8"), False), answer))
        ' Replacing strRef with numRef turns the category reference numeric. That fails even
        ' though the ranges still match.
        Assert.False(Check(Of Verifier3_4_2)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8").Replace("strRef", "numRef"), False), answer))
        ' A missing data sheet reads as a sheet without charts.
        Assert.False(Check(Of Verifier3_4_2)(Edit(answer, Sub(d) d.WorkbookPart.Workbook.Sheets.Elements(Of S.Sheet)().First().Name = "データ"), answer))
        ' Real mode reads the answer's chart sheet, and the work's chart where it is.
        Dim realAnswer = ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8"), True)
        ' In real mode, a chart on the data sheet matches an answer whose chart sits on the chart
        ' sheet.
        Assert.True(Check(Of Verifier3_4_2)(answer, realAnswer, True))
        ' A line chart on the chart sheet fails against the bar answer in real mode.
        Assert.False(Check(Of Verifier3_4_2)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8", "line"), True), realAnswer, True))
    End Sub

    ''' <summary>Display units on the value axis, with a label of this text.</summary>
    Private Shared Function Units(ByVal unit As String, ByVal label As String) As String
        ' rot -5400000 is a quarter turn counter-clockwise, counted in sixty-thousandths of a
        ' degree. Body is used in both the label's rich text and its text properties.
        Const Body As String = "<a:bodyPr rot=""-5400000"" vert=""horz""/>"
        Return $"<c:dispUnits><c:builtInUnit val=""{unit}""/><c:dispUnitsLbl><c:tx><c:rich>{Body}<a:p><a:r><a:t>{label}</a:t></a:r></a:p></c:rich></c:tx>" &
               $"<c:txPr>{Body}<a:p/></c:txPr></c:dispUnitsLbl></c:dispUnits>"
    End Function

    <Fact>
    Public Sub Verifier3_4_3_ComparesDisplayUnitsOfTheAxes()
        Dim thousands = Chart("$B$4:$B$8", "$D$4:$D$8", valueAxis:=Units("thousands", "千"))
        Dim answer = ChartBook(thousands, False)
        Assert.True(Check(Of Verifier3_4_3)(answer, answer))
        Assert.False(Check(Of Verifier3_4_3)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8", valueAxis:=Units("millions", "千")), False), answer))
        Assert.False(Check(Of Verifier3_4_3)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8", valueAxis:=Units("thousands", "万")), False), answer))
        ' In real mode, the chart-sheet version as answer accepts the same axis on the data sheet.
        Assert.True(Check(Of Verifier3_4_3)(answer, ChartBook(thousands, True), True))
        ' A label that keeps its default text has no text of its own.
        Dim plain = ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8", valueAxis:="<c:dispUnits><c:builtInUnit val=""thousands""/><c:dispUnitsLbl/></c:dispUnits>"), False)
        Assert.True(Check(Of Verifier3_4_3)(plain, plain))
        ' A label with no text of its own does not match the answer's 千.
        Assert.False(Check(Of Verifier3_4_3)(plain, answer))
    End Sub

    <Fact>
    Public Sub Verifier3_4_4_ComparesTheChartSheetAndTitle()
        Dim answer = ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8"), True)
        Assert.True(Check(Of Verifier3_4_4)(answer, answer))
        ' The same chart on the data sheet instead of a chart sheet fails.
        Assert.False(Check(Of Verifier3_4_4)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8"), False), answer))
        Assert.False(Check(Of Verifier3_4_4)(ChartBook(Chart("$B$4:$B$8", "$D$4:$D$8", title:="上位"), True), answer))
        ' The regex drops the whole c:title element. Its dot does not cross line breaks, but
        ' Chart's output has none.
        Dim untitled = ChartBook(Text.RegularExpressions.Regex.Replace(Chart("$B$4:$B$8", "$D$4:$D$8"), "<c:title>.*</c:title>", ""), True)
        ' A missing title fails on either side, so an untitled answer does not let an
        ' untitled-or-titled work through.
        Assert.False(Check(Of Verifier3_4_4)(untitled, answer))
        Assert.False(Check(Of Verifier3_4_4)(answer, untitled))
    End Sub

    <Fact>
    Public Sub IsSameCellHyperLink_ComparesAddressAndScreenTip()
        Dim answer = Link(New XLHyperlink(New Uri("https://example.com/"), "tip"))
        Assert.True(Check(Of Verifier3_1_3)(Link(New XLHyperlink(New Uri("https://example.com/"), "tip")), answer))
        Assert.False(Check(Of Verifier3_1_3)(Link(New XLHyperlink(New Uri("https://example.com/"), "other")), answer))
        Assert.False(Check(Of Verifier3_1_3)(Link(Nothing), answer))
        Assert.True(Check(Of Verifier3_1_3)(Link(Nothing), Link(Nothing)))
    End Sub

    <Fact>
    Public Sub IsSameTableStyle_ReadsMissingOptionsAsTheirDefaults()
        Dim answer = WithTable("6月分集計", "A3:D20")
        ' without returns an edited copy of answer in which change alters the first table's style
        ' info. This lets a test drop one attribute at a time.
        Dim without = Function(change As Action(Of S.TableStyleInfo)) Edit(answer, Sub(d) change(d.WorkbookPart.WorksheetParts.First().TableDefinitionParts.First().Table.TableStyleInfo))
        ' showColumnStripes="0" is the default; showRowStripes="1" is not.
        Assert.True(Check(Of Verifier3_3_3)(without(Sub(i) i.ShowColumnStripes = Nothing), answer))
        ' Dropping showRowStripes changes the style the verifier reads, while dropping
        ' showColumnStripes leaves it as it was.
        Assert.False(Check(Of Verifier3_3_3)(without(Sub(i) i.ShowRowStripes = Nothing), answer))
    End Sub
End Class
