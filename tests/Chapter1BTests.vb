Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports Core = Zalrovan.Mos.Mos2016.Core

Public Class Chapter1BTests

    ''' <summary>
    ''' The default SpreadsheetML namespace and the r prefix, spliced into each raw XML fragment so
    ''' the SDK parses it in the right namespace.
    ''' </summary>
    Private Const Ns As String = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    ''' <summary>
    ''' The workbook of tasks 1-5: the sheet 移動店舗売上集計 with the table A2:C14 (filter and sort
    ''' given as XML) and the chart sheet 売上集計, which holds pageXml (page setup, header and footer)
    ''' and, as Excel writes it, an absolutely anchored chart whose cNvPr has frameAttributes. With
    ''' textColor, the chart holds a text box whose run has that colour.
    ''' </summary>
    Private Shared Function SalesBook(Optional pageXml As String = "", Optional frameAttributes As String = "", Optional textColor As String = Nothing, Optional filterXml As String = "") As IO.FileInfo
        Dim file = Book(Sub(wb)
            Dim ws = wb.AddWorksheet("移動店舗売上集計")
            ' Rows i = 3 to 14 fill A3:C14 under the header in A2, which gives the table A2:C14.
            ' Even rows are 移動 and odd rows 固定, and 売上 is i*100, e.g. 300 in row 3.
            ws.Cell("A2").InsertTable(Enumerable.Range(3, 12).Select(Function(i) New With {.店舗名 = "店" & i, .店舗種類 = If(i Mod 2 = 0, "移動", "固定"), .売上 = i * 100}))
        End Sub)
        Return Edit(file, Sub(d)
            Dim table = d.WorkbookPart.WorksheetParts.First().TableDefinitionParts.First().Table
            ' With an empty filterXml the table keeps the AutoFilter ClosedXML wrote. Otherwise
            ' that element is replaced by one over A2:C14 holding the given filter and sort XML.
            If filterXml <> "" Then table.AutoFilter = New AutoFilter("<autoFilter " & Ns & " ref=""A2:C14"">" & filterXml & "</autoFilter>")
            ' frameAttributes lands right after name="Chart 1", so it only takes effect when the
            ' frame text has exactly that name.
            Dim chart = AddChartSheet(d, pageXml, ChartFrame("{chart}").Replace("name=""Chart 1""", "name=""Chart 1"" " & frameAttributes))
            ' Without textColor the chart gets no chart drawing part, so it holds no text box.
            If textColor Is Nothing Then Return
            ' The text box spans 10% to 30% of the chart's width and 10% to 20% of its height. Its
            ' single run 移動店舗 is coloured by srgbClr with textColor.
            chart.AddNewPart(Of ChartDrawingPart)().UserShapes = New DocumentFormat.OpenXml.Drawing.Charts.UserShapes(
                "<c:userShapes xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:cdr=""http://schemas.openxmlformats.org/drawingml/2006/chartDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"">" &
                "<cdr:relSizeAnchor><cdr:from><cdr:x>0.1</cdr:x><cdr:y>0.1</cdr:y></cdr:from><cdr:to><cdr:x>0.3</cdr:x><cdr:y>0.2</cdr:y></cdr:to>" &
                "<cdr:sp macro="""" textlink=""""><cdr:nvSpPr><cdr:cNvPr id=""2"" name=""テキスト ボックス 1""/><cdr:cNvSpPr txBox=""1""/></cdr:nvSpPr><cdr:spPr/>" &
                "<cdr:txBody><a:bodyPr/><a:p><a:r><a:rPr lang=""ja-JP""><a:solidFill><a:srgbClr val=""" & textColor & """/></a:solidFill></a:rPr><a:t>移動店舗</a:t></a:r></a:p></cdr:txBody></cdr:sp></cdr:relSizeAnchor></c:userShapes>")
        End Sub)
    End Function

    ''' <summary>Adds the chart sheet 売上集計 with a chart in an absolute anchor around this frame ("{chart}" its id); gives the chart part.</summary>
    Private Shared Function AddChartSheet(d As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument, pageXml As String, frame As String) As ChartPart
        ' Each part is added before the XML that names it is written, because the XML embeds the
        ' relationship ids that GetIdOfPart returns.
        Dim sheetPart = d.WorkbookPart.AddNewPart(Of ChartsheetPart)()
        Dim drawings = sheetPart.AddNewPart(Of DrawingsPart)()
        Dim chart = drawings.AddNewPart(Of ChartPart)()
        chart.ChartSpace = New DocumentFormat.OpenXml.Drawing.Charts.ChartSpace(
            "<c:chartSpace xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart""><c:chart><c:plotArea><c:layout/></c:plotArea></c:chart></c:chartSpace>")
        ' An absolute anchor at the origin with a fixed extent in EMU, with the frame's "{chart}"
        ' replaced by the chart's relationship id.
        drawings.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing(
            "<xdr:wsDr xmlns:xdr=""http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
            "<xdr:absoluteAnchor><xdr:pos x=""0"" y=""0""/><xdr:ext cx=""8666692"" cy=""6299200""/>" & frame.Replace("{chart}", drawings.GetIdOfPart(chart)) & "<xdr:clientData/></xdr:absoluteAnchor></xdr:wsDr>")
        ' pageXml goes between sheetViews and drawing, the order the schema gives chartsheet
        ' children.
        sheetPart.Chartsheet = New Chartsheet("<chartsheet " & Ns & "><sheetViews><sheetView workbookViewId=""0""/></sheetViews>" & pageXml &
                                              "<drawing r:id=""" & sheetPart.GetIdOfPart(drawings) & """/></chartsheet>")
        Dim sheets = d.WorkbookPart.Workbook.Sheets
        ' The sheet id is the count of sheets plus one, and the chart sheet is appended last. In
        ' FitBook it gets id 3 and index 2.
        sheets.Append(New Sheet With {.Name = "売上集計", .SheetId = CUInt(sheets.Count() + 1), .Id = d.WorkbookPart.GetIdOfPart(sheetPart)})
        Return chart
    End Function

    <Fact>
    Public Sub Verifier1_5_1_WantsTheThemeIon()
        ' Only the theme's name is changed, so the test turns on the name alone.
        Dim theme = Function(name As String) Edit(Book(Sub(wb) wb.AddWorksheet("Sheet1")), Sub(d) d.WorkbookPart.ThemePart.Theme.Name = name)
        Dim answer = theme("イオン")
        Assert.True(Check(Of Verifier1_5_1)(theme("イオン"), answer))
        Assert.False(Check(Of Verifier1_5_1)(theme("Office Theme"), answer))
    End Sub

    ''' <summary>The four sheets of the task, those named in hidden hidden.</summary>
    Private Shared Function SheetsBook(ParamArray hidden As String()) As IO.FileInfo
        Return Book(Sub(wb)
            For Each name In {"売上集計", "5月の売上", "6月の売上", "移動店舗売上集計"}
                ' All four sheets exist in this order, and only the names passed in hidden are
                ' hidden.
                wb.AddWorksheet(name).Visibility = If(hidden.Contains(name), XLWorksheetVisibility.Hidden, XLWorksheetVisibility.Visible)
            Next
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_5_2_WantsTheMonthSheetsHiddenAndTheSummariesShown()
        Dim answer = SheetsBook("5月の売上", "6月の売上")
        Assert.True(Check(Of Verifier1_5_2)(SheetsBook("5月の売上", "6月の売上"), answer))
        Assert.False(Check(Of Verifier1_5_2)(SheetsBook("5月の売上"), answer))
        ' Hiding the summary 売上集計 as well fails, just as leaving 6月の売上 shown does.
        Assert.False(Check(Of Verifier1_5_2)(SheetsBook("5月の売上", "6月の売上", "売上集計"), answer))
    End Sub

    ''' <summary>
    ''' colId 1 is the second column, 店舗種類, and the filter keeps only 移動.
    ''' </summary>
    Private Const StoreFilter As String = "<filterColumn colId=""1""><filters><filter val=""移動""/></filters></filterColumn>"

    Private Shared Function SortedBy(key As String) As String
        ' One descending sort condition on the data rows A3:C14, keyed by the given range.
        Return "<sortState ref=""A3:C14""><sortCondition descending=""1"" ref=""" & key & """/></sortState>"
    End Function

    <Fact>
    Public Sub Verifier1_5_3_ComparesTheStoreTypeFilterAndTheSort()
        Dim answer = SalesBook(filterXml:=StoreFilter & SortedBy("C3:C14"))
        ' A filter on another column is not compared, and a sort key anywhere in column C is the same.
        Dim otherFilter = "<filterColumn colId=""0""><filters><filter val=""店""/></filters></filterColumn>"
        Assert.True(Check(Of Verifier1_5_3)(SalesBook(filterXml:=otherFilter & StoreFilter & SortedBy("C7")), answer))
        ' Sorting by column B fails, and the next case has the right sort but no store filter,
        ' which fails too.
        Assert.False(Check(Of Verifier1_5_3)(SalesBook(filterXml:=StoreFilter & SortedBy("B3:B14")), answer))
        Assert.False(Check(Of Verifier1_5_3)(SalesBook(filterXml:=SortedBy("C3:C14")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_4_ComparesTheChartTextBoxAndItsColour()
        Dim answer = SalesBook(textColor:="FF0000")
        Assert.True(Check(Of Verifier1_5_4)(SalesBook(textColor:="FF0000"), answer))
        Assert.False(Check(Of Verifier1_5_4)(SalesBook(textColor:="0000FF"), answer))
        Assert.False(Check(Of Verifier1_5_4)(SalesBook(), answer))
        ' The chart sheet is found in each book by its name.
        Assert.True(Check(Of Verifier1_5_4)(FirstSheetLast(answer), answer))
        ' A theme colour is not the answer's RGB colour.
        Dim themed = Edit(answer, Sub(d)
            ' Swaps the run's RGB colour for a scheme colour while the rest of the text box stays
            ' the same.
            With d.WorkbookPart.ChartsheetParts.First().DrawingsPart.ChartParts.First().ChartDrawingPart.UserShapes
                .InnerXml = .InnerXml.Replace("srgbClr val=""FF0000""", "schemeClr val=""accent2""")
            End With
        End Sub)
        Assert.False(Check(Of Verifier1_5_4)(themed, answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_5_ComparesTheChartSheetFooter()
        ' In the footer &C selects the centre section and &P is the page number; the failing case
        ' puts it in the right section with &R.
        Dim answer = SalesBook("<headerFooter><oddFooter>&amp;C&amp;P</oddFooter></headerFooter>")
        Assert.True(Check(Of Verifier1_5_5)(SalesBook("<headerFooter><oddFooter>&amp;C&amp;P</oddFooter></headerFooter>"), answer))
        Assert.False(Check(Of Verifier1_5_5)(SalesBook("<headerFooter><oddFooter>&amp;R&amp;P</oddFooter></headerFooter>"), answer))
        ' No headerFooter element reads as empty texts.
        Assert.True(Check(Of Verifier1_5_5)(SalesBook(), SalesBook("<headerFooter/>")))
    End Sub

    <Fact>
    Public Sub Verifier1_5_6_ComparesTheChartSheetOrientation()
        ' The pages differ only in orientation; the failing case is portrait.
        Dim landscape = "<pageSetup paperSize=""9"" orientation=""landscape""/>"
        Dim answer = SalesBook(landscape)
        Assert.True(Check(Of Verifier1_5_6)(SalesBook(landscape), answer))
        Assert.False(Check(Of Verifier1_5_6)(SalesBook("<pageSetup paperSize=""9"" orientation=""portrait""/>"), answer))
        ' No page setup prints in portrait.
        Assert.True(Check(Of Verifier1_5_6)(SalesBook(), SalesBook("<pageSetup orientation=""portrait""/>")))
    End Sub

    ''' <summary>The sales workbook whose chart and table carry these alternative texts.</summary>
    Private Shared Function AltTextBook(frameAttributes As String, tableAltText As String) As IO.FileInfo
        ' Picks the worksheet part that holds a table and appends an x14 table extension carrying
        ' the table's alternative text.
        Return Edit(SalesBook(frameAttributes:=frameAttributes),
                    Sub(d) d.WorkbookPart.WorksheetParts.First(Function(p) p.TableDefinitionParts.Any()).TableDefinitionParts.First().Table.Append(New TableExtensionList(
                        "<extLst " & Ns & "><ext uri=""{504A1905-F514-4f6f-8877-14C23A59335A}"" xmlns:x14=""http://schemas.microsoft.com/office/spreadsheetml/2009/9/main""><x14:table altText=""" & tableAltText & """/></ext></extLst>")))
    End Function

    <Fact>
    Public Sub Verifier1_5_7_ComparesTheAlternativeTextsOfChartAndTable()
        Dim answer = AltTextBook("title=""売上グラフ""", "移動店舗")
        Assert.True(Check(Of Verifier1_5_7)(AltTextBook("title=""売上グラフ""", "移動店舗"), answer))
        ' The chart's text may stand in its description instead, or in both.
        Assert.True(Check(Of Verifier1_5_7)(AltTextBook("descr=""売上グラフ""", "移動店舗"), answer))
        Assert.True(Check(Of Verifier1_5_7)(AltTextBook("title=""売上グラフ"" descr=""売上グラフ""", "移動店舗"), answer))
        ' A description is compared with the answer's own, when it has one.
        Assert.True(Check(Of Verifier1_5_7)(AltTextBook("descr=""店舗別""", "移動店舗"), AltTextBook("title=""売上グラフ"" descr=""店舗別""", "移動店舗")))
        Assert.False(Check(Of Verifier1_5_7)(AltTextBook("title=""グラフ""", "移動店舗"), answer))
        ' A different table text fails even when the chart's title matches.
        Assert.False(Check(Of Verifier1_5_7)(AltTextBook("title=""売上グラフ""", "店舗"), answer))
    End Sub

    ''' <summary>The sheet 利用記録 with this formula (its row as {0}) in the column from row 6 to lastRow.</summary>
    Private Shared Function UsageBook(column As String, lastRow As Integer, formula As String) As IO.FileInfo
        Return Book(Sub(wb)
            Dim ws = wb.AddWorksheet("利用記録")
            For row = 6 To lastRow
                ' String.Format puts the row into {0}. Rows 6 to 36 of IfFormula give, e.g.,
                ' IF(G6="あり",$H$3*F6*0.9,$H$3*F6) in H6.
                ws.Cell(column & row).FormulaA1 = String.Format(formula, row)
            Next
        End Sub)
    End Function

    Private Const IfFormula As String = "IF(G{0}=""あり"",$H$3*F{0}*0.9,$H$3*F{0})"

    <Fact>
    Public Sub Verifier1_6_1_AcceptsTheIfFormulaInAnyListedOrder()
        Dim answer = UsageBook("H", 36, IfFormula)
        ' The factors are reordered and still pass. The relative H3 in the next case fails, and so
        ' does stopping at row 35.
        Assert.True(Check(Of Verifier1_6_1)(UsageBook("H", 36, "IF(G{0}=""あり"",0.9*F{0}*$H$3,F{0}*$H$3)"), answer))
        Assert.False(Check(Of Verifier1_6_1)(UsageBook("H", 36, "IF(G{0}=""あり"",H3*F{0}*0.9,H3*F{0})"), answer))
        Assert.False(Check(Of Verifier1_6_1)(UsageBook("H", 35, IfFormula), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_6_2_AcceptsLeftWithOrWithoutItsCount()
        Dim answer = UsageBook("I", 36, "LEFT(B{0})")
        ' LEFT(B6,1) matches the answer's LEFT(B6), while MID(B6,1,1) fails.
        Assert.True(Check(Of Verifier1_6_2)(UsageBook("I", 36, "LEFT(B{0},1)"), answer))
        Assert.False(Check(Of Verifier1_6_2)(UsageBook("I", 36, "MID(B{0},1,1)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_6_3_WantsCountIfOverTheName()
        Dim answer = UsageBook("L", 7, "COUNTIF(性別,K{0})")
        Assert.True(Check(Of Verifier1_6_3)(UsageBook("L", 7, "COUNTIF(性別,K{0})"), answer))
        ' The explicit range $C$6:$C$36 fails in place of the name 性別.
        Assert.False(Check(Of Verifier1_6_3)(UsageBook("L", 7, "COUNTIF($C$6:$C$36,K{0})"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_6_4_WantsAverageIfInRowsSixAndSevenOnly()
        Dim answer = UsageBook("M", 7, "AVERAGEIF(性別,K{0},利用時間)")
        Assert.True(Check(Of Verifier1_6_4)(UsageBook("M", 7, "AVERAGEIF(性別,K{0},利用時間)"), answer))
        ' Row 8 stays as in the answer.
        Assert.False(Check(Of Verifier1_6_4)(UsageBook("M", 8, "AVERAGEIF(性別,K{0},利用時間)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_6_5_ComparesOnlyTheNumberFormatOfM6AndM7()
        Dim formatted = Function(format As String, bold As Boolean) Book(Sub(wb)
            Dim cells = wb.AddWorksheet("利用記録").Range("M6:M7")
            cells.Value = 1.5
            cells.Style.NumberFormat.Format = format
            cells.Style.Font.Bold = bold
        End Sub)
        ' The answer's format shows negatives in red parentheses.
        Dim answer = formatted("0.00_);[Red]\(0.00\)", False)
        ' Any format of the list stands for another, and the font is not compared.
        Assert.True(Check(Of Verifier1_6_5)(formatted("0.00;[Red]0.00", True), answer))
        Assert.True(Check(Of Verifier1_6_5)(formatted("0.00_ ;[Red]\-0.00\ ", False), answer))
        ' A one-decimal format is not one of the accepted formats.
        Assert.False(Check(Of Verifier1_6_5)(formatted("0.0", False), answer))
    End Sub

    Private Const SaleFormula As String = "セール商品一覧[[#This Row],[定価]]*(1-セール商品一覧[[#This Row],[割引率]])"

    ''' <summary>
    ''' The sheet セール商品リスト with the table セール商品一覧 over A4:H26, whose 定価 and セール価格
    ''' columns (F, H) have the column format "#,##0", 割引率 (G) the percent format given, and
    ''' セール価格 the calculated formula given; change changes the sheet first.
    ''' </summary>
    Private Shared Function SaleBook(Optional percent As String = "0%", Optional formula As String = SaleFormula, Optional change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        ' Rows 5 to 26 get their number in A, ブラウン or 白 in D (even rows ブラウン), row*100 in F (e.g.
        ' 500 in row 5) and 0.2 in G. J4:K6 holds 割引 outside the table.
        Dim file = Book(Sub(wb)
            Dim ws = wb.AddWorksheet("セール商品リスト")
            Dim names = {"番号", "商品名", "分類", "色", "在庫", "定価", "割引率", "セール価格"}
            For column = 1 To 8
                ws.Cell(4, column).Value = names(column - 1)
            Next
            For row = 5 To 26
                ws.Cell(row, 1).Value = row
                ws.Cell(row, 4).Value = If(row Mod 2 = 0, "ブラウン", "白")
                ws.Cell(row, 6).Value = row * 100
                ws.Cell(row, 7).Value = 0.2
            Next
            ws.Range("A4:H26").CreateTable("セール商品一覧")
            ws.Range("J4:K6").Value = "割引"
            ' change runs before the SDK edit below, so styles it adds are in place before the
            ' column formats are appended.
            change?.Invoke(ws)
        End Sub)
        Return Edit(file, Sub(d)
            Dim styles = d.WorkbookPart.WorkbookStylesPart.Stylesheet
            If styles.DifferentialFormats Is Nothing Then styles.DifferentialFormats = New DifferentialFormats()
            ' first is the index the first appended dxf gets. With two dxfs already present,
            ' "#,##0" becomes 2 and the percent format 3.
            Dim first = CUInt(styles.DifferentialFormats.ChildElements.Count)
            For Each code In {"#,##0", percent}
                styles.DifferentialFormats.Append(New DifferentialFormat(New NumberingFormat With {.NumberFormatId = 200UI, .FormatCode = code}))
            Next
            ' The columns are taken by position: 5 is 定価 (F), 6 is 割引率 (G) and 7 is セール価格 (H).
            Dim columns = d.WorkbookPart.WorksheetParts.First().TableDefinitionParts.First().Table.TableColumns.Elements(Of TableColumn)().ToList()
            columns(5).DataFormatId = first
            columns(6).DataFormatId = first + 1UI
            columns(7).DataFormatId = first
            columns(7).CalculatedColumnFormula = New CalculatedColumnFormula(formula)
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_7_1_ComparesTheTextsOfA1ToJ26()
        Dim answer = SaleBook()
        Assert.True(Check(Of Verifier1_7_1)(SaleBook(), answer))
        ' D6 is an even row, so it holds ブラウン; changing it to モカ fails.
        Assert.False(Check(Of Verifier1_7_1)(SaleBook(change:=Sub(ws) ws.Cell("D6").Value = "モカ"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_7_2_ComparesTheTextsAndStylesOfJ4ToK6()
        Dim filled As Action(Of IXLWorksheet) = Sub(ws) ws.Range("J4:K6").Style.Fill.BackgroundColor = XLColor.Yellow
        Dim answer = SaleBook(change:=filled)
        Assert.True(Check(Of Verifier1_7_2)(SaleBook(change:=filled), answer))
        ' Without the yellow fill, J4:K6 has the same texts but not the styles, and it fails.
        Assert.False(Check(Of Verifier1_7_2)(SaleBook(), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_7_3_ComparesTheCalculatedColumn()
        Dim answer = SaleBook()
        ' The two factors swapped still pass, while a fixed 0.8 in place of 割引率 fails.
        Assert.True(Check(Of Verifier1_7_3)(SaleBook(formula:="(1-セール商品一覧[[#This Row],[割引率]])*セール商品一覧[[#This Row],[定価]]"), answer))
        Assert.False(Check(Of Verifier1_7_3)(SaleBook(formula:="セール商品一覧[[#This Row],[定価]]*0.8"), answer))
        ' No table over A4:H26.
        Assert.False(Check(Of Verifier1_7_3)(Sheet("セール商品リスト"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_7_4_ComparesTheColumnFormatsAndKeepsTheHeaderStyles()
        Dim answer = SaleBook()
        Assert.True(Check(Of Verifier1_7_4)(SaleBook(), answer))
        ' "0.0%" instead of the answer's "0%" in the percent column fails.
        Assert.False(Check(Of Verifier1_7_4)(SaleBook(percent:="0.0%"), answer))
        ' The formats are right but the header G4 was restyled.
        Assert.False(Check(Of Verifier1_7_4)(SaleBook(change:=Sub(ws) ws.Cell("G4").Style.Font.Italic = True), answer))
        ' No table over A4:H26.
        Assert.False(Check(Of Verifier1_7_4)(Sheet("セール商品リスト"), answer))
        ' The percent column without a column format, or with one that has no number format, fails;
        ' with a cell style that the answer's column lacks, its column format counts.
        Dim column = Function(file As IO.FileInfo, index As Integer, change As Action(Of TableColumn)) EditSheet(file, Sub(p) change(p.TableDefinitionParts.First().Table.TableColumns.Elements(Of TableColumn)().ElementAt(index)))
        ' The percent column loses its column format, index 6 being 割引率.
        Assert.False(Check(Of Verifier1_7_4)(column(SaleBook(), 6, Sub(c) c.DataFormatId = Nothing), answer))
        ' The last dxf appended is the percent one, and emptying it leaves that column format
        ' without a number format.
        Assert.False(Check(Of Verifier1_7_4)(Edit(SaleBook(), Sub(d) d.WorkbookPart.WorkbookStylesPart.Stylesheet.DifferentialFormats.LastChild.RemoveAllChildren()), answer))
        Assert.True(Check(Of Verifier1_7_4)(column(SaleBook(), 6, Sub(c) c.DataCellStyle = "パーセント"), answer))
        ' A price column without a column format has its cells' formats compared.
        Dim prices = SaleBook(change:=Sub(ws) ws.Range("F5:F26").Style.NumberFormat.Format = "#,##0")
        ' F5:F26 carry "#,##0" as cell formats, and the column format is removed on both sides.
        Assert.True(Check(Of Verifier1_7_4)(column(prices, 5, Sub(c) c.DataFormatId = Nothing), prices))
    End Sub

    ' The rules of the Core members that these checkers rest on.

    <Fact>
    Public Sub SpreadsheetDocument_IsVisibleSheet_TakesHiddenVeryHiddenAndMissingSheetsAsNotShown()
        ' 5月の売上 at index 1 is hidden, and index 2, 6月の売上, is set to veryHidden.
        Dim file = Edit(SheetsBook("5月の売上"), Sub(d) d.WorkbookPart.Workbook.Sheets.Elements(Of Sheet)().ElementAt(2).State = SheetStateValues.VeryHidden)
        Using document As New Core.SpreadsheetDocument(file)
            ' Indexes 0 and 3 are shown; 1 is hidden, 2 very hidden and -1 out of range, so all
            ' three read as not shown.
            Assert.Equal({True, False, False, True, False}, {0, 1, 2, 3, -1}.Select(AddressOf document.IsVisibleSheet))
        End Using
    End Sub

    ''' <summary>The worksheets Fit (fitted to one page) and Plain, then the chart sheet 売上集計.</summary>
    Private Shared Function FitBook() As IO.FileInfo
        Return Edit(Book(Sub(wb)
            ' FitToPages(1, 1) fits Fit to one page wide and one tall, while Plain has no fit set.
            wb.AddWorksheet("Fit").PageSetup.FitToPages(1, 1)
            wb.AddWorksheet("Plain")
        End Sub), Sub(d) AddChartSheet(d, "", ChartFrame("{chart}")))
    End Function

    <Fact>
    Public Sub SpreadsheetDocument_IsFitToPage_ReadsWorksheetsAndTakesChartSheetsAsFitted()
        Using document As New Core.SpreadsheetDocument(FitBook())
            ' The chart sheet at index 2 reads as fitted, like Fit.
            Assert.Equal({True, False, True}, {0, 1, 2}.Select(AddressOf document.IsFitToPage))
        End Using
    End Sub

    <Fact>
    Public Sub SpreadsheetDocument_GetTwoCellAncor_GivesTheChartOfAChartSheet()
        Using document As New Core.SpreadsheetDocument(FitBook())
            ' The chart sheet's absolute anchor comes back as one anchor without a from marker,
            ' yet it still holds the graphic frame. Its one chart part is found too.
            Dim anchor = Assert.Single(document.GetTwoCellAncor(2))
            Assert.Null(anchor.FromMarker)
            Assert.NotNull(anchor.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.GraphicFrame)())
            Assert.Single(document.GetChartParts(2))
        End Using
    End Sub

End Class
