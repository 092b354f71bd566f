Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports Zalrovan.Mos.Mos2016.Core
Imports S = DocumentFormat.OpenXml.Spreadsheet

''' <summary>Chapter 5, tasks 5-4 to 5-7.</summary>
Public Class Chapter5BTests

    ''' <summary>
    ''' Builds a one-sheet book named sheetName and attaches chart as its only drawing: a single
    ''' frame from Anchor that names the {chart0} placeholder.
    ''' </summary>
    Private Shared Function ChartBook(ByVal sheetName As String, ByVal chart As String) As IO.FileInfo
        Return Edit(Sheet(sheetName), Sub(d) AddDrawing(d, 0, Anchor(0, 0, 5, 10, ChartFrame("{chart0}")), chart))
    End Function

    ' 5-4-1, 5-4-3: a 3-D pie chart.
    Private Const Pie As String =
        "<c:chart><c:title><c:tx><c:rich><a:bodyPr/><a:p><a:r><a:t>売上</a:t></a:r></a:p></c:rich></c:tx></c:title>" &
        "<c:view3D><c:rotX val=""30""/><c:rotY val=""0""/><c:depthPercent val=""100""/><c:rAngAx val=""0""/></c:view3D>" &
        "<c:floor><c:thickness val=""0""/></c:floor><c:sideWall><c:thickness val=""0""/></c:sideWall><c:backWall><c:thickness val=""0""/></c:backWall>" &
        "<c:plotArea><c:pie3DChart><c:varyColors val=""1""/><c:ser><c:idx val=""0""/><c:order val=""0""/><c:dPt><c:idx val=""0""/><c:bubble3D val=""0""/><c:spPr/></c:dPt>" &
        "<c:cat><c:strRef><c:f>売上集計!$A$4:$A$5</c:f><c:strCache><c:ptCount val=""2""/><c:pt idx=""0""><c:v>東</c:v></c:pt><c:pt idx=""1""><c:v>西</c:v></c:pt></c:strCache></c:strRef></c:cat>" &
        "<c:val><c:numRef><c:f>売上集計!$B$4:$B$5</c:f></c:numRef></c:val></c:ser>" &
        "<c:dLbls><c:showLegendKey val=""0""/><c:showVal val=""1""/><c:showCatName val=""1""/><c:showSerName val=""0""/><c:showPercent val=""0""/><c:showBubbleSize val=""0""/><c:showLeaderLines val=""1""/></c:dLbls>" &
        "</c:pie3DChart></c:plotArea><c:legend><c:legendPos val=""r""/></c:legend></c:chart>"

    ''' <summary>The pie chart, with its first "find" replaced.</summary>
    Private Shared Function PieBook(Optional ByVal find As String = "", Optional ByVal replacement As String = "") As IO.FileInfo
        ' String.Replace throws on an empty search string, so the default empty find returns Pie
        ' untouched. Replace changes every occurrence, and each search string the tests pass
        ' occurs once in Pie.
        Return ChartBook("売上集計", If(find = "", Pie, Pie.Replace(find, replacement)))
    End Function

    ''' <summary>The pie chart without its title.</summary>
    Private Shared Function Untitled() As IO.FileInfo
        ' Pie contains no line breaks, so .* still spans the whole title without Singleline. Being
        ' greedy, it runs to the last </c:title>, and Pie has only one. PieBook then replaces that
        ' exact text with nothing.
        Return PieBook(Text.RegularExpressions.Regex.Match(Pie, "<c:title>.*</c:title>").Value)
    End Function

    <Fact>
    Public Sub Verifier5_4_1_ComparesLegendPlotAreaAndTitle()
        Dim answer = PieBook()
        Assert.True(Check(Of Verifier5_4_1)(PieBook(), answer))
        ' Moving the legend from the right to the bottom fails 5-4-1.
        Assert.False(Check(Of Verifier5_4_1)(PieBook("legendPos val=""r""", "legendPos val=""b"""), answer))
        ' Only the cached category text changes, yet the check fails, so the plot-area comparison
        ' reads the series cache.
        Assert.False(Check(Of Verifier5_4_1)(PieBook("<c:v>西", "<c:v>南"), answer))
        Assert.False(Check(Of Verifier5_4_1)(Untitled(), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_4_2_ComparesTheTextOfA3ToB10()
        ' Each call builds a 売上集計 book that differs only in the text of B10.
        Dim b10 = Function(text As String) Sheet("売上集計", Sub(ws) ws.Cell("B10").Value = text)
        Assert.True(Check(Of Verifier5_4_2)(b10("合計"), b10("合計")))
        Assert.False(Check(Of Verifier5_4_2)(b10("計"), b10("合計")))
    End Sub

    <Fact>
    Public Sub Verifier5_4_3_ComparesThe3DViewPieAndTitleButNotTheLegend()
        Dim answer = PieBook()
        ' The bottom legend that failed 5-4-1 passes here, because 5-4-3 leaves the legend out.
        Assert.True(Check(Of Verifier5_4_3)(PieBook("legendPos val=""r""", "legendPos val=""b"""), answer))
        Assert.False(Check(Of Verifier5_4_3)(PieBook("rotX val=""30""", "rotX val=""20"""), answer))
        ' Changing only the title's text fails.
        Assert.False(Check(Of Verifier5_4_3)(PieBook(">売上<", ">売上高<"), answer))
        Assert.False(Check(Of Verifier5_4_3)(Untitled(), answer))
        ' Turning off value labels fails, so data labels belong to what 5-4-3 compares.
        Assert.False(Check(Of Verifier5_4_3)(PieBook("showVal val=""1""", "showVal val=""0"""), answer))
    End Sub

    ' 5-4-4: a chartex (pareto) chart on 返品理由, whose data Excel keeps in the defined names _xlchart.v1.*.
    Private Const ChartEx As String =
        "<cx:chartSpace xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:cx=""http://schemas.microsoft.com/office/drawing/2014/chartex"">" &
        "<cx:chartData><cx:data id=""0""><cx:strDim type=""cat""><cx:f>_xlchart.v1.0</cx:f></cx:strDim><cx:numDim type=""val""><cx:f>_xlchart.v1.2</cx:f></cx:numDim></cx:data></cx:chartData>" &
        "<cx:chart><cx:title><cx:tx><cx:rich><a:bodyPr/><a:p><a:r><a:t>返品理由</a:t></a:r></a:p></cx:rich></cx:tx></cx:title><cx:plotArea><cx:plotAreaRegion>" &
        "<cx:series layoutId=""clusteredColumn""><cx:tx><cx:txData><cx:f>_xlchart.v1.1</cx:f><cx:v>件数</cx:v></cx:txData></cx:tx><cx:dataId val=""0""/></cx:series>" &
        "<cx:series layoutId=""paretoLine"" ownerIdx=""0""/></cx:plotAreaRegion></cx:plotArea></cx:chart></cx:chartSpace>"

    ''' <summary>
    ''' The defined names _xlchart.v1.0 to v1.2 carry the category, series-name and value ranges
    ''' that ChartEx reads through cx:f. Only the value range varies between calls.
    ''' </summary>
    Private Shared Function ChartExBook(ByVal chart As String, ByVal valueRange As String) As IO.FileInfo
        Return Edit(Sheet("返品理由"),
            Sub(d)
                d.WorkbookPart.Workbook.DefinedNames.Append(New S.DefinedName("返品理由!$A$2:$A$6") With {.Name = "_xlchart.v1.0"},
                    New S.DefinedName("返品理由!$B$1") With {.Name = "_xlchart.v1.1"}, New S.DefinedName(valueRange) With {.Name = "_xlchart.v1.2"})
                ' The drawings part gets an empty WorksheetDrawing with no anchor, and the chartex
                ' part sits beneath it.
                Dim drawings = d.WorkbookPart.WorksheetParts.First().AddNewPart(Of DrawingsPart)()
                drawings.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing()
                ' The raw chartex XML is written straight into the part's stream. The Using block
                ' disposes the writer, which flushes the text before Edit goes on.
                Using writer As New IO.StreamWriter(drawings.AddNewPart(Of ExtendedChartPart)().GetStream())
                    writer.Write(chart)
                End Using
            End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_4_4_ComparesChartExLayoutsAndDataRanges()
        Const Values As String = "返品理由!$B$2:$B$6"
        Dim answer = ChartExBook(ChartEx, Values)
        Assert.True(Check(Of Verifier5_4_4)(ChartExBook(ChartEx, Values), answer))
        ' Values taken from column C instead of B fail.
        Assert.False(Check(Of Verifier5_4_4)(ChartExBook(ChartEx, "返品理由!$C$2:$C$6"), answer))
        ' Replacing the pareto line's layout with boxWhisker fails, so each series layoutId is
        ' compared.
        Assert.False(Check(Of Verifier5_4_4)(ChartExBook(ChartEx.Replace("paretoLine", "boxWhisker"), Values), answer))
        ' The answer names the series without a reference.
        Assert.False(Check(Of Verifier5_4_4)(answer, ChartExBook(ChartEx.Replace("<cx:f>_xlchart.v1.1</cx:f>", ""), Values)))
    End Sub

    <Fact>
    Public Sub Verifier5_5_1_ComparesTheRotationOfThePictureDescribedはさみ()
        ' Builds one picture described はさみ whose xfrm rot takes the given value.
        Dim picture = Function(rotation As Integer) Edit(Sheet("来客数集計"), Sub(d) AddDrawing(d, 0, Anchor(1, 1, 3, 5,
            "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=""3"" name=""Picture 2"" descr=""はさみ""/><xdr:cNvPicPr/></xdr:nvPicPr><xdr:blipFill><a:blip/></xdr:blipFill>" &
            "<xdr:spPr><a:xfrm rot=""" & rotation & """><a:off x=""10"" y=""20""/><a:ext cx=""300"" cy=""200""/></a:xfrm></xdr:spPr></xdr:pic>")))
        ' DrawingML angles count 60000ths of a degree, so 5400000 is a 90-degree turn. An
        ' unrotated picture fails.
        Dim answer = picture(5400000)
        Assert.True(Check(Of Verifier5_5_1)(picture(5400000), answer))
        Assert.False(Check(Of Verifier5_5_1)(picture(0), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_2_ComparesTheHeightsOfRows2To14()
        ' Only row 14's height is set; 30 against 30 passes and 20 against 30 fails.
        Dim rows = Function(height As Double) Sheet("来客数集計", Sub(ws) ws.Row(14).Height = height)
        Assert.True(Check(Of Verifier5_5_2)(rows(30), rows(30)))
        Assert.False(Check(Of Verifier5_5_2)(rows(20), rows(30)))
    End Sub

    <Fact>
    Public Sub Verifier5_5_3_ComparesPrintOptionsWithCentering()
        ' Gridline printing is always on, and only horizontal centring varies.
        Dim gridlines = Function(centered As Boolean) Sheet("来客数集計", Sub(ws) ws.PageSetup.SetShowGridlines(True).SetCenterHorizontally(centered))
        Assert.True(Check(Of Verifier5_5_3)(gridlines(False), gridlines(False)))
        ' A sheet without gridline printing fails. Below, centring where the answer has none fails
        ' too.
        Assert.False(Check(Of Verifier5_5_3)(Sheet("来客数集計"), gridlines(False)))
        Assert.False(Check(Of Verifier5_5_3)(gridlines(True), gridlines(False)))
    End Sub

    <Fact>
    Public Sub Verifier5_5_4_ChecksThePdfInDocumentsByNameAndSize()
        ' SpecialFolder.Personal is the user's Documents folder, where the exported PDFs are
        ' checked.
        Dim documents = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim files = {"e5-5-4.pdf", "e5-5_来客数集計_bp.pdf"}.Select(Function(n) New IO.FileInfo(IO.Path.Combine(documents, n))).ToArray()
        ' Existing copies are read before anything is deleted so that the Finally block can put
        ' them back, whatever the assertions do.
        Dim saved = files.Select(Function(f) If(f.Exists, IO.File.ReadAllBytes(f.FullName), Nothing)).ToArray()
        Dim book1 = Sheet("来客数集計")
        Dim exported = Function(real As Boolean) Check(Of Verifier5_5_4)(book1, book1, real)
        Try
            ' The test starts with neither PDF present, and with no file the check fails.
            Array.ForEach(files, AddressOf FileUtility.DeleteFile)
            Assert.False(exported(False))
            ' New Byte(499999) has 500000 zero bytes, because VB gives the upper bound. Content
            ' plays no part here, only the file name and size.
            IO.File.WriteAllBytes(files(0).FullName, New Byte(499999) {})
            Assert.True(exported(False))
            ' The real exam wants its own file name; a size near Office 365's also passes.
            Assert.False(exported(True))
            ' 237568 bytes under the real exam's own file name pass in real mode.
            IO.File.WriteAllBytes(files(1).FullName, New Byte(237567) {})
            Assert.True(exported(True))
            ' Shrinking e5-5-4.pdf to 300000 bytes fails the non-real check, even though the
            ' real-mode file is still there. Size therefore matters, and the second name does not
            ' count outside real mode.
            IO.File.WriteAllBytes(files(0).FullName, New Byte(299999) {})
            Assert.False(exported(False))
        Finally
            ' A file that was absent beforehand is deleted, and one that existed gets its saved
            ' bytes back.
            For i = 0 To files.Length - 1
                If saved(i) Is Nothing Then FileUtility.DeleteFile(files(i)) Else IO.File.WriteAllBytes(files(i).FullName, saved(i))
            Next
        End Try
    End Sub

    Private Shared Function BarBook(ByVal type As String, ByVal categories As String, ByVal values As String) As IO.FileInfo
        ' type names both the opening and closing element, so the XML stays well formed for either
        ' chart kind. Categories are string references and values are numeric references, both
        ' without caches.
        Return ChartBook("店舗別集計グラフ", "<c:chart><c:plotArea><c:" & type & "><c:barDir val=""col""/><c:ser><c:idx val=""0""/><c:order val=""0""/>" &
            "<c:cat><c:strRef><c:f>" & categories & "</c:f></c:strRef></c:cat><c:val><c:numRef><c:f>" & values & "</c:f></c:numRef></c:val></c:ser></c:" & type & "></c:plotArea></c:chart>")
    End Function

    <Fact>
    Public Sub Verifier5_5_5_ComparesThe3DColumnChartsRangesOrTheListedOnes()
        Dim answer = BarBook("bar3DChart", "来客数集計!$A$4:$A$11", "来客数集計!$C$4:$C$11")
        Assert.True(Check(Of Verifier5_5_5)(answer, answer))
        ' Union references that skip row 8 are accepted as a listed alternative to the full A4:A11
        ' and C4:C11.
        Assert.True(Check(Of Verifier5_5_5)(BarBook("bar3DChart", "(来客数集計!$A$4:$A$7,来客数集計!$A$9:$A$11)", "(来客数集計!$C$4:$C$7,来客数集計!$C$9:$C$11)"), answer))
        Assert.False(Check(Of Verifier5_5_5)(BarBook("bar3DChart", "来客数集計!$A$4:$A$11", "来客数集計!$B$4:$B$11"), answer))
        ' A 2-D barChart over the same ranges fails, so the 3-D kind is required.
        Assert.False(Check(Of Verifier5_5_5)(BarBook("barChart", "来客数集計!$A$4:$A$11", "来客数集計!$C$4:$C$11"), answer))
        ' Numbers as categories.
        Assert.False(Check(Of Verifier5_5_5)(ChartBook("店舗別集計グラフ", "<c:chart><c:plotArea><c:bar3DChart><c:ser><c:cat><c:numRef><c:f>来客数集計!$B$4:$B$11</c:f></c:numRef></c:cat></c:ser></c:bar3DChart></c:plotArea></c:chart>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_6_ComparesTheChartSheetsHeaderAndFooter()
        ' Each call adds a chartsheet part parsed from the given outer XML, with headerFooter
        ' holding the header and footer text.
        Dim chartSheet = Function(headerFooter As String) Edit(Sheet("来客数集計"), Sub(d) d.WorkbookPart.AddNewPart(Of ChartsheetPart)().Chartsheet = New S.Chartsheet(
            "<chartsheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetViews><sheetView workbookViewId=""0""/></sheetViews><headerFooter>" & headerFooter & "</headerFooter></chartsheet>"))
        ' In headerFooter, &C opens the centre section, &A is the sheet name and &P the page
        ' number. &amp; is the XML escape for &.
        Dim answer = chartSheet("<oddHeader>&amp;C&amp;A</oddHeader><oddFooter>&amp;C&amp;P</oddFooter>")
        Assert.True(Check(Of Verifier5_5_6)(answer, answer))
        ' Dropping the footer fails.
        Assert.False(Check(Of Verifier5_5_6)(chartSheet("<oddHeader>&amp;C&amp;A</oddHeader>"), answer))
        ' A book with no chartsheet fails.
        Assert.False(Check(Of Verifier5_5_6)(Sheet("来客数集計"), answer))
    End Sub

    Private Shared Function PrivacyBook(ByVal comment As Boolean, ByVal filterPrivacy As Boolean) As IO.FileInfo
        ' The centre header is always set, so books differ only in the comment and the privacy
        ' flag.
        Dim file = Sheet("来客数集計", Sub(ws)
            ws.PageSetup.Header.Center.AddText("集計")
            If comment Then ws.Cell("A1").Comment.AddText("注意")
        End Sub)
        ' Without the flag, the book is returned as built.
        If Not filterPrivacy Then Return file
        ' Sets filterPrivacy on workbookPr through the Open XML SDK in the built file.
        Return Edit(file, Sub(d) d.WorkbookPart.Workbook.WorkbookProperties.FilterPrivacy = True)
    End Function

    <Fact>
    Public Sub Verifier5_5_7_NeedsFilterPrivacyAndKeepsCommentsAndHeaders()
        Dim answer = PrivacyBook(True, True)
        Assert.True(Check(Of Verifier5_5_7)(PrivacyBook(True, True), answer))
        Assert.False(Check(Of Verifier5_5_7)(PrivacyBook(True, False), answer))
        ' Dropping the comment fails even with the flag set, so the comment must survive as well
        ' as the header.
        Assert.False(Check(Of Verifier5_5_7)(PrivacyBook(False, True), answer))
    End Sub

    Private Shared Function SaleBook(ByVal widthOfC As Double?, ByVal b2 As String) As IO.FileInfo
        Return Sheet("セール商品リスト", Sub(ws)
            ' Nothing leaves column C at its default width.
            If widthOfC.HasValue Then ws.Column("C").Width = widthOfC.Value
            ws.Cell("B2").Value = b2
            ' G25 is filled in every book; it is the far corner of the A3:G25 range that
            ' Verifier5_6_1 compares.
            ws.Cell("G25").Value = 980
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_6_1_ComparesColumnWidthsB2AndA3ToG25()
        Dim answer = SaleBook(20, "セール")
        Assert.True(Check(Of Verifier5_6_1)(SaleBook(20, "セール"), answer))
        ' Only B2's text differs, and that fails.
        Assert.False(Check(Of Verifier5_6_1)(SaleBook(20, "特売"), answer))
    End Sub

    Private Shared Function CouponBook(ByVal formula As String, ByVal format As String, Optional ByVal boldE1 As Boolean = False) As IO.FileInfo
        Return Sheet("クーポンコード発行用", Sub(ws)
            ws.Cell("F1").FormulaA1 = formula
            ws.Cell("F1").Style.NumberFormat.Format = format
            ' E1 is bold only when asked, which gives the mistake check a neighbouring cell to
            ' compare.
            ws.Cell("E1").Style.Font.Bold = boldE1
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_6_2_ComparesTheFormulaAndNumberFormatOfF1()
        ' Excel writes the listed "0_ ;[Red]\-0\" with a space; a listed format may stand for another.
        Dim answer = CouponBook("SUM(A2:A9)", "0_ ;[Red]\-0\ ")
        ' A candidate format of 0;[Red]0 is accepted against the answer's spaced format.
        Assert.True(Check(Of Verifier5_6_2)(CouponBook("SUM(A2:A9)", "0;[Red]0"), answer))
        Assert.False(Check(Of Verifier5_6_2)(CouponBook("SUM(A2:A8)", "0;[Red]0"), answer))
        ' A plain 0.0 format fails even though the formula matches.
        Assert.False(Check(Of Verifier5_6_2)(CouponBook("SUM(A2:A9)", "0.0"), answer))
        ' The mistake check: E1 formatted otherwise.
        Assert.False(Check(Of Verifier5_6_2)(CouponBook("SUM(A2:A9)", "0;[Red]0", True), answer))
    End Sub

    ''' <summary>I3:I61 filled with this R1C1 formula.</summary>
    Private Shared Function CodeBook(ByVal formula As String) As IO.FileInfo
        ' R1C8 is the fixed cell H1 and RC[-1] is the same row one column to the left. I3
        ' therefore gets H1 times H3, and I61 gets H1 times H61, from one text across the whole
        ' range.
        Return Sheet("クーポンコード発行用", Sub(ws) ws.Range("I3:I61").FormulaR1C1 = formula)
    End Function

    <Fact>
    Public Sub Verifier5_6_3_ComparesTheFormulasOfI3ToI61()
        Assert.True(Check(Of Verifier5_6_3)(CodeBook("R1C8*RC[-1]"), CodeBook("R1C8*RC[-1]")))
        ' RC[-2] points at column G instead of H and fails.
        Assert.False(Check(Of Verifier5_6_3)(CodeBook("R1C8*RC[-2]"), CodeBook("R1C8*RC[-1]")))
    End Sub

    <Fact>
    Public Sub Verifier5_6_4_NeedsAVerticalSplitAtTheAnswersCell()
        ' Excel writes no ySplit for frozen columns.
        Dim pane = Function(ySplit As DocumentFormat.OpenXml.DoubleValue, topLeftCell As String) Edit(Sheet("クーポンコード発行用"),
            Sub(d) d.WorkbookPart.WorksheetParts.First().Worksheet.SheetViews.GetFirstChild(Of S.SheetView)().Pane =
                New S.Pane With {.VerticalSplit = 2, .HorizontalSplit = ySplit, .TopLeftCell = topLeftCell, .State = S.PaneStateValues.Frozen})
        ' VerticalSplit 2 freezes columns A and B, so the first scrollable cell is C1. Nothing
        ' leaves HorizontalSplit unset.
        Dim answer = pane(Nothing, "C1")
        Assert.True(Check(Of Verifier5_6_4)(pane(Nothing, "C1"), answer))
        ' The same split with D1 as the top-left cell fails.
        Assert.False(Check(Of Verifier5_6_4)(pane(Nothing, "D1"), answer))
        ' Adding a horizontal split with C2 as the top-left cell fails.
        Assert.False(Check(Of Verifier5_6_4)(pane(1, "C2"), answer))
    End Sub

    Private Shared Function ResultsBook(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("営業成績", Sub(ws)
            ' E1:H1 gets a light-blue fill and E9:H9 gets 14-point text, and change runs after
            ' these labels.
            ws.Range("E1:H1").Style.Fill.BackgroundColor = XLColor.LightBlue
            ws.Range("E9:H9").Style.Font.FontSize = 14
            ws.Cell("E1").Value = "上位"
            ws.Cell("E9").Value = "下位"
            ws.Cell("F10").Value = "氏名"
            change?.Invoke(ws)
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_7_1_ComparesRows1And9OfEToHAndKeepsF2AndF10()
        Assert.True(Check(Of Verifier5_7_1)(ResultsBook(), ResultsBook()))
        ' A font colour on H9 fails, so formats across row 9 are compared.
        Assert.False(Check(Of Verifier5_7_1)(ResultsBook(Sub(ws) ws.Cell("H9").Style.Font.FontColor = XLColor.Red), ResultsBook()))
        ' Changing F10's text fails, so F10 is kept as well as the formats.
        Assert.False(Check(Of Verifier5_7_1)(ResultsBook(Sub(ws) ws.Cell("F10").Value = "名前"), ResultsBook()))
    End Sub

    ''' <summary>A sheet whose range holds a table (headers, then numbers) in this style, then changed by change.</summary>
    Private Shared Function TableBook(ByVal sheetName As String, ByVal range As String, Optional ByVal theme As String = "TableStyleMedium2", Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet(sheetName, Sub(ws)
            Dim cells = ws.Range(range)
            For Each cell In cells.Cells()
                ' The header row gets 列 plus the column number, and every other cell gets its row
                ' number; for F3:G7, F3 holds 列6 and G5 holds 5. CObj gives both branches of If a
                ' common Object type, so headers stay text and the rest stay numbers.
                cell.Value = If(cell.Address.RowNumber = cells.FirstRow().RowNumber(), CObj("列" & cell.Address.ColumnNumber), cell.Address.RowNumber)
            Next
            ' The style is looked up by name, and TableStyleMedium2 is the default.
            cells.CreateTable().Theme = XLTableTheme.FromName(theme)
            change?.Invoke(ws)
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_7_2_ComparesTheStyleOfTheTableOnF3ToG7()
        Dim answer = TableBook("営業成績", "F3:G7")
        Assert.True(Check(Of Verifier5_7_2)(answer, answer))
        ' Another table style over the same range fails.
        Assert.False(Check(Of Verifier5_7_2)(TableBook("営業成績", "F3:G7", "TableStyleMedium9"), answer))
        ' A table one row longer fails, so the table's range is compared as well.
        Assert.False(Check(Of Verifier5_7_2)(TableBook("営業成績", "F3:G8"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_7_3_ComparesTableStyleWidthsAndCellsOfA1ToD23()
        ' Builds a TableStyleLight9 table over A3:D23, with column B's width and F1's text given.
        Dim lower = Function(widthOfB As Double, f1 As String) TableBook("成績下位者", "A3:D23", "TableStyleLight9", Sub(ws)
            ws.Column("B").Width = widthOfB
            ws.Cell("F1").Value = f1
        End Sub)
        Dim answer = lower(15, "下位")
        ' A width 0.4 wider than the answer's passes, while one 1 wider fails.
        Assert.True(Check(Of Verifier5_7_3)(lower(15.4, "下位"), answer))
        Assert.False(Check(Of Verifier5_7_3)(lower(16, "下位"), answer))
        ' F1's text lies outside the table yet is compared.
        Assert.False(Check(Of Verifier5_7_3)(lower(15, "上位"), answer))
        ' A width stored on one side only is compared with the other's default width.
        Dim widerA = TableBook("成績下位者", "A3:D23", "TableStyleLight9", Sub(ws) ws.Column("A").Width = ws.ColumnWidth + 0.4)
        ' Column A is widened by 0.4 over the sheet default on one side only, and it still passes.
        Assert.True(Check(Of Verifier5_7_3)(widerA, TableBook("成績下位者", "A3:D23", "TableStyleLight9")))
    End Sub

    Private Shared Function WithSortState(ByVal file As IO.FileInfo) As IO.FileInfo
        Return Edit(file, Sub(d)
            Dim table = d.WorkbookPart.WorksheetParts.First().TableDefinitionParts.First().Table
            ' The sort state goes right after autoFilter, where the table schema puts sortState.
            ' It sorts D3:D6 descending over data rows A3:D6, below the header in row 2.
            table.InsertAfter(New S.SortState(New S.SortCondition() With {.Reference = "D3:D6", .Descending = True}) With {.Reference = "A3:D6"}, table.AutoFilter)
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_7_4_ComparesFilterAndSortStateOrElseTheSortedValues()
        Dim answer = TableBook("成績上位者", "A2:D6")
        Assert.True(Check(Of Verifier5_7_4)(answer, answer))
        ' A filter on the first column for the value 3 fails.
        Assert.False(Check(Of Verifier5_7_4)(TableBook("成績上位者", "A2:D6", , Sub(ws) ws.Tables.First().AutoFilter.Column(1).AddFilter(3)), answer))
        ' Another sort state passes when A3:D23 holds the answer's values.
        Assert.True(Check(Of Verifier5_7_4)(WithSortState(answer), answer))
        ' With B3 set to 0, the same sort state fails, because the values no longer match the
        ' answer's.
        Assert.False(Check(Of Verifier5_7_4)(WithSortState(TableBook("成績上位者", "A2:D6", , Sub(ws) ws.Cell("B3").Value = 0)), answer))
    End Sub

End Class
