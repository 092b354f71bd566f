Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel

''' <summary>Chapter 1, tasks 1-1 to 1-4: names, sheets, columns, sparklines, tables and charts.</summary>
Public Class Chapter1ATests

    Private Const Url As String = "http://travel.example/1001"
    Private Const Center As XLAlignmentHorizontalValues = XLAlignmentHorizontalValues.Center

    ''' <summary>
    ''' Builds a book around the sheet クーポンコード発行用, and each test adds only the feature under check,
    ''' so work and answer differ in that feature alone.
    ''' </summary>
    Private Shared Function Coupon(ByVal build As Action(Of IXLWorksheet)) As IO.FileInfo
        Return Sheet("クーポンコード発行用", build)
    End Function

    ''' <summary>
    ''' f39 is an Object so a test can put a number (5) or a text ("5", "はい") into F39. Both sides
    ''' share the default text "5" unless a test changes it.
    ''' </summary>
    Private Shared Function Survey(ByVal merge As Boolean, ByVal link As String, Optional ByVal f39 As Object = "5") As IO.FileInfo
        Return Sheet("アンケート結果（10月1日）", Sub(ws)
            ws.Cell("C1").Value = "結果"
            ' Nothing leaves C1 without any hyperlink. That is how the Verifier1_1_3 cases build
            ' work that lacks the link.
            If link IsNot Nothing Then ws.Cell("C1").Hyperlink = New XLHyperlink(New Uri(link))
            ' The merge runs after C1 gets its value, so the text stays in the merge's top-left
            ' cell.
            If merge Then ws.Range("C1:F1").Merge()
            ws.Cell("F39").Value = f39
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_1_1_ComparesTheNamedRange()
        ' With Nothing the sheet アンケート項目 exists but the name 質問内容 does not, which tests a book
        ' missing the name altogether.
        Dim named = Function(reference As String) Book(Sub(wb)
            wb.AddWorksheet("アンケート項目")
            If reference IsNot Nothing Then wb.NamedRanges.Add("質問内容", "'アンケート項目'!" & reference)
        End Sub)
        ' The answer is built once and compared with books built separately, so a match rests on
        ' their content, not on being the same file.
        Dim answer = named("$A$3:$A$9")
        Assert.True(Check(Of Verifier1_1_1)(named("$A$3:$A$9"), answer))
        ' $A$3:$A$8 ends one row short of the answer's $A$3:$A$9, so the whole reference is
        ' compared, not only its start.
        Assert.False(Check(Of Verifier1_1_1)(named("$A$3:$A$8"), answer))
        Assert.False(Check(Of Verifier1_1_1)(named(Nothing), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_1_2_WantsTheMergedTitleLinked()
        ' Verifier1_1_2 needs both the merge of C1:F1 and the same link: another URL fails, and so
        ' does the same URL on an unmerged title.
        Dim answer = Survey(True, Url)
        Assert.True(Check(Of Verifier1_1_2)(Survey(True, Url), answer))
        Assert.False(Check(Of Verifier1_1_2)(Survey(True, "http://travel.example/1002"), answer))
        Assert.False(Check(Of Verifier1_1_2)(Survey(False, Url), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_1_3_ComparesTheImportedCells()
        Dim answer = Survey(True, Url)
        ' The work has neither merge nor link yet passes, because Verifier1_1_3 compares the
        ' cells' contents. The same text "5" in F39 matches, while "6" fails.
        Assert.True(Check(Of Verifier1_1_3)(Survey(False, Nothing), answer))
        Assert.False(Check(Of Verifier1_1_3)(Survey(False, Nothing, "6"), answer))
    End Sub

    <Fact>
    Public Sub GetCellText_ReadsNumbersAndStringsAsTheyShow()
        ' Finds the F39 element by its reference in the sheet XML and rewrites it through the Open
        ' XML SDK. This gives spellings of the same value that ClosedXML does not write itself.
        Dim f39 = Function(file As IO.FileInfo, change As Action(Of S.Cell)) EditSheet(file, Sub(p) change(p.Worksheet.Descendants(Of S.Cell)().First(Function(c) c.CellReference = "F39")))
        ' F39 holds 5 but is stored as "5.0", and it still matches the answer's 5. So the value is
        ' read as a number, not compared character by character.
        Assert.True(Check(Of Verifier1_1_3)(f39(Survey(False, Nothing, 5), Sub(c) c.CellValue.Text = "5.0"), Survey(False, Nothing, 5)))
        ' Turns F39 into an inline string split over two runs, は and い. The checker has to join
        ' the runs to match the answer's plain はい.
        Dim runs As Action(Of S.Cell) = Sub(c)
            c.DataType = S.CellValues.InlineString
            c.CellValue.Remove()
            c.AppendChild(New S.InlineString(New S.Run(New S.Text("は")), New S.Run(New S.Text("い"))))
        End Sub
        Assert.True(Check(Of Verifier1_1_3)(f39(Survey(False, Nothing, "はい"), runs), Survey(False, Nothing, "はい")))
    End Sub

    <Fact>
    Public Sub Verifier1_1_4_ComparesSheetOrderAndA1()
        ' The order of the AddWorksheet calls sets the tab order, and both sheets carry the same
        ' A1 text.
        Dim tabs = Function(first As String, second As String, a1 As String) Book(Sub(wb)
            wb.AddWorksheet(first).Cell("A1").Value = a1
            wb.AddWorksheet(second).Cell("A1").Value = a1
        End Sub)
        Dim answer = tabs("1月", "2月", "売上")
        Assert.True(Check(Of Verifier1_1_4)(tabs("1月", "2月", "売上"), answer))
        ' The tabs are swapped while names and texts match, and this fails. The next case keeps
        ' the order but changes A1 to 在庫.
        Assert.False(Check(Of Verifier1_1_4)(tabs("2月", "1月", "売上"), answer))
        Assert.False(Check(Of Verifier1_1_4)(tabs("1月", "2月", "在庫"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_1_ComparesWrapAndAlignment()
        ' The whole of C5:H7 wraps and is centred; wrapE6 can turn wrapping off for E6 alone. So
        ' one cell differing inside the range is enough to fail.
        Dim wrapped = Function(wrapE6 As Boolean) Coupon(Sub(ws)
            ws.Cell("C5").Value = "クーポン"
            ws.Range("C5:H7").Style.Alignment.SetWrapText(True).Alignment.SetHorizontal(Center)
            ws.Cell("E6").Style.Alignment.WrapText = wrapE6
        End Sub)
        Assert.True(Check(Of Verifier1_2_1)(wrapped(True), wrapped(True)))
        Assert.False(Check(Of Verifier1_2_1)(wrapped(False), wrapped(True)))
    End Sub

    Private Shared Function Frozen(ByVal rows As Integer) As IO.FileInfo
        ' With 0 rows no freeze is set, so Frozen(0) is a sheet without any frozen pane.
        Return Coupon(Sub(ws) If rows > 0 Then ws.SheetView.FreezeRows(rows))
    End Function

    <Fact>
    Public Sub Verifier1_2_2_ComparesFrozenRows()
        Assert.True(Check(Of Verifier1_2_2)(Frozen(6), Frozen(6)))
        Assert.False(Check(Of Verifier1_2_2)(Frozen(5), Frozen(6)))
        Assert.False(Check(Of Verifier1_2_2)(Frozen(0), Frozen(6)))
    End Sub

    Private Shared Function Formulas(ByVal formula As String) As IO.FileInfo
        ' RC[-1] is column G of the same row, so in A1 terms H7 holds G7*2, H8 holds G8*2 and so
        ' on down to H64.
        Return Coupon(Sub(ws) ws.Range("H7:H64").FormulaR1C1 = formula)
    End Function

    <Fact>
    Public Sub Verifier1_2_3_ComparesTheColumnFormulas()
        Assert.True(Check(Of Verifier1_2_3)(Formulas("RC[-1]*2"), Formulas("RC[-1]*2")))
        Assert.False(Check(Of Verifier1_2_3)(Formulas("RC[-1]*3"), Formulas("RC[-1]*2")))
    End Sub

    <Fact>
    Public Sub GetCellFormula_WritesOutASharedFormulaForEachCell()
        ' R1C7 is an absolute reference to G1, so in A1 terms the answer's H7 reads G7*$G$1 and H8
        ' reads G8*$G$1.
        Dim answer = Formulas("RC[-1]*R1C7")
        ' Turns every formula into a member of shared group 0 with empty text. The first one is
        ' then given the ref H7:H64 and the master text, and a pass shows that the master is
        ' shifted down for each following cell.
        Dim sharedFormula = Function(master As String) EditSheet(answer, Sub(p)
            For Each f In p.Worksheet.Descendants(Of S.CellFormula)()
                f.FormulaType = S.CellFormulaValues.Shared
                f.SharedIndex = 0UI
                f.Text = ""
            Next
            p.Worksheet.Descendants(Of S.CellFormula)().First().Reference = "H7:H64"
            p.Worksheet.Descendants(Of S.CellFormula)().First().Text = master
        End Sub)
        Assert.True(Check(Of Verifier1_2_3)(sharedFormula("G7*$G$1"), answer))
        ' G7*G1 shifts to G8*G2, G9*G3 and so on in later rows, unlike the answer's fixed $G$1, so
        ' it fails.
        Assert.False(Check(Of Verifier1_2_3)(sharedFormula("G7*G1"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_4_ComparesHiddenColumns()
        Dim hidden = Function(columns As String) Coupon(Sub(ws) ws.Columns(columns).Hide())
        Assert.True(Check(Of Verifier1_2_4)(hidden("I:J"), hidden("I:J")))
        Assert.False(Check(Of Verifier1_2_4)(hidden("J:J"), hidden("I:J")))
    End Sub

    Private Shared Function Sparklines(ByVal lastRow As Integer, ByVal type As XLSparklineType) As IO.FileInfo
        ' The location F7:F{lastRow} and the data A7:E{lastRow} give one sparkline per row, each
        ' over that row's A to E cells.
        Return Coupon(Sub(ws) ws.SparklineGroups.Add("F7:F" & lastRow, "A7:E" & lastRow).SetType(type))
    End Function

    <Fact>
    Public Sub Verifier1_2_5_ComparesSparklinesAndTheCellsAroundThem()
        Dim answer = Sparklines(64, XLSparklineType.Line)
        Assert.True(Check(Of Verifier1_2_5)(Sparklines(64, XLSparklineType.Line), answer))
        Assert.False(Check(Of Verifier1_2_5)(Sparklines(64, XLSparklineType.Column), answer))
        ' One row too many: F7:F64 pass, the sparkline in F65 is the mistake.
        Assert.False(Check(Of Verifier1_2_5)(Sparklines(65, XLSparklineType.Line), answer))
    End Sub

    <Fact>
    Public Sub IsSameSparkLine_ReadsTheDataRangeWithoutQuotesAndDollars()
        Dim answer = Sparklines(64, XLSparklineType.Line)
        ' change gets each sparkline's formula text. For a text Sheet!A7:E7, the passing lambda
        ' below makes 'Sheet'!$A7:$E7, and the group's type attribute is removed as well.
        Dim ranges = Function(change As Func(Of String, String)) EditSheet(answer, Sub(p)
            For Each spark In p.Worksheet.Descendants(Of X14.Sparkline)()
                spark.Formula.Text = change(spark.Formula.Text)
            Next
            p.Worksheet.Descendants(Of X14.SparklineGroup)().First().Type = Nothing
        End Sub)
        ' No type attribute reads as a line.
        Assert.True(Check(Of Verifier1_2_5)(ranges(Function(f) "'" & f.Replace("!", "'!$").Replace(":", ":$")), answer))
        ' Replacing ":E" with ":D" narrows each data range to A:D, which fails.
        Assert.False(Check(Of Verifier1_2_5)(ranges(Function(f) f.Replace(":E", ":D")), answer))
    End Sub

    Private Shared Function Highlighted(ByVal ranges As String, ByVal limit As Integer) As IO.FileInfo
        Return Coupon(Sub(ws)
            ' ranges is split on spaces, and each piece gets its own greater-than rule with a red
            ' fill. This lets one rule be spread over several ranges.
            For Each range In ranges.Split(" "c)
                ws.Range(range).AddConditionalFormat().WhenGreaterThan(limit).Fill.SetBackgroundColor(XLColor.Red)
            Next
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_2_6_ComparesTheConditionalFormat()
        Assert.True(Check(Of Verifier1_2_6)(Highlighted("G7:G64", 100), Highlighted("G7:G64", 100)))
        Assert.False(Check(Of Verifier1_2_6)(Highlighted("G7:G64", 90), Highlighted("G7:G64", 100)))
    End Sub

    <Fact>
    Public Sub IsSameConditionalFormatting_ComparesWhichCellsTheRulesCover()
        Dim answer = Highlighted("G7:G64", 100)
        ' The rules G7:G30 and G31:G64 together cover the answer's G7:G64 and pass. G7:G63 leaves
        ' G64 without the rule and fails.
        Assert.True(Check(Of Verifier1_2_6)(Highlighted("G7:G30 G31:G64", 100), answer))
        Assert.False(Check(Of Verifier1_2_6)(Highlighted("G7:G63", 100), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_3_1_WantsTheTitleMergedAndCentred()
        Dim title = Function(merge As Boolean, horizontal As XLAlignmentHorizontalValues) Sheet("2月売上記録", Sub(ws)
            ws.Cell("A1").Value = "2月売上記録"
            If merge Then ws.Range("A1:G1").Merge()
            ' Bold and alignment go on A1:G1 whether or not it is merged, so the unmerged case
            ' differs only in the merge.
            ws.Range("A1:G1").Style.Font.SetBold().Alignment.SetHorizontal(horizontal)
        End Sub)
        Dim answer = title(True, Center)
        Assert.True(Check(Of Verifier1_3_1)(title(True, Center), answer))
        Assert.False(Check(Of Verifier1_3_1)(title(False, Center), answer))
        Assert.False(Check(Of Verifier1_3_1)(title(True, XLAlignmentHorizontalValues.Left), answer))
    End Sub

    ''' <summary>The table of the book changed through the Open XML SDK.</summary>
    Private Shared Function EditTable(ByVal file As IO.FileInfo, ByVal change As Action(Of S.Table)) As IO.FileInfo
        ' Takes the first table part of the sheet that EditSheet hands over; the sales books hold
        ' one table.
        Return EditSheet(file, Sub(p) change(p.TableDefinitionParts.First().Table))
    End Function

    ''' <summary>
    ''' The sales table テーブル1 on A3:G38 (A3:G39 with its total row), whose 金額 holds this R1C1
    ''' formula; ClosedXML writes it as the column's calculated formula too.
    ''' </summary>
    Private Shared Function SalesTable(ByVal totals As Boolean, Optional ByVal amount As String = "RC[-2]*RC[-1]", Optional ByVal change As Action(Of IXLTable) = Nothing) As IO.FileInfo
        Return Sheet("2月売上記録", Sub(ws)
            Dim headers = {"日付", "店舗", "商品", "分類", "数量", "単価", "金額"}
            For i = 0 To 6
                ws.Cell(3, i + 1).Value = headers(i)
            Next
            ' Every 数量 and 単価 cell holds 2, so with the default RC[-2]*RC[-1], which is E*F of the
            ' same row, each 金額 row works out to 4.
            ws.Range("E4:F38").Value = 2
            ws.Range("G4:G38").FormulaR1C1 = amount
            Dim table = ws.Range("A3:G38").CreateTable("テーブル1")
            table.ShowTotalsRow = totals
            If totals Then
                ' The total row gets a label under 日付 and a sum under 金額; Verifier1_3_4 tests
                ' change this function.
                table.Field("日付").TotalsRowLabel = "合計"
                table.Field("金額").TotalsRowFunction = XLTotalsRowFunction.Sum
            End If
            ' change runs last, on the finished table, so a test can rename it, restyle it or
            ' overwrite a single cell of it.
            change?.Invoke(table)
        End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_3_2_ComparesTableNameAndStyle()
        Dim restyled As Action(Of IXLTable) = Sub(t) t.Theme = XLTableTheme.TableStyleLight9
        Dim answer = SalesTable(False)
        Assert.True(Check(Of Verifier1_3_2)(SalesTable(False), answer))
        Assert.False(Check(Of Verifier1_3_2)(SalesTable(False, change:=restyled), answer))
        Assert.False(Check(Of Verifier1_3_2)(SalesTable(False, change:=Sub(t) t.Name = "売上"), answer))
        ' Real: the answer has its total row; the work's table may have it or not.
        Assert.True(Check(Of Verifier1_3_2)(SalesTable(False), SalesTable(True), True))
        ' Even with real set and a total row on both sides, a changed theme still fails.
        Assert.False(Check(Of Verifier1_3_2)(SalesTable(True, change:=restyled), SalesTable(True), True))
    End Sub

    <Fact>
    Public Sub IsSameVal_OpenXmlSimpleType_ComparesValuesNotSpellings()
        Dim answer = SalesTable(False)
        ' showRowStripes is written as "true" instead of "1". Both are valid xsd:boolean spellings
        ' of one value, so it passes.
        Assert.True(Check(Of Verifier1_3_2)(EditTable(answer, Sub(t) t.TableStyleInfo.SetAttribute(New OpenXmlAttribute("showRowStripes", "", "true"))), answer))
        ' ySplit is written as "6.0". It is the same number as the answer's 6, so the frozen rows
        ' match.
        Assert.True(Check(Of Verifier1_2_2)(EditSheet(Frozen(6), Sub(p) p.Worksheet.Descendants(Of S.Pane)().First().SetAttribute(New OpenXmlAttribute("ySplit", "", "6.0"))), Frozen(6)))
        ' Missing on one side is not the schema's default.
        Assert.False(Check(Of Verifier1_3_2)(EditTable(answer, Sub(t) t.TableStyleInfo.ShowColumnStripes = Nothing), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_3_3_AcceptsTheCalculatedColumnOrCellFormulas()
        ' Replaces 金額's calculated formula with the structured-reference form of 数量 times 単価 in
        ' the same row.
        Dim structured As Action(Of S.Table) = Sub(t) t.TableColumns.Elements(Of S.TableColumn)().Last().CalculatedColumnFormula.Text = "テーブル1[[#This Row],[数量]]*テーブル1[[#This Row],[単価]]"
        Dim answer = EditTable(SalesTable(False), structured)
        Assert.True(Check(Of Verifier1_3_3)(EditTable(SalesTable(False), structured), answer))
        ' Another calculated formula (here E4*F4): each cell's formula is checked instead.
        Assert.True(Check(Of Verifier1_3_3)(SalesTable(False), answer))
        ' E+F instead of E*F fails both the calculated formula and the per-cell check.
        Assert.False(Check(Of Verifier1_3_3)(SalesTable(False, "RC[-2]+RC[-1]"), answer))
        Dim realAnswer = EditTable(SalesTable(True), structured)
        ' The work's 金額 column loses its child elements, so it has no calculated formula at all.
        ' With real set against the answer with the total row, its cell formulas still pass.
        Assert.True(Check(Of Verifier1_3_3)(EditTable(SalesTable(False), Sub(t) t.TableColumns.Elements(Of S.TableColumn)().Last().RemoveAllChildren()), realAnswer, True))
        Assert.False(Check(Of Verifier1_3_3)(SalesTable(True, "RC[-2]+RC[-1]"), realAnswer, True))
        ' Row 5 keeps row 4's formula.
        Assert.False(Check(Of Verifier1_3_3)(SalesTable(False, change:=Sub(t) t.Worksheet.Cell("G5").FormulaA1 = "E4*F4"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_3_4_ComparesTheTotalRow()
        Dim answer = SalesTable(True)
        Assert.True(Check(Of Verifier1_3_4)(SalesTable(True), answer))
        ' Average instead of sum fails, and a table without a total row fails as well.
        Assert.False(Check(Of Verifier1_3_4)(SalesTable(True, change:=Sub(t) t.Field("金額").TotalsRowFunction = XLTotalsRowFunction.Average), answer))
        Assert.False(Check(Of Verifier1_3_4)(SalesTable(False), answer))
    End Sub

    Private Const Count As String = "売上数集計"

    ''' <summary>
    ''' Nothing gives an empty string, so the chart then has no c:title element at all.
    ''' </summary>
    Private Shared Function Title(ByVal text As String) As String
        If text Is Nothing Then Return ""
        Return "<c:title><c:tx><c:rich><a:bodyPr/><a:p><a:r><a:t>" & text & "</a:t></a:r></a:p></c:rich></c:tx></c:title>"
    End Function

    ''' <summary>The inside of a column chart's chartSpace.</summary>
    Private Shared Function BarChart(ByVal text As String, Optional ByVal orientation As String = "minMax", Optional ByVal style As Integer = 2) As String
        ' Axis ids 1 and 2 make the category and value axes cross each other. Only the category
        ' axis's orientation and the c:style value vary between calls.
        Return "<c:style val=""" & style & """/><c:chart>" & Title(text) & "<c:plotArea><c:barChart><c:barDir val=""col""/><c:axId val=""1""/><c:axId val=""2""/></c:barChart>" &
            "<c:catAx><c:axId val=""1""/><c:scaling><c:orientation val=""" & orientation & """/></c:scaling><c:axPos val=""b""/><c:crossAx val=""2""/></c:catAx>" &
            "<c:valAx><c:axId val=""2""/><c:scaling><c:orientation val=""minMax""/></c:scaling><c:axPos val=""l""/><c:crossAx val=""1""/></c:valAx></c:plotArea></c:chart>"
    End Function

    ''' <summary>The sheet 売上数集計 with these anchors and charts.</summary>
    Private Shared Function Charts(ByVal anchors As String, ByVal ParamArray inner() As String) As IO.FileInfo
        ' The sheet 売上数集計 gets A1 = 1, and then a drawing holding the anchors and the charts. The
        ' anchors name the charts {chart0}, {chart1} in the order of inner.
        Return Edit(Sheet(Count, Sub(ws) ws.Cell("A1").Value = 1), Sub(d) AddDrawing(d, 0, anchors, inner))
    End Function

    Private Shared Function Bar(ByVal text As String, Optional ByVal orientation As String = "minMax", Optional ByVal style As Integer = 2) As IO.FileInfo
        ' A single bar chart anchored from column 0, row 0 to column 5, row 12.
        Return Charts(Anchor(0, 0, 5, 12, ChartFrame("{chart0}")), BarChart(text, orientation, style))
    End Function

    <Fact>
    Public Sub Verifier1_4_1_ComparesTheBarChartTitle()
        Assert.True(Check(Of Verifier1_4_1)(Bar("商品別売上数"), Bar("商品別売上数")))
        Assert.False(Check(Of Verifier1_4_1)(Bar("売上数"), Bar("商品別売上数")))
        Assert.False(Check(Of Verifier1_4_1)(Bar(Nothing), Bar("商品別売上数")))
    End Sub

    <Fact>
    Public Sub Verifier1_4_2_ComparesTheChartStyle()
        Assert.True(Check(Of Verifier1_4_2)(Bar("売上", style:=2), Bar("売上", style:=2)))
        Assert.False(Check(Of Verifier1_4_2)(Bar("売上", style:=3), Bar("売上", style:=2)))
    End Sub

    <Fact>
    Public Sub GetChartStyleId_PrefersTheChartStylePart()
        ' Adds a ChartStylePart with this id to the first chart of the sheet's drawing.
        Dim styled = Function(file As IO.FileInfo, id As UInteger) EditSheet(file, Sub(p) p.DrawingsPart.ChartParts.First().AddNewPart(Of ChartStylePart)().ChartStyle =
            New DocumentFormat.OpenXml.Office2013.Drawing.ChartStyle.ChartStyle() With {.Id = id})
        Dim answer = styled(Bar("売上", style:=2), 201)
        ' c:style 3 against 2 still passes because both charts carry style part 201. With equal
        ' c:style, part 202 fails.
        Assert.True(Check(Of Verifier1_4_2)(styled(Bar("売上", style:=3), 201), answer))
        Assert.False(Check(Of Verifier1_4_2)(styled(Bar("売上", style:=2), 202), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_3_ComparesAxisOrder()
        ' Only the category axis orientation differs: minMax against maxMin fails.
        Assert.True(Check(Of Verifier1_4_3)(Bar("売上", "maxMin"), Bar("売上", "maxMin")))
        Assert.False(Check(Of Verifier1_4_3)(Bar("売上", "minMax"), Bar("売上", "maxMin")))
    End Sub

    ''' <summary>
    ''' The bar chart グラフ 1 and a pie-of-pie chart グラフ 2 anchored from G2 to this end (0-based
    ''' column and row; the column at this offset).
    ''' </summary>
    Private Shared Function PieOfPie(ByVal toColumn As Integer, ByVal toRow As Integer, Optional ByVal secondPieSize As Integer = 75, Optional ByVal offset As Integer = 0, Optional ByVal barName As String = "グラフ 1", Optional ByVal pieTitle As String = "内訳") As IO.FileInfo
        ' The pie's categories and values point at A2:A3 and B2:B3 of 売上数集計. secondPieSize is the
        ' value the tests vary.
        Dim pie = "<c:chart>" & Title(pieTitle) & "<c:plotArea><c:ofPieChart><c:ofPieType val=""pie""/><c:varyColors val=""1""/><c:ser><c:idx val=""0""/><c:order val=""0""/>" &
            "<c:cat><c:strRef><c:f>売上数集計!$A$2:$A$3</c:f><c:strCache><c:ptCount val=""2""/><c:pt idx=""0""><c:v>A</c:v></c:pt><c:pt idx=""1""><c:v>B</c:v></c:pt></c:strCache></c:strRef></c:cat>" &
            "<c:val><c:numRef><c:f>売上数集計!$B$2:$B$3</c:f></c:numRef></c:val></c:ser><c:dLbls><c:showVal val=""1""/></c:dLbls><c:gapWidth val=""100""/>" &
            "<c:secondPieSize val=""" & secondPieSize & """/></c:ofPieChart></c:plotArea><c:legend><c:legendPos val=""r""/></c:legend></c:chart>"
        ' The pie's frame gets id 3 instead of ChartFrame's 2, so the bar keeps id 2 even when
        ' renamed. The last Replace acts on the pie anchor only, setting the zero colOff before
        ' the to-row to offset; offset 0 changes nothing.
        Dim anchors = Anchor(0, 0, 5, 12, ChartFrame("{chart0}", barName)) &
            Anchor(6, 1, toColumn, toRow, ChartFrame("{chart1}", "グラフ 2").Replace("id=""2""", "id=""3""")).Replace("<xdr:colOff>0</xdr:colOff><xdr:row>" & toRow, "<xdr:colOff>" & offset & "</xdr:colOff><xdr:row>" & toRow)
        Return Charts(anchors, BarChart("商品別売上数"), pie)
    End Function

    <Fact>
    Public Sub Verifier1_4_4_ComparesThePieOfPieChartAndItsPlace()
        Assert.True(Check(Of Verifier1_4_4)(PieOfPie(12, 12), PieOfPie(12, 12)))
        ' A second pie of 50 instead of 75 fails. The next case moves the pie's end to column 14
        ' and fails.
        Assert.False(Check(Of Verifier1_4_4)(PieOfPie(12, 12, 50), PieOfPie(12, 12)))
        Assert.False(Check(Of Verifier1_4_4)(PieOfPie(14, 12), PieOfPie(12, 12)))
        ' The bar chart renamed, but still id 2.
        Assert.False(Check(Of Verifier1_4_4)(PieOfPie(12, 12, barName:="グラフ 5"), PieOfPie(12, 12)))
        ' The pie's title is not checked.
        Assert.True(Check(Of Verifier1_4_4)(PieOfPie(12, 12, pieTitle:=Nothing), PieOfPie(12, 12)))
    End Sub

    <Fact>
    Public Sub IsSameCellAddress_TakesAnEndOnTheFarEdgeAsInTheCell()
        ' An end at offset 0 of column 13, row 13 still matches the answer's end at column 12, row
        ' 12.
        Assert.True(Check(Of Verifier1_4_4)(PieOfPie(13, 13), PieOfPie(12, 12)))
        ' The same end pushed 5 units into column 13 fails.
        Assert.False(Check(Of Verifier1_4_4)(PieOfPie(13, 13, offset:=5), PieOfPie(12, 12)))
    End Sub
End Class
