Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports A = DocumentFormat.OpenXml.Drawing
Imports Ch = DocumentFormat.OpenXml.Drawing.Charts

''' <summary>
''' Each test builds a work book and an answer book in memory, then asserts the Boolean that
''' Check(Of V) returns for one verifier type. The True cases change only what the verifier should
''' ignore. The False cases change exactly the part it compares, so together they show the range or
''' property that each verifier reads.
''' </summary>
Public Class Chapter4Tests

    ''' <summary>Text "R{row}C{column}" in every cell of the block from A1.</summary>
    Private Shared Sub Fill(ByVal ws As IXLWorksheet, ByVal rows As Integer, ByVal columns As Integer)
        ' Rows and columns count from 1, so Fill(ws, 24, 10) writes A1:J24 and puts "R3C2" in B3.
        ' Zero rows or columns leave the sheet empty.
        For r = 1 To rows
            For c = 1 To columns
                ' The text in each cell is unique, so a change to any one cell makes the two books
                ' differ in that cell only.
                ws.Cell(r, c).Value = "R" & r & "C" & c
            Next
        Next
    End Sub

    ''' <summary>A book of one sheet whose drawing holds these anchors and charts (see Books.AddDrawing).</summary>
    Private Shared Function Drawn(ByVal sheetName As String, ByVal anchors As String, ByVal ParamArray charts() As String) As IO.FileInfo
        Return Edit(Book(Sub(wb) wb.AddWorksheet(sheetName)), Sub(d) AddDrawing(d, 0, anchors, charts))
    End Function

    ''' <summary>
    ''' One chart frame anchor whose chart is the {chart0} reference, shared by the chart builders.
    ''' Concatenating it twice gives a drawing with two frames, as the column chart test does.
    ''' </summary>
    Private Shared ReadOnly Frame As String = Anchor(0, 0, 8, 15, ChartFrame("{chart0}"))

    Private Shared Function FirstSheet(ByVal d As SpreadsheetDocument) As S.Worksheet
        ' Reads the worksheet element of the first worksheet part. The callers edit books built
        ' around one named sheet, so this is the sheet under test.
        Return d.WorkbookPart.WorksheetParts.First().Worksheet
    End Function

    ''' <summary>A copy of the book whose first chart has its n-th T (from 0) replaced by this element, or removed for Nothing.</summary>
    Private Shared Function ChartWith(Of T As DocumentFormat.OpenXml.OpenXmlElement)(ByVal file As IO.FileInfo, ByVal n As Integer, ByVal element As DocumentFormat.OpenXml.OpenXmlElement) As IO.FileInfo
        Return Edit(file, Sub(d)
                              ' n counts from 0 in document order over every descendant of type T
                              ' in the chart space, nested ones included. ElementAt throws when
                              ' fewer than n + 1 such elements exist, so each caller must pick an
                              ' index that the built XML has.
                              Dim old = d.WorkbookPart.WorksheetParts.First().DrawingsPart.ChartParts.First().ChartSpace.Descendants(Of T)().ElementAt(n)
                              ' ReplaceChild puts the new element where the old one stood, which
                              ' keeps the schema order of its siblings. Remove drops the old
                              ' element with all of its children.
                              If element Is Nothing Then old.Remove() Else old.Parent.ReplaceChild(element, old)
                          End Sub)
    End Function

    <Fact>
    Public Sub Verifier4_1_1_ComparesTheTableButB3ToH3()
        Dim answer = Filled("中央町注文数", 24, 10)
        Assert.True(Check(Of Verifier4_1_1)(Filled("中央町注文数", 24, 10, "C3"), answer))
        Assert.True(Check(Of Verifier4_1_1)(Filled("中央町注文数", 24, 10, "J24"), answer))
        Assert.False(Check(Of Verifier4_1_1)(Filled("中央町注文数", 24, 10, "I24"), answer))
    End Sub

    ''' <summary>
    ''' Every column from A to J is set to width 12. change (Nothing for none) then alters the built
    ''' sheet, so a test can move one column away from the answer.
    ''' </summary>
    Private Shared Function Widths(ByVal change As Action(Of IXLWorksheet)) As IO.FileInfo
        Return Sheet("中央町注文数", Sub(ws) ws.Columns("A:J").Width = 12, change)
    End Function

    <Fact>
    Public Sub Verifier4_1_2_ComparesWidthsOfAToJ()
        Dim answer = Widths(Nothing)
        ' Column K lies outside A:J, so width 30 there passes. J at 13 against 12 fails, so even a
        ' difference of one unit counts.
        Assert.True(Check(Of Verifier4_1_2)(Widths(Sub(ws) ws.Column("K").Width = 30), answer))
        Assert.False(Check(Of Verifier4_1_2)(Widths(Sub(ws) ws.Column("J").Width = 13), answer))
    End Sub

    ''' <summary>A book with the sheets 緑町注文数 and this one, whose A3 reads 緑町 and links to link (Nothing: no link).</summary>
    Private Shared Function Linked(ByVal sheetName As String, Optional ByVal link As String = "'緑町注文数'!A1", Optional ByVal tip As String = Nothing) As IO.FileInfo
        Return Book(Sub(wb)
                        wb.AddWorksheet("緑町注文数")
                        ' 緑町注文数 is added first, so the sheet under test is always the second one,
                        ' and only its A3 gets the text and the link.
                        Dim cell = wb.AddWorksheet(sheetName).Cell("A3")
                        cell.Value = "緑町"
                        If link IsNot Nothing Then cell.Hyperlink = New XLHyperlink(link, tip)
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier4_1_3_ComparesA3AndItsLink_InRealModeOnAnySheetOfItsOwn()
        ' In the default mode the work and the answer share the sheet name 注文数分析.
        Dim answer = Linked("注文数分析")
        Assert.True(Check(Of Verifier4_1_3)(Linked("注文数分析"), answer))
        Assert.False(Check(Of Verifier4_1_3)(Linked("注文数分析", Nothing), answer))
        Dim realAnswer = Linked("緑町注文数分析")
        ' True as the third argument selects real mode. There the work's own sheet 集計 is compared
        ' with the answer's 緑町注文数分析, although the names differ.
        Assert.True(Check(Of Verifier4_1_3)(Linked("集計"), realAnswer, True))
        ' The link now targets B1 instead of A1 and fails, so the link address is compared, not
        ' just whether a link exists.
        Assert.False(Check(Of Verifier4_1_3)(Linked("集計", "'緑町注文数'!B1"), realAnswer, True))
        ' Only the two order sheets: no sheet of its own to check.
        Assert.False(Check(Of Verifier4_1_3)(Linked("中央町注文数"), realAnswer, True))
    End Sub

    <Fact>
    Public Sub Verifier4_1_4_ComparesTheTabColour()
        ' tab builds a book of one sheet with this tab colour, so the two books differ only in the
        ' colour.
        Dim tab = Function(color As XLColor) Sheet("緑町注文数分析", Sub(ws) ws.SetTabColor(color))
        Assert.True(Check(Of Verifier4_1_4)(tab(XLColor.Green), tab(XLColor.Green)))
        Assert.False(Check(Of Verifier4_1_4)(tab(XLColor.Red), tab(XLColor.Green)))
    End Sub

    <Fact>
    Public Sub Verifier4_1_5_NeedsEverySheetFittedToAPage()
        ' 緑町注文数 is always fitted to one page wide and one tall. second decides whether 中央町注文数 is
        ' fitted too, so fitted(False) leaves one sheet unfitted.
        Dim fitted = Function(second As Boolean) Book(Sub(wb)
                                                           wb.AddWorksheet("緑町注文数").PageSetup.FitToPages(1, 1)
                                                           Dim ws = wb.AddWorksheet("中央町注文数")
                                                           If second Then ws.PageSetup.FitToPages(1, 1)
                                                       End Sub)
        Assert.True(Check(Of Verifier4_1_5)(fitted(True), fitted(True)))
        Assert.False(Check(Of Verifier4_1_5)(fitted(False), fitted(True)))
        ' A page setup without the fit flag.
        Assert.False(Check(Of Verifier4_1_5)(EditSheet(fitted(True), Sub(p) p.Worksheet.SheetProperties.PageSetupProperties.FitToPage = Nothing), fitted(True)))
    End Sub

    ''' <summary>
    ''' The book of tasks 4-2: a data bar on C8:N8 and a rule on C4:N14, sparklines in O3:O14 and
    ''' (columns) O15, columns B:N grouped.
    ''' </summary>
    Private Shared Function Members(Optional ByVal change As Action(Of IXLWorksheet) = Nothing, Optional ByVal barColor As String = "#638EC6") As IO.FileInfo
        ' The cells hold (r * c) Mod 7 - 3, which ranges from -3 to 3. For C3, r = 3 and c = 3
        ' give 9 Mod 7 = 2, and 2 - 3 = -1, so the less-than-zero rule has cells to mark.
        Return Sheet("会員数増減", Sub(ws)
                                  For r = 3 To 15
                                      For c = 3 To 14
                                          ws.Cell(r, c).Value = (r * c) Mod 7 - 3
                                      Next
                                  Next
                                  ' The bar runs from the lowest to the highest value. Its colour
                                  ' comes from the HTML hex barColor, so a test can vary the
                                  ' colour alone.
                                  ws.Range("C8:N8").AddConditionalFormat().DataBar(XLColor.FromHtml(barColor)).LowestValue().HighestValue()
                                  ws.Range("C4:N14").AddConditionalFormat().WhenLessThan(0).Fill.SetBackgroundColor(XLColor.Red)
                                  ' This makes two groups: O3:O14 over C3:N14 and O15 over
                                  ' C15:N15. Only the second is set to the column type, and that
                                  ' group is the one Verifier4_2_4 reads.
                                  ws.SparklineGroups.Add("O3:O14", "C3:N14")
                                  ws.SparklineGroups.Add("O15", "C15:N15").SetType(XLSparklineType.Column)
                                  ' B:N form one outline level. Later tests nest a group inside it
                                  ' or collapse it.
                                  ws.Columns("B:N").Group()
                              End Sub, change)
    End Function

    <Fact>
    Public Sub Verifier4_2_1_CountsConditionalFormats()
        Dim answer = Members()
        ' The count ignores the bar colour, so a red bar passes. A third format on C3:N3 fails.
        Assert.True(Check(Of Verifier4_2_1)(Members(barColor:="#FF0000"), answer))
        Assert.False(Check(Of Verifier4_2_1)(Members(Sub(ws) ws.Range("C3:N3").AddConditionalFormat().WhenEquals(0).Font.SetBold()), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_2_ComparesTheDataBarAndTheRules()
        Dim answer = Members()
        Assert.True(Check(Of Verifier4_2_2)(Members(), answer))
        Assert.False(Check(Of Verifier4_2_2)(Members(barColor:="#FF0000"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_3_ComparesTheSparklinesOfO3ToO14()
        Dim answer = Members()
        ' Removing the sparkline in O14 fails 4-2-3 but still passes 4-2-4, which looks only at
        ' O15.
        Dim lessO14 = Members(Sub(ws) ws.SparklineGroups.Remove(ws.Cell("O14")))
        Assert.True(Check(Of Verifier4_2_3)(Members(), answer))
        Assert.False(Check(Of Verifier4_2_3)(lessO14, answer))
        Assert.True(Check(Of Verifier4_2_4)(lessO14, answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_4_ComparesTheSparklineOfO15()
        Dim answer = Members()
        ' O15 is rebuilt as a group of its own without SetType. It is a line sparkline again,
        ' against the answer's column.
        Dim lineO15 = Members(Sub(ws)
                                  ws.SparklineGroups.Remove(ws.Cell("O15"))
                                  ws.SparklineGroups.Add("O15", "C15:N15")
                              End Sub)
        Assert.True(Check(Of Verifier4_2_4)(Members(), answer))
        Assert.False(Check(Of Verifier4_2_4)(lineO15, answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_5_ComparesTheColumnOutline()
        Dim answer = Members()
        Assert.True(Check(Of Verifier4_2_5)(Members(), answer))
        Assert.False(Check(Of Verifier4_2_5)(Members(Sub(ws) ws.Columns("B:N").Ungroup()), answer))
    End Sub

    <Fact>
    Public Sub IsSameOutlineLevel_ComparesLevelAndCollapse()
        Dim answer = Members()
        ' Grouping C:D inside B:N raises the outline level of those two columns. Collapse keeps
        ' the levels but changes the collapsed state. Both fail, so the level and the collapse are
        ' both compared.
        Assert.False(Check(Of Verifier4_2_5)(Members(Sub(ws) ws.Columns("C:D").Group()), answer))
        Assert.False(Check(Of Verifier4_2_5)(Members(Sub(ws) ws.Columns("B:N").Collapse()), answer))
    End Sub

    <Fact>
    Public Sub IsSameSparkLine_ReadsRangesWithoutDollarsOrQuotesAndComparesShownPoints()
        Dim answer = Members()
        Dim quoted = Edit(Members(), Sub(d)
                                         For Each line In FirstSheet(d).Descendants(Of DocumentFormat.OpenXml.Office2010.Excel.Sparkline)()
                                             ' Rewrites a formula such as 会員数増減!C3:N3 to
                                             ' '会員数増減'!$C$3:$N$3, quoting the sheet name and
                                             ' making both ends absolute. The check must read both
                                             ' forms as the same range.
                                             line.Formula.Text = line.Formula.Text.Replace("会員数増減!C", "'会員数増減'!$C$").Replace(":N", ":$N$")
                                         Next
                                     End Sub)
        Assert.True(Check(Of Verifier4_2_3)(quoted, answer))
        ' High-point markers on the group of O3 change what is shown but no range, and the check
        ' still fails.
        Assert.False(Check(Of Verifier4_2_3)(Members(Sub(ws) ws.SparklineGroups.GetSparkline(ws.Cell("O3")).SparklineGroup.SetShowMarkers(XLSparklineMarkers.HighPoint)), answer))
    End Sub

    <Fact>
    Public Sub IsSameConditionalFormatting_ComparesTheExtensionListRulesToo()
        ' Only the Gradient flag of the first Office 2010 extension data bar changes, and the main
        ' conditional formatting stays as built. The failure therefore shows that the extension
        ' list rules are compared.
        Dim solid = Edit(Members(), Sub(d) FirstSheet(d).Descendants(Of DocumentFormat.OpenXml.Office2010.Excel.DataBar)().First().Gradient = False)
        Assert.False(Check(Of Verifier4_2_2)(solid, Members()))
    End Sub

    ''' <summary>A line chart of one series (c:style, line and marker colours) whose style part, when given, has this id.</summary>
    Private Shared Function Temperatures(ByVal color As String, Optional ByVal style As String = "2", Optional ByVal stylePartId As String = Nothing) As IO.FileInfo
        ' The same {color} is used for the line and for the marker fill. style sets c:style, so
        ' each test can vary one of the two.
        Dim chart = Drawn("気温グラフ", Frame, $"<c:style val=""{style}""/><c:chart><c:plotArea><c:lineChart><c:grouping val=""standard""/><c:ser><c:idx val=""0""/><c:order val=""0""/>" &
                          $"<c:spPr><a:ln><a:solidFill><a:schemeClr val=""{color}""/></a:solidFill></a:ln></c:spPr><c:marker><c:symbol val=""circle""/><c:spPr><a:solidFill><a:schemeClr val=""{color}""/></a:solidFill>" &
                          "<a:ln><a:noFill/></a:ln></c:spPr></c:marker></c:ser><c:axId val=""1""/><c:axId val=""2""/></c:lineChart></c:plotArea></c:chart>")
        ' Without a stylePartId the book has no chart style part.
        If stylePartId Is Nothing Then Return chart
        Return Edit(chart, Sub(d)
                               ' The chart style part goes under the first chart's part, and only
                               ' its root element with the id attribute is written.
                               Dim part = d.WorkbookPart.WorksheetParts.First().DrawingsPart.ChartParts.First().AddNewPart(Of ChartStylePart)()
                               ' Using disposes the writer before the stream, which flushes the
                               ' XML into the part before the edit ends.
                               Using stream = part.GetStream(), writer As New IO.StreamWriter(stream)
                                   writer.Write($"<cs:chartStyle xmlns:cs=""http://schemas.microsoft.com/office/drawing/2012/chartStyle"" id=""{stylePartId}""/>")
                               End Using
                           End Sub)
    End Function

    <Fact>
    Public Sub Verifier4_4_4_ComparesChartStyleAndSeriesColours()
        ' The answer uses scheme colour accent2 and chart style 2. The next two cases change only
        ' one of them.
        Dim answer = Temperatures("accent2")
        Assert.True(Check(Of Verifier4_4_4)(Temperatures("accent2"), answer))
        Assert.False(Check(Of Verifier4_4_4)(Temperatures("accent1"), answer))
        Assert.False(Check(Of Verifier4_4_4)(Temperatures("accent2", "3"), answer))
        ' A line in an RGB colour, a marker without fill.
        Assert.False(Check(Of Verifier4_4_4)(ChartWith(Of A.SchemeColor)(answer, 0, New A.RgbColorModelHex() With {.Val = "FF0000"}), answer))
        ' Index 1 of SolidFill is the marker's fill (index 0 is the line's), and it is replaced by
        ' noFill.
        Assert.False(Check(Of Verifier4_4_4)(ChartWith(Of A.SolidFill)(answer, 1, New A.NoFill()), answer))
    End Sub

    ''' <summary>The book of tasks 4-5-1 to 4-5-3: formulas in F3:F22 and (percent) I3:I22.</summary>
    Private Shared Function Grades(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("成績最優秀者", Sub(ws)
                                    For r = 3 To 22
                                        ' Each row r gets F = D/E and I = H/D. ClosedXML's
                                        ' FormulaA1 takes the text without a leading "=".
                                        ws.Cell(r, "F").FormulaA1 = $"D{r}/E{r}"
                                        ws.Cell(r, "I").FormulaA1 = $"H{r}/D{r}"
                                    Next
                                    ' Built-in number format 9 is the standard "0%".
                                    ws.Range("I3:I22").Style.NumberFormat.NumberFormatId = 9
                                End Sub, change)
    End Function

    <Fact>
    Public Sub Verifier4_5_1_ComparesTheFormulasOfF3ToF22()
        Assert.True(Check(Of Verifier4_5_1)(Grades(), Grades()))
        ' Only F22 differs (D22*E22 instead of D22/E22), and it fails, so the comparison reaches
        ' the last row.
        Assert.False(Check(Of Verifier4_5_1)(Grades(Sub(ws) ws.Cell("F22").FormulaA1 = "D22*E22"), Grades()))
    End Sub

    <Fact>
    Public Sub Verifier4_5_2_ComparesFormulasAndThePercentStyle()
        ' A different font fails the style comparison, but the built-in percent format still passes.
        Assert.True(Check(Of Verifier4_5_2)(Grades(Sub(ws) ws.Range("I3:I22").Style.Font.Bold = True), Grades()))
        ' A custom "0.0%" in the single cell I9 fails, because it is not the built-in percent
        ' format.
        Assert.False(Check(Of Verifier4_5_2)(Grades(Sub(ws) ws.Cell("I9").Style.NumberFormat.Format = "0.0%"), Grades()))
        ' The formulas of I3:I22 are compared as well: H9/E9 in I9 fails.
        Assert.False(Check(Of Verifier4_5_2)(Grades(Sub(ws) ws.Cell("I9").FormulaA1 = "H9/E9"), Grades()))
    End Sub

    ''' <summary>The book with this odd-page header and footer (Nothing: none).</summary>
    Private Shared Function Printed(ByVal header As String, ByVal footer As String) As IO.FileInfo
        Return Edit(Grades(), Sub(d)
                                  ' The Grades sheet needs a headerFooter element already. If it
                                  ' has none, GetFirstChild returns Nothing and Append would
                                  ' throw.
                                  Dim texts = FirstSheet(d).GetFirstChild(Of S.HeaderFooter)()
                                  ' The header is appended before the footer, which keeps the
                                  ' schema order of oddHeader and then oddFooter.
                                  If header IsNot Nothing Then texts.Append(New S.OddHeader(header))
                                  If footer IsNot Nothing Then texts.Append(New S.OddFooter(footer))
                              End Sub)
    End Function

    <Fact>
    Public Sub Verifier4_5_3_ComparesFooterAndHeader_TheTaskFooterPassingToo()
        ' &C puts the text in the centre section.
        Dim answer = Printed(Nothing, "&C機密")
        Assert.True(Check(Of Verifier4_5_3)(Printed(Nothing, "&C機密"), answer))
        ' This footer also passes. &A is the sheet name, &B turns bold on and off around 機密, and
        ' &P is the page number on the right.
        Assert.True(Check(Of Verifier4_5_3)(Printed(Nothing, "&L&A&C&B 機密&B&R&P ページ"), answer))
        ' The same text right-aligned fails, and so does an added header with the correct footer.
        Assert.False(Check(Of Verifier4_5_3)(Printed(Nothing, "&R機密"), answer))
        Assert.False(Check(Of Verifier4_5_3)(Printed("&C機密", "&C機密"), answer))
    End Sub

    ''' <summary>The fullRef extension that Excel adds to a series reference.</summary>
    Private Shared Function FullReference(ByVal range As String) As String
        ' range is appended after the unquoted sheet name, in the same form as the c:f formulas of
        ' the series.
        Return "<c:extLst><c:ext uri=""{02D57815-91ED-43cb-92C2-25804820EDAC}"" xmlns:c15=""http://schemas.microsoft.com/office/drawing/2012/chart""><c15:fullRef><c15:sqref>最高売上分析!" &
            range & "</c15:sqref></c15:fullRef></c:ext></c:extLst>"
    End Function

    ''' <summary>A column chart of one series with data labels, in the anchors given (by default one frame).</summary>
    Private Shared Function Sales(Optional ByVal grouping As String = "stacked", Optional ByVal showValue As String = "<c:showVal val=""1""/>", Optional ByVal anchors As String = Nothing) As IO.FileInfo
        ' The c:f formulas cover rows 4 to 5, while the fullRef ranges cover rows 4 to 6. grouping
        ' and showValue are spliced into the XML, so a test can vary exactly one element, and
        ' showValue "" drops showVal entirely.
        Return Drawn("最高売上分析", If(anchors, Frame),
            $"<c:chart><c:plotArea><c:barChart><c:barDir val=""col""/><c:grouping val=""{grouping}""/><c:varyColors val=""0""/><c:ser><c:idx val=""0""/><c:order val=""0""/>" &
            "<c:tx><c:strRef><c:f>最高売上分析!$B$3</c:f><c:strCache><c:ptCount val=""1""/><c:pt idx=""0""><c:v>売上</c:v></c:pt></c:strCache></c:strRef></c:tx>" &
            "<c:cat><c:strRef><c:f>最高売上分析!$A$4:$A$5</c:f><c:strCache><c:ptCount val=""2""/><c:pt idx=""0""><c:v>東</c:v></c:pt><c:pt idx=""1""><c:v>西</c:v></c:pt></c:strCache>" &
            FullReference("$A$4:$A$6") & "</c:strRef></c:cat><c:val><c:numRef><c:f>最高売上分析!$B$4:$B$5</c:f>" & FullReference("$B$4:$B$6") & "</c:numRef></c:val></c:ser>" &
            "<c:dLbls><c:showLegendKey val=""0""/>" & showValue & "<c:showCatName val=""0""/><c:showSerName val=""0""/><c:showPercent val=""0""/><c:showBubbleSize val=""0""/></c:dLbls>" &
            "<c:gapWidth val=""150""/><c:overlap val=""100""/><c:axId val=""1""/><c:axId val=""2""/></c:barChart></c:plotArea></c:chart>")
    End Function

    <Fact>
    Public Sub Verifier4_5_4_ComparesTheColumnChart_AloneOnItsSheet()
        Dim answer = Sales()
        Assert.True(Check(Of Verifier4_5_4)(Sales(), answer))
        Assert.False(Check(Of Verifier4_5_4)(Sales("clustered"), answer))
        ' Two frames on the sheet fail, since the chart must be alone on its sheet.
        Assert.False(Check(Of Verifier4_5_4)(Sales(anchors:=Frame & Frame), answer))
        ' Without the fullRef extensions; another values range; categories by number, or none; no series name.
        Dim plain = ChartWith(Of Ch.NumRefExtensionList)(ChartWith(Of Ch.StrRefExtensionList)(Sales(), 0, Nothing), 0, Nothing)
        Assert.True(Check(Of Verifier4_5_4)(plain, plain))
        ' Formula index 2 is the values reference, after the series name (0) and the categories
        ' (1).
        Assert.False(Check(Of Verifier4_5_4)(ChartWith(Of Ch.Formula)(answer, 2, New Ch.Formula("最高売上分析!$C$4:$C$5")), answer))
        ' StringReference index 1 holds the categories (index 0 is the series name). It is swapped
        ' for a numRef over the same range.
        Assert.False(Check(Of Verifier4_5_4)(ChartWith(Of Ch.StringReference)(answer, 1, New Ch.NumberReference(New Ch.Formula("最高売上分析!$A$4:$A$5"))), answer))
        ' Removing the category data or the series name each fails.
        Assert.False(Check(Of Verifier4_5_4)(ChartWith(Of Ch.CategoryAxisData)(answer, 0, Nothing), answer))
        Assert.False(Check(Of Verifier4_5_4)(ChartWith(Of Ch.SeriesText)(answer, 0, Nothing), answer))
    End Sub

    <Fact>
    Public Sub IsSameBooleanTypeVal_ReadsAFlagWithoutValAsOnAndNeedsItOnBothSides()
        Dim answer = Sales()
        ' A showVal with no val attribute counts as on and matches the answer's val="1". Removing
        ' showVal fails, because the flag is needed on both sides.
        Assert.True(Check(Of Verifier4_5_4)(Sales(showValue:="<c:showVal/>"), answer))
        Assert.False(Check(Of Verifier4_5_4)(Sales(showValue:=""), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_5_5_ComparesShowFormulas()
        ' formulas builds a one-sheet book whose only difference is the show formulas option of
        ' its view.
        Dim formulas = Function(shown As Boolean) Sheet("最高売上分析", Sub(ws) ws.ShowFormulas = shown)
        Assert.True(Check(Of Verifier4_5_5)(formulas(True), formulas(True)))
        Assert.False(Check(Of Verifier4_5_5)(formulas(False), formulas(True)))
    End Sub

    ''' <summary>A sheet filled as Fill does up to rows and columns, with "x" in the changed cell when given.</summary>
    Private Shared Function Filled(ByVal name As String, ByVal rows As Integer, ByVal columns As Integer, Optional ByVal changed As String = Nothing) As IO.FileInfo
        ' The "x" is written by the second action given to Sheet, so changed marks the one cell
        ' that differs from the plain fill.
        Return Sheet(name, Sub(ws) Fill(ws, rows, columns), Sub(ws) If changed IsNot Nothing Then ws.Cell(changed).Value = "x")
    End Function

    <Fact>
    Public Sub Verifier4_5_6_ComparesA1ToD9()
        Dim answer = Filled("支店一覧", 9, 5)
        ' E9 lies outside A1:D9 and passes. D9 lies inside and fails.
        Assert.True(Check(Of Verifier4_5_6)(Filled("支店一覧", 9, 5, "E9"), answer))
        Assert.False(Check(Of Verifier4_5_6)(Filled("支店一覧", 9, 5, "D9"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_6_1_ComparesA5ToK48()
        Dim answer = Filled("物件一覧", 48, 11)
        ' A4 lies above A5 and passes. K48, the last cell of the range, fails.
        Assert.True(Check(Of Verifier4_6_1)(Filled("物件一覧", 48, 11, "A4"), answer))
        Assert.False(Check(Of Verifier4_6_1)(Filled("物件一覧", 48, 11, "K48"), answer))
    End Sub

    ''' <summary>The book of tasks 4-6-2 to 4-6-4: formulas in A3, A6, B10:G10 and H10.</summary>
    Private Shared Function Analysis(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("物件分析", Sub(ws)
                                 ws.Cell("A3").FormulaA1 = "COUNT(価格_万円)"
                                 ws.Cell("A6").FormulaA1 = "COUNTIF(価格_万円,""<=3000"")"
                                 For Each cell In ws.Range("B10:G10").Cells()
                                     ' ColumnLetter yields B to G, so B10 gets
                                     ' AVERAGEIF(間取り,B$9,価格_万円): row 9 is absolute and the column
                                     ' is relative.
                                     cell.FormulaA1 = $"AVERAGEIF(間取り,{cell.Address.ColumnLetter}$9,価格_万円)"
                                 Next
                                 ws.Cell("H10").FormulaA1 = "AVERAGE(価格_万円)"
                             End Sub, change)
    End Function

    <Fact>
    Public Sub Verifier4_6_2_TakesCountOrCountA()
        ' COUNTA is accepted as well as COUNT. COUNT over 広さ fails, so the counted range must stay
        ' the same.
        Assert.True(Check(Of Verifier4_6_2)(Analysis(Sub(ws) ws.Cell("A3").FormulaA1 = "COUNTA(価格_万円)"), Analysis()))
        Assert.False(Check(Of Verifier4_6_2)(Analysis(Sub(ws) ws.Cell("A3").FormulaA1 = "COUNT(広さ)"), Analysis()))
    End Sub

    <Fact>
    Public Sub Verifier4_6_3_TakesTheAnswersFormulaOrCountIf()
        ' The answer uses COUNTIFS. A work with COUNTIF and the same criterion passes, while
        ' "<3000" instead of "<=3000" fails.
        Dim answer = Analysis(Sub(ws) ws.Cell("A6").FormulaA1 = "COUNTIFS(価格_万円,""<=3000"")")
        Assert.True(Check(Of Verifier4_6_3)(Analysis(), answer))
        Assert.False(Check(Of Verifier4_6_3)(Analysis(Sub(ws) ws.Cell("A6").FormulaA1 = "COUNTIF(価格_万円,""<3000"")"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_6_4_TakesAverageIfFormsForB10ToG10_AndH10AsInTheAnswer()
        Dim answer = Analysis()
        Dim averageIfs = Sub(ws As IXLWorksheet)
                             For Each cell In ws.Range("B10:G10").Cells()
                                 ' The AVERAGEIFS form without $ passes in every cell of B10:G10.
                                 ' AVERAGEIF in C10 that points at B9 fails.
                                 cell.FormulaA1 = $"AVERAGEIFS(価格_万円,間取り,{cell.Address.ColumnLetter}9)"
                             Next
                         End Sub
        Assert.True(Check(Of Verifier4_6_4)(Analysis(averageIfs), answer))
        Assert.False(Check(Of Verifier4_6_4)(Analysis(Sub(ws) ws.Cell("C10").FormulaA1 = "AVERAGEIF(間取り,B9,価格_万円)"), answer))
        ' H10 broken: the mistake check fails.
        Assert.False(Check(Of Verifier4_6_4)(Analysis(Sub(ws) ws.Cell("H10").FormulaA1 = "AVERAGE(広さ)"), answer))
    End Sub

    Private Shared Function Breaks(ByVal ParamArray rows() As Integer) As IO.FileInfo
        ' Array.ForEach adds one horizontal page break for each row given. Breaks() with no rows
        ' builds a sheet without any.
        Return Sheet("エリア別物件一覧", Sub(ws) Array.ForEach(rows, Sub(r) ws.PageSetup.AddHorizontalPageBreak(r)))
    End Function

    <Fact>
    Public Sub Verifier4_6_5_ComparesTheRowBreaks()
        ' Equal breaks pass. Moving the second break from 20 to 21 fails, and so does a sheet
        ' without breaks.
        Assert.True(Check(Of Verifier4_6_5)(Breaks(10, 20), Breaks(10, 20)))
        Assert.False(Check(Of Verifier4_6_5)(Breaks(10, 21), Breaks(10, 20)))
        Assert.False(Check(Of Verifier4_6_5)(Breaks(), Breaks(10, 20)))
    End Sub

    ''' <summary>The book of tasks 4-7-1 to 4-7-3: text in A1:E29, D3:D16 in format "0.00_ ".</summary>
    Private Shared Function Ranking(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("ランキング分析", Sub(ws)
                                      Fill(ws, 29, 5)
                                      ' "0.00_ " shows two decimals followed by a space the width
                                      ' of an underscore.
                                      ws.Range("D3:D16").Style.NumberFormat.Format = "0.00_ "
                                  End Sub, change)
    End Function

    <Fact>
    Public Sub Verifier4_7_1_TakesTwoDecimalFormatsForD3ToD15_AndD16AsInTheAnswer()
        Dim answer = Ranking()
        ' "0.00;[Red]0.00" in D3:D15 passes while D16 keeps the answer's format.
        Assert.True(Check(Of Verifier4_7_1)(Ranking(Sub(ws) ws.Range("D3:D15").Style.NumberFormat.Format = "0.00;[Red]0.00"), answer))
        ' One decimal in D3 fails, so the two decimals are required.
        Assert.False(Check(Of Verifier4_7_1)(Ranking(Sub(ws) ws.Cell("D3").Style.NumberFormat.Format = "0.0_ "), answer))
        ' D16 in another format: the mistake check fails.
        Assert.False(Check(Of Verifier4_7_1)(Ranking(Sub(ws) ws.Range("D3:D16").Style.NumberFormat.Format = "0.00;[Red]0.00"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_7_2_ComparesA3ToA15AndC3ToC15()
        ' B15 lies between the two compared columns and passes. C15 fails.
        Assert.True(Check(Of Verifier4_7_2)(Ranking(Sub(ws) ws.Cell("B15").Value = "x"), Ranking()))
        Assert.False(Check(Of Verifier4_7_2)(Ranking(Sub(ws) ws.Cell("C15").Value = "x"), Ranking()))
    End Sub

    <Fact>
    Public Sub Verifier4_7_3_NeedsNoTableOnA18ToB29()
        ' The answer has a table on D18:E29. A work with a table on A18:B29 fails.
        Dim answer = Ranking(Sub(ws) ws.Range("D18:E29").CreateTable())
        Assert.True(Check(Of Verifier4_7_3)(Ranking(Sub(ws) ws.Range("D18:E29").CreateTable()), answer))
        Assert.False(Check(Of Verifier4_7_3)(Ranking(Sub(ws) ws.Range("A18:B29").CreateTable()), answer))
    End Sub

    ''' <summary>A picture whose brightness is bright and contrast -20000.</summary>
    Private Shared Function Photo(ByVal bright As Integer) As IO.FileInfo
        ' The picture is anchored with Anchor(4, 2, 8, 12). bright goes into the
        ' brightnessContrast element and the contrast stays fixed, so the two photos differ in
        ' brightness only.
        Return Drawn("ランキング分析", Anchor(4, 2, 8, 12,
            "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=""2"" name=""Picture 1""/><xdr:cNvPicPr/></xdr:nvPicPr><xdr:blipFill><a:blip r:embed=""rId9""><a:extLst><a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}"">" &
            "<a14:imgProps xmlns:a14=""http://schemas.microsoft.com/office/drawing/2010/main""><a14:imgLayer r:embed=""rId9""><a14:imgEffect><a14:brightnessContrast bright=""" & bright & """ contrast=""-20000""/>" &
            "</a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst></a:blip><a:stretch><a:fillRect/></a:stretch></xdr:blipFill><xdr:spPr/></xdr:pic>"))
    End Function

    <Fact>
    Public Sub Verifier4_7_4_ComparesThePicturesBrightnessAndContrast()
        ' Equal brightness passes, and 0 against 20000 fails.
        Assert.True(Check(Of Verifier4_7_4)(Photo(20000), Photo(20000)))
        Assert.False(Check(Of Verifier4_7_4)(Photo(0), Photo(20000)))
    End Sub

    <Fact>
    Public Sub IsSameTabColor_IgnoresTheCaseOfRgbButTellsThemeFromRgb()
        Dim answer = Sheet("緑町注文数分析", Sub(ws) ws.SetTabColor(XLColor.FromHtml("#00B050")))
        ' The tab colour element of the answer copy is replaced whole, so only this element
        ' decides the result.
        Dim tab = Function(color As S.TabColor) Edit(answer, Sub(d) FirstSheet(d).SheetProperties.TabColor = color)
        ' Lower-case ARGB ff00b050 matches #00B050, while a theme index 9 in place of RGB fails.
        Assert.True(Check(Of Verifier4_1_4)(tab(New S.TabColor() With {.Rgb = "ff00b050"}), answer))
        Assert.False(Check(Of Verifier4_1_4)(tab(New S.TabColor() With {.Theme = 9UI}), answer))
    End Sub

    <Fact>
    Public Sub IsSameString_And_IsSameFormulaA1_FailOnASheetMissingFromTheWork()
        ' The book has only Sheet1, so none of the sheets these verifiers read exists, and each
        ' check returns False.
        Dim other = Filled("Sheet1", 48, 11)
        Assert.False(Check(Of Verifier4_5_6)(other, Filled("支店一覧", 9, 5)))
        Assert.False(Check(Of Verifier4_7_2)(other, Ranking()))
        Assert.False(Check(Of Verifier4_6_2)(other, Analysis()))
    End Sub
End Class
