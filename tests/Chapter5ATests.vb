Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel

''' <summary>Chapter 5, tasks 5-1, 5-2, 5-3 and 5-6-5.</summary>
Public Class Chapter5ATests

    ''' <summary>
    ''' Default order in which Applications adds task 5-1's sheets. The tests reverse it for
    ''' Verifier5_1_1, which still passes, and swap 銀座 and 秋葉原 in it for Verifier5_1_4, which then
    ''' fails.
    ''' </summary>
    Private Shared ReadOnly SheetOrder As String() = {"申込状況", "銀座", "秋葉原", "池袋", "申込人数集計", "銀座売上", "池袋売上", "秋葉原売上"}

    ''' <summary>Task 5-1's sheets in this order, each named in A1 and B3, with the formula of 銀座売上!B2; then the change.</summary>
    Private Shared Function Applications(Optional ByVal change As Action(Of XLWorkbook) = Nothing, Optional ByVal order As String() = Nothing) As IO.FileInfo
        ' The steps run in a fixed order: every sheet is added first, then the 銀座売上 formula, then
        ' the caller's change. A change can therefore rename, refill or reformat anything built
        ' here.
        Return Book(Sub(wb)
                        ' An order passed in replaces the default entirely rather than adding to
                        ' it, so it must still include 銀座売上 for the formula step below. Nothing
                        ' falls back to SheetOrder.
                        For Each name In If(order, SheetOrder)
                            Dim ws = wb.AddWorksheet(name)
                            ws.Cell("A1").Value = name
                            ' B3 holds the sheet name followed by 店; for example, 池袋 gives 池袋店.
                            ' Each sheet thus has two cells tied to its own name.
                            ws.Cell("B3").Value = name & "店"
                        Next
                        ' This is set only after the loop, when 申込状況 already exists as a sheet.
                        wb.Worksheet("銀座売上").Cell("B2").FormulaA1 = "申込状況!I2"
                        change?.Invoke(wb)
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_1_1_ComparesTheStatusSheetAndTheAreaSheetsByName()
        ' This unchanged workbook is the answer in every assertion below, and each candidate
        ' differs from it in one place.
        Dim answer = Applications()
        ' The sheets are found by name, wherever they stand.
        Assert.True(Check(Of Verifier5_1_1)(Applications(order:=SheetOrder.Reverse().ToArray()), answer))
        ' I45 lies far beyond every cell Applications fills, yet the change still fails. The
        ' comparison is therefore not limited to the cells written above.
        Assert.False(Check(Of Verifier5_1_1)(Applications(Sub(wb) wb.Worksheet("申込状況").Cell("I45").Value = "x"), answer))
        Assert.False(Check(Of Verifier5_1_1)(Applications(Sub(wb) wb.Worksheet("池袋").Cell("B3").Value = "x"), answer))
        ' Renaming 池袋 leaves its cells intact, so this case fails only because no sheet is found
        ' under the expected name.
        Assert.False(Check(Of Verifier5_1_1)(Applications(Sub(wb) wb.Worksheet("池袋").Name = "池袋2"), answer))
        ' An inline string cell without text (as some tools save "") reads as empty.
        Assert.True(Check(Of Verifier5_1_1)(EditSheet(answer, Sub(p) p.Worksheet.GetFirstChild(Of SheetData)().Append(New Row(New Cell With {.CellReference = "I4", .DataType = CellValues.InlineString}) With {.RowIndex = 4UI})), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_4_ComparesTheSheetOrder()
        Dim answer = Applications()
        Assert.True(Check(Of Verifier5_1_4)(Applications(), answer))
        ' These are the same eight sheets with 秋葉原 and 銀座 swapped, and they fail, so position is
        ' compared and not only presence.
        Assert.False(Check(Of Verifier5_1_4)(Applications(order:={"申込状況", "秋葉原", "銀座", "池袋", "申込人数集計", "銀座売上", "池袋売上", "秋葉原売上"}), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_5_AcceptsTheReferenceWithOrWithoutDollarSigns()
        Dim answer = Applications()
        ' Each call builds a fresh workbook that differs from the answer only in the formula text
        ' of 銀座売上!B2.
        Dim formula = Function(text As String) Applications(Sub(wb) wb.Worksheet("銀座売上").Cell("B2").FormulaA1 = text)
        Assert.True(Check(Of Verifier5_1_5)(formula("申込状況!$I$2"), answer))
        ' A relative reference to another row fails, so the referenced cell itself must match and
        ' not only the reference style.
        Assert.False(Check(Of Verifier5_1_5)(formula("申込状況!I3"), answer))
    End Sub

    ''' <summary>Task 5-1's workbook with a bar chart on 申込人数集計 in this many anchors.</summary>
    Private Shared Function BarChart(ByVal direction As String, Optional ByVal showValue As String = "<c:showVal val=""0""/>", Optional ByVal anchors As Integer = 1) As IO.FileInfo
        ' One clustered series takes its name from B3, its categories from A4:A5 with a two-point
        ' cache, and its values from B4:B5 without a cache. showValue is spliced into c:dLbls
        ' between showLegendKey and showCatName, which keeps the schema's element order. direction
        ' fills c:barDir, where col gives a column chart and bar a horizontal one.
        Dim chart = "<c:chart><c:plotArea><c:barChart><c:barDir val=""" & direction & """/><c:grouping val=""clustered""/><c:varyColors val=""0""/>" &
            "<c:ser><c:idx val=""0""/><c:order val=""0""/><c:tx><c:strRef><c:f>申込人数集計!$B$3</c:f><c:strCache><c:ptCount val=""1""/><c:pt idx=""0""><c:v>人数</c:v></c:pt></c:strCache></c:strRef></c:tx>" &
            "<c:cat><c:strRef><c:f>申込人数集計!$A$4:$A$5</c:f><c:strCache><c:ptCount val=""2""/><c:pt idx=""0""><c:v>銀座</c:v></c:pt><c:pt idx=""1""><c:v>池袋</c:v></c:pt></c:strCache></c:strRef></c:cat>" &
            "<c:val><c:numRef><c:f>申込人数集計!$B$4:$B$5</c:f></c:numRef></c:val></c:ser>" &
            "<c:dLbls><c:showLegendKey val=""0""/>" & showValue & "<c:showCatName val=""0""/><c:showSerName val=""0""/><c:showPercent val=""0""/><c:showBubbleSize val=""0""/></c:dLbls>" &
            "<c:axId val=""1""/><c:axId val=""2""/></c:barChart></c:plotArea></c:chart>"
        ' Enumerable.Repeat yields the same frame text anchors times. anchors:=2 therefore gives
        ' two identical frames at the same anchor, both naming the {chart0} placeholder.
        Dim frames = String.Concat(Enumerable.Repeat(Anchor(3, 2, 9, 16, ChartFrame("{chart0}")), anchors))
        Return Edit(Applications(), Sub(d) AddDrawing(d, 4, frames, chart))
    End Function

    <Fact>
    Public Sub Verifier5_1_3_ComparesTheColumnChart()
        ' Only a lone column chart passes; each failing case below changes the direction, the
        ' number of charts, or the series name.
        Dim answer = BarChart("col")
        Assert.True(Check(Of Verifier5_1_3)(BarChart("col"), answer))
        Assert.False(Check(Of Verifier5_1_3)(BarChart("bar"), answer))
        ' One chart only.
        Assert.False(Check(Of Verifier5_1_3)(BarChart("col", anchors:=2), answer))
        ' A series named without a cell (no header chosen).
        Assert.False(Check(Of Verifier5_1_3)(Edit(answer, Sub(d) d.WorkbookPart.WorksheetParts.Single(Function(p) p.DrawingsPart IsNot Nothing).DrawingsPart.ChartParts.Single().ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.SeriesText)().Single().Remove()), answer))
    End Sub

    ''' <summary>Rules that colour the top items of B4:B23 and C4:C23, in place of any others.</summary>
    Private Shared Sub TopRules(ByVal ws As IXLWorksheet, ByVal rank As Integer, ByVal fontColor As XLColor)
        ' Clearing first lets a change call TopRules again and replace the baseline rules set by
        ' Scores. Without this, the red top-5 rules would remain beside the new ones and blur
        ' every comparison in Verifier5_2_4.
        ws.ConditionalFormats.RemoveAll()
        For Each column In {"B", "C"}
            ' There is one rule per column rather than one over B4:C23, so each 20-cell column
            ' ranks its own top rank items. Only the rank and font colour vary; the yellow fill is
            ' fixed.
            ws.Range(column & "4:" & column & "23").AddConditionalFormat().WhenIsTop(rank, XLTopBottomType.Items).Font.SetFontColor(fontColor).Fill.SetBackgroundColor(XLColor.Yellow)
        Next
    End Sub

    ''' <summary>Task 5-2's sheets: 研修受講者 with totals in F4:F24; 修了テスト成績 with scores, sparklines, verdicts, notes in F:G, margins and rules; then the change to 修了テスト成績.</summary>
    Private Shared Function Scores(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Book(Sub(wb)
                        Dim list = wb.AddWorksheet("研修受講者")
                        Dim ws = wb.AddWorksheet("修了テスト成績")
                        For row = 3 To 24
                            ' row + 1 places each total one row below the loop's row. The first
                            ' pass writes SUM(C4:E4) into F4, and the last pass, with row 24,
                            ' writes into F25.
                            list.Cell(row + 1, "F").FormulaA1 = $"SUM(C{row + 1}:E{row + 1})"
                            ws.Cell(row, "B").Value = row * 3
                            ws.Cell(row, "C").Value = 100 - row
                            ' B+C equals 100 + 2 × row, so it reaches 140 from row 20 on. Row 20
                            ' gives 60 + 80 = 140 and 合格, while row 19 gives 57 + 81 = 138 and 再試.
                            ws.Cell(row, "E").FormulaA1 = $"IF(B{row}+C{row}>=140,""合格"",""再試"")"
                        Next
                        ' This makes one sparkline per row of D3:D24, each drawn from that row's
                        ' two values in B and C. The stacked type is what Verifier5_2_2 compares,
                        ' and switching to column fails.
                        ws.SparklineGroups.Add("D3:D24", "B3:C24").SetType(XLSparklineType.Stacked)
                        ' The F1 heading and the widths of F and G belong to what Verifier5_2_5
                        ' compares. The tests show that a value in G24 or a font size in F2 also
                        ' counts.
                        ws.Cell("F1").Value = "備考"
                        ws.Column("F").Width = 12
                        ws.Column("G").Width = 12
                        ' The answer's left margin is 1, and 0.5 fails in Verifier5_2_6.
                        ws.PageSetup.Margins.Left = 1
                        ' The baseline rules mark the top 5 items of each column in red font on
                        ' yellow.
                        TopRules(ws, 5, XLColor.Red)
                        ' change receives 修了テスト成績 and runs last. It can still reach 研修受講者 through
                        ' ws.Workbook, as the Verifier5_2_1 case does.
                        change?.Invoke(ws)
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier5_2_1_ComparesTheTotalFormulas()
        Dim answer = Scores()
        Assert.True(Check(Of Verifier5_2_1)(Scores(), answer))
        ' Dropping column E from the SUM in F24 alone is enough to fail.
        Assert.False(Check(Of Verifier5_2_1)(Scores(Sub(ws) ws.Workbook.Worksheet("研修受講者").Cell("F24").FormulaA1 = "SUM(C24:D24)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_2_ComparesTheStackedSparklines()
        Dim answer = Scores()
        Assert.True(Check(Of Verifier5_2_2)(Scores(), answer))
        Assert.False(Check(Of Verifier5_2_2)(Scores(Sub(ws) ws.SparklineGroups.First().SetType(XLSparklineType.Column)), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_3_AcceptsTheListedVerdictFormulas()
        Dim answer = Scores()
        Assert.True(Check(Of Verifier5_2_3)(Scores(Sub(ws) ws.Cell("E10").FormulaA1 = "IF(SUM(B10:C10)>=140,""合格"",""再試"")"), answer))
        ' At row 10, B10 is 30 and C10 is 90. The SUM form gives 120 and 再試, and the AND form also
        ' gives 再試 because 30 is not above 70. Yet only the SUM form passes, so the formula text
        ' is matched and not merely its result.
        Assert.False(Check(Of Verifier5_2_3)(Scores(Sub(ws) ws.Cell("E10").FormulaA1 = "IF(AND(B10>70,C10>70),""合格"",""再試"")"), answer))
        ' E10 keeps its formula but is centred, and it fails, so the cell format is compared along
        ' with the formula.
        Assert.False(Check(Of Verifier5_2_3)(Scores(Sub(ws) ws.Cell("E10").Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_4_ComparesTheTopRulesAndAcceptsTheProfessionalColour()
        Dim answer = Scores()
        ' A font of #9C6500 is accepted in place of red. Rank 3, blue and a theme colour each fail
        ' below.
        Assert.True(Check(Of Verifier5_2_4)(Scores(Sub(ws) TopRules(ws, 5, XLColor.FromHtml("#9C6500"))), answer))
        Assert.False(Check(Of Verifier5_2_4)(Scores(Sub(ws) TopRules(ws, 3, XLColor.Red)), answer))
        Assert.False(Check(Of Verifier5_2_4)(Scores(Sub(ws) TopRules(ws, 5, XLColor.Blue)), answer))
        Assert.False(Check(Of Verifier5_2_4)(Scores(Sub(ws) TopRules(ws, 5, XLColor.FromTheme(XLThemeColor.Accent1))), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_5_ComparesTheNotesColumns()
        Dim answer = Scores()
        Assert.True(Check(Of Verifier5_2_5)(Scores(), answer))
        Assert.False(Check(Of Verifier5_2_5)(Scores(Sub(ws) ws.Cell("G24").Value = "x"), answer))
        Assert.False(Check(Of Verifier5_2_5)(Scores(Sub(ws) ws.Cell("F2").Style.Font.FontSize = 14), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_6_ComparesThePageMargins()
        Dim answer = Scores()
        Assert.True(Check(Of Verifier5_2_6)(Scores(), answer))
        Assert.False(Check(Of Verifier5_2_6)(Scores(Sub(ws) ws.PageSetup.Margins.Left = 0.5), answer))
    End Sub

    ''' <summary>Task 5-3's sheet 1月履歴: A1:B2 merged and centred, a table named 履歴 over A4 to the last column, row 79; the change comes before the table.</summary>
    Private Shared Function History(Optional ByVal lastColumn As String = "H", Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Book(Sub(wb)
                        Dim ws = wb.AddWorksheet("1月履歴")
                        ws.Cell("A1").Value = "1月履歴"
                        ' The range is merged and centred horizontally only. The title remains in
                        ' A1, the top-left cell of the merge.
                        ws.Range("A1:B2").Merge().Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)
                        ' Headers 列1 to 列8 fill A4:H4. The default last column H takes every
                        ' header as a table column name, while G leaves 列8 outside the table.
                        For column = 1 To 8
                            ws.Cell(4, column).Value = "列" & column
                        Next
                        ' B is 100 minus the row, so it falls from 95 in B5 to 21 in B79. The data
                        ' already stands in descending order of column B, which is why an unsorted
                        ' copy matches the sorted answer's text.
                        For row = 5 To 79
                            ws.Cell(row, 1).Value = row
                            ws.Cell(row, 2).Value = 100 - row
                        Next
                        ' This runs before CreateTable so that header edits, such as 日付 in C4,
                        ' become table column names.
                        change?.Invoke(ws)
                        ' The table spans the row-4 headers and 75 data rows down to row 79, and
                        ' it is named 履歴, which Verifier5_3_4 compares.
                        ws.Range("A4:" & lastColumn & "79").CreateTable("履歴")
                    End Sub)
    End Function

    ''' <summary>A copy whose table is changed through the Open XML SDK.</summary>
    Private Shared Function EditTable(ByVal file As IO.FileInfo, ByVal change As Action(Of Table)) As IO.FileInfo
        ' Single throws unless the file has exactly one worksheet and that worksheet has exactly
        ' one table, as History builds it.
        Return Edit(file, Sub(d) change(d.WorkbookPart.WorksheetParts.Single().TableDefinitionParts.Single().Table))
    End Function

    ''' <summary>The table sorted by its second column, descending.</summary>
    Private Shared Function Sorted(ByVal file As IO.FileInfo) As IO.FileInfo
        ' sortState must come before tableColumns in a table definition, hence InsertBefore. The
        ' condition sorts B5:B79 descending over data rows A5:H79, and that reference stays at
        ' column H even when the table stops at G.
        Return EditTable(file, Sub(t) t.InsertBefore(New SortState(New SortCondition() With {.Descending = True, .Reference = "B5:B79"}) With {.Reference = "A5:H79"}, t.TableColumns))
    End Function

    ''' <summary>The table with this alternative text.</summary>
    Private Shared Function WithAltText(ByVal file As IO.FileInfo, ByVal text As String) As IO.FileInfo
        ' The extension list is appended after the table's other children, since extLst comes last
        ' in the schema. The alternative text sits on the Office 2010 table element inside it.
        Return EditTable(file, Sub(t) t.Append(New TableExtensionList(New TableExtension(New X14.Table() With {.AltText = text}) With {.Uri = "{504A1905-F514-4f6f-8877-14C23A59335A}"})))
    End Function

    <Fact>
    Public Sub Verifier5_3_1_ComparesTheMergedTitle()
        Dim answer = History()
        Assert.True(Check(Of Verifier5_3_1)(History(), answer))
        ' Unmerging fails even though A1 keeps its text.
        Assert.False(Check(Of Verifier5_3_1)(History(change:=Sub(ws) ws.Range("A1:B2").Unmerge()), answer))
        ' Top vertical alignment on B2 fails, so the merged cells' formats are compared beyond
        ' horizontal centring.
        Assert.False(Check(Of Verifier5_3_1)(History(change:=Sub(ws) ws.Cell("B2").Style.Alignment.Vertical = XLAlignmentVerticalValues.Top), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_2_ComparesTheTableColumnNames()
        Dim answer = History()
        Assert.True(Check(Of Verifier5_3_2)(History(), answer))
        ' One header changed before the table exists becomes a different table column name.
        Assert.False(Check(Of Verifier5_3_2)(History(change:=Sub(ws) ws.Cell("C4").Value = "日付"), answer))
        ' A table over another range.
        Assert.False(Check(Of Verifier5_3_2)(History("G"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_3_ComparesTheSortOrElseTheText()
        Dim answer = Sorted(History())
        ' otherText writes x into B79, the last data row. It changes the text without adding any
        ' sort state.
        Dim otherText = Sub(ws As IXLWorksheet) ws.Cell("B79").Value = "x"
        ' With the sort state present, the candidate passes even though its text differs, so a
        ' matching sort state is enough on its own.
        Assert.True(Check(Of Verifier5_3_3)(Sorted(History(change:=otherText)), answer))
        ' Unsorted, yet the same text.
        Assert.True(Check(Of Verifier5_3_3)(History(), answer))
        ' Without a sort state the text decides, and the x in B79 fails.
        Assert.False(Check(Of Verifier5_3_3)(History(change:=otherText), answer))
        ' Real: the table may stop at column G.
        Assert.True(Check(Of Verifier5_3_3)(Sorted(History("G", otherText)), answer, real:=True))
        ' In real mode a table ending at G passes when sorted, but without the sort state its
        ' changed text fails.
        Assert.False(Check(Of Verifier5_3_3)(History("G", otherText), answer, real:=True))
    End Sub

    <Fact>
    Public Sub Verifier5_3_4_ComparesTheAltTextAndName()
        Dim answer = WithAltText(History(), "1月の履歴")
        Assert.True(Check(Of Verifier5_3_4)(WithAltText(History(), "1月の履歴"), answer))
        Assert.False(Check(Of Verifier5_3_4)(WithAltText(History(), "履歴"), answer))
        ' A table renamed after its alt text was set fails, so the name is compared too.
        Assert.False(Check(Of Verifier5_3_4)(EditTable(WithAltText(History(), "1月の履歴"), Sub(t) t.Name = "履歴2"), answer))
        ' Real: the table may stop at column G.
        Assert.True(Check(Of Verifier5_3_4)(WithAltText(History("G"), "1月の履歴"), answer, real:=True))
        ' In real mode a table ending at G without any alt text fails.
        Assert.False(Check(Of Verifier5_3_4)(History("G"), answer, real:=True))
    End Sub

    <Fact>
    Public Sub Verifier5_6_5_PassesWhenTheStoreCodeSheetIsShown()
        ' Builds a two-sheet book whose 店舗コード sheet gets the given visibility, while Sheet1 stays
        ' visible.
        Dim stores = Function(visibility As XLWorksheetVisibility) Book(Sub(wb)
                                                                            wb.AddWorksheet("Sheet1")
                                                                            wb.AddWorksheet("店舗コード").Visibility = visibility
                                                                        End Sub)
        Dim answer = stores(XLWorksheetVisibility.Visible)
        Assert.True(Check(Of Verifier5_6_5)(answer, answer))
        ' A hidden 店舗コード sheet fails against the visible answer.
        Assert.False(Check(Of Verifier5_6_5)(stores(XLWorksheetVisibility.Hidden), answer))
        ' No such sheet.
        Assert.False(Check(Of Verifier5_6_5)(Applications(), answer))
    End Sub
End Class
