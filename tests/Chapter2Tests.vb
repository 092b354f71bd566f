Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports S = DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Builds small workbooks with ClosedXML and checks which verifier results each one gets when
''' compared with an answer workbook. Each task's builder takes an optional change delegate that
''' runs after its defaults. A test builds the answer without a change, then builds a work that is
''' either identical or differs in one detail. It asserts True for the identical build and False for
''' the deviation. Parts that ClosedXML does not write are patched in afterwards as raw Open XML
''' through Edit or EditSheet, such as drawings, charts, print titles, sort states and chart user
''' shapes. Tests that pass real:=True expect some tolerances that the default mode does not grant.
''' </summary>
Public Class Chapter2Tests

    ''' <summary>A copy of the book whose first sheet's drawing holds this anchor's content, from B2.</summary>
    Private Shared Function WithDrawing(ByVal file As IO.FileInfo, ByVal content As String) As IO.FileInfo
        ' The first argument 0 of AddDrawing selects the first sheet. The anchor's first pair (1,
        ' 1) is column B, row 2 counted from zero, which matches the summary's B2.
        Return Edit(file, Sub(d) AddDrawing(d, 0, Anchor(1, 1, 5, 8, content)))
    End Function

    ' 2-1: 売上記録 with texts in A3:H4, columns C, D and H wider, gridlines printed.
    Private Shared Function Sales(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        ' Row 3 gets the headings 見出し1 to 見出し8 and row 4 gets the numbers 100 to 800, so A3:H4
        ' holds both text and numeric cells.
        Return Sheet("売上記録", Sub(ws)
                                 For c = 1 To 8
                                     ws.Cell(3, c).Value = "見出し" & c
                                     ws.Cell(4, c).Value = c * 100
                                     ' Columns 3, 4 and 8 are C, D and H, so those three get width
                                     ' 15 and the other five get 9. These are the widths that
                                     ' Verifier2_1_1 compares.
                                     ws.Column(c).Width = If(c = 3 OrElse c = 4 OrElse c = 8, 15, 9)
                                 Next
                                 ws.PageSetup.ShowGridlines = True
                                 ' The change runs last, so it can override any default above, for
                                 ' example widening H to 30 or turning gridline printing off.
                                 change?.Invoke(ws)
                             End Sub)
    End Function

    ''' <summary>The book with the col element that holds this column marked as fitted to its contents.</summary>
    Private Shared Function BestFit(ByVal file As IO.FileInfo, ByVal column As Integer) As IO.FileInfo
        ' Picks the first col element whose inclusive Min..Max span covers the column. For column
        ' 8, a col with Min 8 and Max 8 matches, and so would a span such as 5..8. First throws if
        ' no col element covers the column, so the column must have been given a width by the
        ' builder.
        Return EditSheet(file, Sub(p) p.Worksheet.Descendants(Of S.Column)().First(Function(c) c.Min.Value <= column AndAlso column <= c.Max.Value).BestFit = True)
    End Function

    <Fact>
    Public Sub Verifier2_1_1_AcceptsFittedOrSameWidthsAndFailsOtherColumnsChanged()
        Dim answer = Sales()
        ' Two separate builds with no change must compare equal; this is the baseline that every
        ' False case below is measured against.
        Assert.True(Check(Of Verifier2_1_1)(Sales(), answer))
        ' A fitted column passes whatever its width; an unfitted one needs the answer's width.
        Assert.True(Check(Of Verifier2_1_1)(BestFit(Sales(Sub(ws) ws.Column("H").Width = 30), 8), answer))
        Assert.False(Check(Of Verifier2_1_1)(Sales(Sub(ws) ws.Column("H").Width = 30), answer))
        ' Mistake: column A fitted as well.
        Assert.False(Check(Of Verifier2_1_1)(BestFit(Sales(), 1), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_1_2_ComparesTheTextsOfA3ToH92()
        Dim answer = Sales()
        Assert.True(Check(Of Verifier2_1_2)(Sales(), answer))
        ' Nothing in the builder writes H92, so one value in the last cell of the compared range
        ' is enough to make the texts differ.
        Assert.False(Check(Of Verifier2_1_2)(Sales(Sub(ws) ws.Cell("H92").Value = "x"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_1_4_ComparesPrintedGridlines()
        Dim answer = Sales()
        Assert.True(Check(Of Verifier2_1_4)(Sales(), answer))
        ' Only the printed-gridline option differs here; the sheet view's gridlines are not
        ' touched.
        Assert.False(Check(Of Verifier2_1_4)(Sales(Sub(ws) ws.PageSetup.ShowGridlines = False), answer))
    End Sub

    ''' <summary>The sales book with these print titles, written as Excel writes them.</summary>
    Private Shared Function PrintTitles(ByVal reference As String) As IO.FileInfo
        ' DefinedNames goes straight after Sheets, which is where definedNames belongs in the
        ' workbook element's schema order. LocalSheetId 0 scopes the built-in name to the first
        ' sheet, as Excel does for print titles.
        Return Edit(Sales(), Sub(d) d.WorkbookPart.Workbook.InsertAfter(New S.DefinedNames(New S.DefinedName(reference) With {.Name = "_xlnm.Print_Titles", .LocalSheetId = 0UI}), d.WorkbookPart.Workbook.Sheets))
    End Function

    <Fact>
    Public Sub Verifier2_1_5_NeedsRow3AloneAsPrintTitles()
        Dim answer = Sales()
        ' "$3:$3" repeats row 3 alone, which passes; "$3:$4" also takes in row 4, which fails.
        Assert.True(Check(Of Verifier2_1_5)(PrintTitles("売上記録!$3:$3"), answer))
        Assert.False(Check(Of Verifier2_1_5)(PrintTitles("売上記録!$3:$4"), answer))
    End Sub

    <Fact>
    Public Sub IsSamePrintOptions_ReadsMissingAsOffAndComparesCentering()
        ' The answer is built with gridline printing off, so that every print option in it is off.
        Dim answer = Sales(Sub(ws) ws.PageSetup.ShowGridlines = False)
        ' ClosedXML writes every option as "0"; the work has no printOptions at all.
        Assert.True(Check(Of Verifier2_1_4)(EditSheet(answer, Sub(p) p.Worksheet.GetFirstChild(Of S.PrintOptions)().Remove()), answer))
        ' Horizontal centering alone differs from the default Sales book, so centering is part of
        ' the comparison.
        Assert.False(Check(Of Verifier2_1_4)(Sales(Sub(ws) ws.PageSetup.CenterHorizontally = True), Sales()))
    End Sub

    <Fact>
    Public Sub IsSameString_SeparateIndexesFindTheSheetInEachWorkbook()
        Dim answer = Sales()
        ' The work puts 表紙 first, so 売上記録 stands second in the work but first in the answer. It
        ' has no widths or gridline settings, which do not matter because Verifier2_1_2 compares
        ' only texts.
        Dim moved = Book(Sub(wb)
                             wb.AddWorksheet("表紙")
                             Dim ws = wb.AddWorksheet("売上記録")
                             For c = 1 To 8
                                 ws.Cell(3, c).Value = "見出し" & c
                                 ws.Cell(4, c).Value = c * 100
                             Next
                         End Sub)
        Assert.True(Check(Of Verifier2_1_2)(moved, answer))
        ' This work has no sheet named 売上記録, only 売上 with A3 filled, and it is expected to fail
        ' even though that one cell matches.
        Assert.False(Check(Of Verifier2_1_2)(Sheet("売上", Sub(ws) ws.Cell("A3").Value = "見出し1"), answer))
    End Sub

    ' 2-2: 案内 with B5:B12 bold and centred, A13:B13 merged and filled, A14:D18 italic, no gridlines.
    Private Shared Function Guide(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("案内", Sub(ws)
                               ' Bold and centred alignment are set on B5:B12 in one chained
                               ' style.
                               ws.Range("B5:B12").Style.Font.SetBold().Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)
                               ' Merge returns the merged range, so the fill is set on A13:B13 as
                               ' a whole.
                               ws.Range("A13:B13").Merge().Style.Fill.SetBackgroundColor(XLColor.LightBlue)
                               ws.Range("A14:D18").Style.Font.SetItalic()
                               ' This is the sheet view's gridline setting, unlike the print
                               ' setting used for 売上記録.
                               ws.ShowGridLines = False
                               change?.Invoke(ws)
                           End Sub)
    End Function

    ''' <summary>A text box with a linear gradient fill at this angle.</summary>
    Private Shared Function GradientTextBox(ByVal angle As String) As String
        ' Builds a two-stop gradient with stops at positions 0 and 100000, that is 0% and 100%.
        ' The first stop is accent1 with luminance modulation 40% and offset 60%; the second is
        ' plain accent1. ang is in 60000ths of a degree, so "5400000" is 90° and "0" is 0°.
        Return "<xdr:sp macro="""" textlink=""""><xdr:nvSpPr><xdr:cNvPr id=""3"" name=""TextBox 2""/><xdr:cNvSpPr txBox=""1""/></xdr:nvSpPr><xdr:spPr><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom>" &
               "<a:gradFill><a:gsLst><a:gs pos=""0""><a:schemeClr val=""accent1""><a:lumMod val=""40000""/><a:lumOff val=""60000""/></a:schemeClr></a:gs><a:gs pos=""100000""><a:schemeClr val=""accent1""/></a:gs></a:gsLst>" &
               "<a:lin ang=""" & angle & """ scaled=""1""/></a:gradFill></xdr:spPr><xdr:txBody><a:bodyPr/><a:p><a:r><a:rPr lang=""ja-JP""/><a:t>ご案内</a:t></a:r></a:p></xdr:txBody></xdr:sp>"
    End Function

    ''' <summary>A picture with a rounded frame, a shadow of this blur and a bevel.</summary>
    Private Shared Function ShadowPicture(ByVal blur As String) As String
        ' Lengths are in EMU at 12700 per point: blurRad "76200" is 6 pt and "50800" is 4 pt, dist
        ' 38100 is 3 pt, and the bevel is 5 pt wide and 2 pt high. dir 2700000 is 45°. The blip
        ' has no embed, so no image part is needed.
        Return "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=""4"" name=""図 3""/><xdr:cNvPicPr/></xdr:nvPicPr><xdr:blipFill><a:blip/></xdr:blipFill><xdr:spPr><a:prstGeom prst=""roundRect""><a:avLst/></a:prstGeom>" &
               "<a:effectLst><a:outerShdw blurRad=""" & blur & """ dist=""38100"" dir=""2700000"" algn=""tl"" rotWithShape=""0""><a:srgbClr val=""000000""><a:alpha val=""40000""/></a:srgbClr></a:outerShdw></a:effectLst>" &
               "<a:sp3d><a:bevelT w=""63500"" h=""25400""/></a:sp3d></xdr:spPr></xdr:pic>"
    End Function

    <Fact>
    Public Sub Verifier2_2_1_ComparesTheTextBoxGradient()
        ' The answer's gradient is at 90°; the second work is identical apart from an angle of 0°,
        ' which must fail.
        Dim answer = WithDrawing(Guide(), GradientTextBox("5400000"))
        Assert.True(Check(Of Verifier2_2_1)(WithDrawing(Guide(), GradientTextBox("5400000")), answer))
        Assert.False(Check(Of Verifier2_2_1)(WithDrawing(Guide(), GradientTextBox("0")), answer))
        ' A stop in an RGB colour matches no stop in a theme colour.
        Assert.False(Check(Of Verifier2_2_1)(WithDrawing(Guide(), GradientTextBox("5400000").Replace("<a:schemeClr val=""accent1""/>", "<a:srgbClr val=""4472C4""/>")), answer))
        ' The answer's sheet is found in the answer, wherever the work's stands.
        Dim withCover = WithDrawing(Guide(Sub(ws) ws.Workbook.AddWorksheet("表紙")), GradientTextBox("5400000"))
        ' The change delegate appends 表紙 after 案内, so the answer has two sheets. The work handed
        ' to Check is FirstSheetLast's copy of the same book, and it must still pass.
        Assert.True(Check(Of Verifier2_2_1)(FirstSheetLast(withCover), withCover))
    End Sub

    <Fact>
    Public Sub Verifier2_2_2_ComparesB5ToB12AndMistakesInA6OrC6()
        Dim answer = Guide()
        Assert.True(Check(Of Verifier2_2_2)(Guide(), answer))
        ' B7 lies inside B5:B12, so losing its bold breaks the match.
        Assert.False(Check(Of Verifier2_2_2)(Guide(Sub(ws) ws.Cell("B7").Style.Font.Bold = False), answer))
        ' C6 lies outside the formatted range, yet a bold C6 still fails, which shows that cells
        ' next to the range are compared.
        Assert.False(Check(Of Verifier2_2_2)(Guide(Sub(ws) ws.Cell("C6").Style.Font.Bold = True), answer))
        ' The cover's A6 is bold and 案内's is not: the answer's A6 is read on the answer's 案内.
        Dim withCover = Guide(Sub(ws) ws.Workbook.AddWorksheet("表紙").Cell("A6").Style.Font.Bold = True)
        ' In withCover, 表紙 has a bold A6 and 案内 does not; passing requires each book's A6 to be
        ' read on its own 案内 sheet.
        Assert.True(Check(Of Verifier2_2_2)(FirstSheetLast(withCover), withCover))
    End Sub

    <Fact>
    Public Sub Verifier2_2_3_NeedsA13ToB13Merged()
        Dim answer = Guide()
        Assert.True(Check(Of Verifier2_2_3)(Guide(), answer))
        ' Unmerging leaves the fill in place, so only the merge state differs.
        Assert.False(Check(Of Verifier2_2_3)(Guide(Sub(ws) ws.Range("A13:B13").Unmerge()), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_4_ComparesTheFormatsOfA14ToD18()
        Dim answer = Guide()
        Assert.True(Check(Of Verifier2_2_4)(Guide(), answer))
        ' D18 is the last cell of A14:D18, which shows that the compared area reaches that corner.
        Assert.False(Check(Of Verifier2_2_4)(Guide(Sub(ws) ws.Cell("D18").Style.Font.Italic = False), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_5_ComparesThePictureStyle()
        Dim answer = WithDrawing(Guide(), ShadowPicture("76200"))
        Assert.True(Check(Of Verifier2_2_5)(WithDrawing(Guide(), ShadowPicture("76200")), answer))
        ' Only the shadow blur differs, 6 pt against 4 pt, and that is enough to fail.
        Assert.False(Check(Of Verifier2_2_5)(WithDrawing(Guide(), ShadowPicture("50800")), answer))
        Dim withCover = WithDrawing(Guide(Sub(ws) ws.Workbook.AddWorksheet("表紙")), ShadowPicture("76200"))
        ' Same layout as the 2-2-1 case: the cover sheet follows 案内 in the answer, and the work is
        ' reordered by FirstSheetLast.
        Assert.True(Check(Of Verifier2_2_5)(FirstSheetLast(withCover), withCover))
    End Sub

    <Fact>
    Public Sub Verifier2_2_6_ComparesGridlinesShown()
        Dim answer = Guide()
        Assert.True(Check(Of Verifier2_2_6)(Guide(), answer))
        ' Showing gridlines is the only change from the answer's hidden gridlines.
        Assert.False(Check(Of Verifier2_2_6)(Guide(Sub(ws) ws.ShowGridLines = True), answer))
    End Sub

    <Fact>
    Public Sub IsSameSheetViewValues_ReadsMissingAttributesAsDefaults()
        Dim answer = Guide()
        ' ShowZeros written as True equals the schema default that applies when the attribute is
        ' absent, so an explicit default still matches.
        Assert.True(Check(Of Verifier2_2_6)(EditSheet(Guide(), Sub(p) p.Worksheet.SheetViews.GetFirstChild(Of S.SheetView)().ShowZeros = True), answer))
        ' PageLayout differs from the default normal view, so it must fail.
        Assert.False(Check(Of Verifier2_2_6)(EditSheet(Guide(), Sub(p) p.Worksheet.SheetViews.GetFirstChild(Of S.SheetView)().View = S.SheetViewValues.PageLayout), answer))
    End Sub

    ' 2-3: 研修受講者 with a table from A3 to G(lastRow).
    Private Shared Function Trainees(Optional ByVal lastRow As Integer = 23, Optional ByVal change As Action(Of IXLTable) = Nothing) As IO.FileInfo
        ' Row 3 gets seven headers and column A gets 1 to lastRow−3. With the default of 23 that
        ' is rows 4 to 23 numbered 1 to 20, so the table A3:G23 has one header row and 20 data
        ' rows.
        Return Sheet("研修受講者", Sub(ws)
                                  Dim names = {"番号", "氏名", "部署", "基礎研修", "応用研修", "評価", "備考"}
                                  For c = 1 To 7
                                      ws.Cell(3, c).Value = names(c - 1)
                                  Next
                                  For row = 4 To lastRow
                                      ws.Cell(row, 1).Value = row - 3
                                  Next
                                  Dim table = ws.Range("A3:G" & lastRow).CreateTable()
                                  ' The delegate receives the table rather than the sheet; it can
                                  ' reach the sheet through Worksheet.
                                  change?.Invoke(table)
                              End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_3_1_FailsATableAtI3AndNeedsTheListTable()
        Dim answer = Trainees()
        Assert.True(Check(Of Verifier2_3_1)(Trainees(), answer))
        ' I3 is given a header text before a second table named Extra is created on I3:J8, so the
        ' sheet ends up with two tables.
        Assert.False(Check(Of Verifier2_3_1)(Trainees(change:=Sub(t)
                                                                  t.Worksheet.Cell("I3").Value = "日付"
                                                                  t.Worksheet.Range("I3:J8").CreateTable("Extra")
                                                              End Sub), answer))
        ' Mistake: the list is no table at all; in real mode a table to row 24 serves.
        Assert.False(Check(Of Verifier2_3_1)(Sheet("研修受講者", Sub(ws) ws.Cell("A3").Value = "番号"), answer))
        ' In real mode, a table that runs one row further than the answer's (A3:G24 against
        ' A3:G23) is still accepted.
        Assert.True(Check(Of Verifier2_3_1)(Trainees(24), answer, real:=True))
    End Sub

    <Fact>
    Public Sub Verifier2_3_2_ComparesTheLastColumnOption()
        Dim answer = Trainees(change:=Sub(t) t.EmphasizeLastColumn = True)
        Assert.True(Check(Of Verifier2_3_2)(Trainees(change:=Sub(t) t.EmphasizeLastColumn = True), answer))
        Assert.False(Check(Of Verifier2_3_2)(Trainees(), answer))
        ' Real mode: the answer's table reaches row 24; a work table left at row 23 is graded too.
        Dim realAnswer = Trainees(24, Sub(t) t.EmphasizeLastColumn = True)
        Assert.True(Check(Of Verifier2_3_2)(Trainees(change:=Sub(t) t.EmphasizeLastColumn = True), realAnswer, real:=True))
        Assert.False(Check(Of Verifier2_3_2)(Trainees(24), realAnswer, real:=True))
        ' An empty 研修受講者 sheet has no table, so there is nothing whose options could match.
        Assert.False(Check(Of Verifier2_3_2)(Sheet("研修受講者"), realAnswer, real:=True))
    End Sub

    ''' <summary>The trainees' rows in descending order of number, with or without the table's sort state.</summary>
    Private Shared Function SortedTrainees(ByVal lastRow As Integer, ByVal withSortState As Boolean) As IO.FileInfo
        ' Numbers are written in reverse. With lastRow 23, row 4 gets 23+1−4 = 20 and row 23 gets
        ' 1, so the cells already read as a descending sort.
        Dim file = Trainees(lastRow, Sub(t)
                                         For row = 4 To lastRow
                                             t.Worksheet.Cell(row, 1).Value = lastRow + 1 - row
                                         Next
                                     End Sub)
        ' Without the sort state, the file differs from the sorted answer only in that missing
        ' element.
        If Not withSortState Then Return file
        ' Appends a sortState to the first table's autoFilter on the first sheet. Its range covers
        ' only the data rows A4:G{lastRow}, with one descending condition on column A, so the
        ' header row is left out.
        Return Edit(file, Sub(d) d.WorkbookPart.WorksheetParts.First().TableDefinitionParts.First().Table.AutoFilter.Append(
                              New S.SortState(New S.SortCondition() With {.Descending = True, .Reference = "A4:A" & lastRow}) With {.Reference = "A4:G" & lastRow}))
    End Function

    <Fact>
    Public Sub Verifier2_3_3_ComparesTheSortStateOrElseTheSortedTexts()
        Dim answer = SortedTrainees(23, True)
        Assert.True(Check(Of Verifier2_3_3)(SortedTrainees(23, True), answer))
        ' Sorted texts with no sort state still pass, per the test name's fallback to comparing
        ' the texts.
        Assert.True(Check(Of Verifier2_3_3)(SortedTrainees(23, False), answer))
        ' The plain build numbers rows 1 to 20 in ascending order, so neither the sort state nor
        ' the texts match.
        Assert.False(Check(Of Verifier2_3_3)(Trainees(), answer))
        Assert.True(Check(Of Verifier2_3_3)(SortedTrainees(24, True), SortedTrainees(24, True), real:=True))
        ' A table to row 24 left unsorted fails in real mode too, so real mode's tolerance for the
        ' table's extent does not extend to the order.
        Assert.False(Check(Of Verifier2_3_3)(Trainees(24), SortedTrainees(24, True), real:=True))
    End Sub

    ''' <summary>The trainees' table with a total row: a label in 氏名, this function in 基礎研修 and a sum in 評価; 備考 under this name.</summary>
    Private Shared Function TraineesTotal(ByVal training As XLTotalsRowFunction, ByVal grade As XLTotalsRowFunction, Optional ByVal note As String = "備考") As IO.FileInfo
        ' Turns on the total row, puts the label 合計 under 氏名, sets the given functions on 基礎研修 and
        ' 評価, and renames 備考 only when note differs from the default.
        Return Trainees(change:=Sub(t)
                                    t.ShowTotalsRow = True
                                    t.Field("氏名").TotalsRowLabel = "合計"
                                    t.Field("基礎研修").TotalsRowFunction = training
                                    t.Field("評価").TotalsRowFunction = grade
                                    t.Field("備考").Name = note
                                End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_3_4_ComparesTheTotalRowAndAcceptsCountNumbersForTrainings()
        Dim answer = TraineesTotal(XLTotalsRowFunction.Count, XLTotalsRowFunction.Sum)
        ' The answer uses Count in 基礎研修, while the work uses CountNumbers there, and this is
        ' accepted.
        Assert.True(Check(Of Verifier2_3_4)(TraineesTotal(XLTotalsRowFunction.CountNumbers, XLTotalsRowFunction.Sum), answer))
        ' Average in place of Sum on 評価 is not accepted.
        Assert.False(Check(Of Verifier2_3_4)(TraineesTotal(XLTotalsRowFunction.Count, XLTotalsRowFunction.Average), answer))
        ' A renamed column that has no total passes; a training column without a function fails.
        Assert.True(Check(Of Verifier2_3_4)(TraineesTotal(XLTotalsRowFunction.Count, XLTotalsRowFunction.Sum, "メモ"), answer))
        ' Removing the function from the training column fails, unlike renaming the untotalled 備考
        ' column.
        Assert.False(Check(Of Verifier2_3_4)(TraineesTotal(XLTotalsRowFunction.None, XLTotalsRowFunction.Sum), answer))
    End Sub

    ' 2-4: ランキング分析 with a radar chart.
    Private Shared Function Series(ByVal index As Integer, ByVal color As String, Optional ByVal values As String = Nothing) As String
        ' The series at index i reads row 3+i. Index 0 takes its name from B3 and its values from
        ' C3:G3; index 1 takes B4 and C4:G4. All series share the categories in C2:G2.
        Dim row = 3 + index
        ' One fill string serves the line colour, the marker fill and the marker outline, so a
        ' single scheme colour governs the whole series.
        Dim fill = "<a:solidFill><a:schemeClr val=""" & color & """/></a:solidFill>"
        Return $"<c:ser><c:idx val=""{index}""/><c:order val=""{index}""/><c:tx><c:strRef><c:f>ランキング分析!$B${row}</c:f></c:strRef></c:tx><c:spPr><a:ln>{fill}</a:ln></c:spPr>" &
               $"<c:marker><c:spPr>{fill}<a:ln>{fill}</a:ln></c:spPr></c:marker><c:cat><c:strRef><c:f>ランキング分析!$C$2:$G$2</c:f></c:strRef></c:cat>" &
               $"<c:val><c:numRef><c:f>{If(values, $"ランキング分析!$C${row}:$G${row}")}</c:f></c:numRef></c:val></c:ser>"
    End Function

    Private Shared Function Paragraph(ByVal text As String) As String
        ' Wraps the text in one run with no run properties; two calls therefore give a title on
        ' two lines.
        Return "<a:p><a:r><a:t>" & text & "</a:t></a:r></a:p>"
    End Function

    ''' <summary>The sheet with a radar chart of these series under this title (paragraphs; Nothing: no title), and these cdr: user shapes on it.</summary>
    Private Shared Function Ranking(ByVal series As String, Optional ByVal title As String = "<a:p><a:r><a:t>科目別</a:t></a:r></a:p>", Optional ByVal userShapes As String = Nothing) As IO.FileInfo
        ' Only B3 gets a value. The drawing anchor starts at A1, and AddDrawing receives the chart
        ' XML as a further argument.
        Return Edit(Sheet("ランキング分析", Sub(ws) ws.Cell("B3").Value = "1位"),
                    Sub(d)
                        ' A title of Nothing drops the c:title element entirely rather than
                        ' writing an empty one; any other value is inserted as the rich text's
                        ' paragraphs.
                        AddDrawing(d, 0, Anchor(0, 0, 6, 15, ChartFrame("{chart0}")),
                                   "<c:chart>" & If(title Is Nothing, "", "<c:title><c:tx><c:rich><a:bodyPr/>" & title & "</c:rich></c:tx></c:title>") & "<c:plotArea><c:radarChart><c:radarStyle val=""marker""/>" & series & "</c:radarChart></c:plotArea></c:chart>")
                        ' With no user shapes, the chart gets no chart drawing part at all.
                        If userShapes Is Nothing Then Return
                        ' Adds a chart drawing part to the first chart of the first sheet's
                        ' drawing. The wrapper string declares the c, cdr and a namespaces so that
                        ' the shapes' prefixes resolve when the XML is parsed.
                        d.WorkbookPart.WorksheetParts.First().DrawingsPart.ChartParts.First().AddNewPart(Of ChartDrawingPart)().UserShapes = New DocumentFormat.OpenXml.Drawing.Charts.UserShapes(
                            "<c:userShapes xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:cdr=""http://schemas.openxmlformats.org/drawingml/2006/chartDrawing"" " &
                            "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"">" & userShapes & "</c:userShapes>")
                    End Sub)
    End Function

    ''' <summary>
    ''' Built once and shared by several tests: a series for row 3 in accent1 and a series for row 4
    ''' in accent2.
    ''' </summary>
    Private Shared ReadOnly TwoSeries As String = Series(0, "accent1") & Series(1, "accent2")

    <Fact>
    Public Sub Verifier2_4_1_ComparesTheSeriesRanges()
        Dim answer = Ranking(TwoSeries)
        Assert.True(Check(Of Verifier2_4_1)(Ranking(TwoSeries), answer))
        ' The second series stops at F4 instead of G4, one value short.
        Assert.False(Check(Of Verifier2_4_1)(Ranking(Series(0, "accent1") & Series(1, "accent2", "ランキング分析!$C$4:$F$4")), answer))
        ' A series with no name, or a typed one, has no name reference.
        Dim nameReference = "<c:strRef><c:f>ランキング分析!$B$4</c:f></c:strRef>"
        ' Removing the whole c:tx leaves the series unnamed.
        Assert.False(Check(Of Verifier2_4_1)(Ranking(Series(0, "accent1") & Series(1, "accent2").Replace("<c:tx>" & nameReference & "</c:tx>", "")), answer))
        ' Swapping the reference for a literal c:v keeps the visible name 2位 but drops the link to
        ' B4, and that still fails.
        Assert.False(Check(Of Verifier2_4_1)(Ranking(Series(0, "accent1") & Series(1, "accent2").Replace(nameReference, "<c:v>2位</c:v>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_2_ComparesTheTitleAndItsLines()
        Dim answer = Ranking(TwoSeries, Paragraph("科目別") & Paragraph("ランキング"))
        Assert.True(Check(Of Verifier2_4_2)(Ranking(TwoSeries, Paragraph("科目別") & Paragraph("ランキング")), answer))
        ' The same words in a single paragraph fail, so the title's line breaks are compared as
        ' well as its text.
        Assert.False(Check(Of Verifier2_4_2)(Ranking(TwoSeries, Paragraph("科目別ランキング")), answer))
        ' No title, or no chart at all, fails.
        Assert.False(Check(Of Verifier2_4_2)(Ranking(TwoSeries, Nothing), answer))
        ' A sheet without any drawing must yield False.
        Assert.False(Check(Of Verifier2_4_2)(Sheet("ランキング分析"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_3_ComparesTheSeriesColoursAndInRealModeOnlyTheSeriesOfBoth()
        Dim answer = Ranking(TwoSeries)
        Assert.True(Check(Of Verifier2_4_3)(Ranking(TwoSeries), answer))
        ' Changing only the second series' colour from accent2 to accent6 fails.
        Assert.False(Check(Of Verifier2_4_3)(Ranking(Series(0, "accent1") & Series(1, "accent6")), answer))
        Dim threeSeries = Ranking(TwoSeries & Series(2, "accent3"))
        Assert.False(Check(Of Verifier2_4_3)(threeSeries, answer))
        ' In real mode, the third series has no counterpart in the answer and is ignored, so the
        ' two shared series decide the result.
        Assert.True(Check(Of Verifier2_4_3)(threeSeries, answer, real:=True))
    End Sub

    ''' <summary>A text box on the chart whose first run has these properties.</summary>
    Private Shared Function ChartTextBox(ByVal runProperties As String) As String
        ' relSizeAnchor positions are fractions of the chart's size. The box spans from 70% to
        ' 100% of the width and from 0 to 10% of the height, that is the top-right corner.
        ' runProperties is spliced in before a:t, so it must be a whole a:rPr element.
        Return "<cdr:relSizeAnchor><cdr:from><cdr:x>0.7</cdr:x><cdr:y>0</cdr:y></cdr:from><cdr:to><cdr:x>1</cdr:x><cdr:y>0.1</cdr:y></cdr:to><cdr:sp macro="""" textlink="""">" &
               "<cdr:nvSpPr><cdr:cNvPr id=""2"" name=""テキスト ボックス 1""/><cdr:cNvSpPr txBox=""1""/></cdr:nvSpPr><cdr:spPr/><cdr:txBody><a:bodyPr/><a:p><a:r>" &
               runProperties & "<a:t>単位：点</a:t></a:r></a:p></cdr:txBody></cdr:sp></cdr:relSizeAnchor>"
    End Function

    <Fact>
    Public Sub Verifier2_4_4_ComparesTheChartTextBoxAndFailsWithoutOne()
        Dim answer = Ranking(TwoSeries, userShapes:=ChartTextBox("<a:rPr lang=""ja-JP""/>"))
        Assert.True(Check(Of Verifier2_4_4)(Ranking(TwoSeries, userShapes:=ChartTextBox("<a:rPr lang=""ja-JP""/>")), answer))
        ' Only the run's red fill differs from the answer's plain run.
        Assert.False(Check(Of Verifier2_4_4)(Ranking(TwoSeries, userShapes:=ChartTextBox("<a:rPr lang=""ja-JP""><a:solidFill><a:srgbClr val=""FF0000""/></a:solidFill></a:rPr>")), answer))
        ' A chart without user shapes has no text box to compare.
        Assert.False(Check(Of Verifier2_4_4)(Ranking(TwoSeries), answer))
        Assert.False(Check(Of Verifier2_4_4)(Sheet("ランキング分析"), answer))
    End Sub

    ' 2-5: 請求書 with F16's formula, a print area, margins and a tab colour.
    Private Shared Function Invoice(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("請求書", Sub(ws)
                                ' These four settings are what the 2-5 verifiers read: the F16
                                ' formula, the print area A1:F20, a left margin of 1, and a tab
                                ' colour of theme Accent2.
                                ws.Cell("F16").FormulaA1 = "(F14+F15)*E16"
                                ws.PageSetup.PrintAreas.Add("A1:F20")
                                ws.PageSetup.Margins.Left = 1
                                ws.SetTabColor(XLColor.FromTheme(XLThemeColor.Accent2))
                                change?.Invoke(ws)
                            End Sub)
    End Function

    Private Shared Function WithTheme(ByVal colorScheme As String, Optional ByVal themeName As String = Nothing) As IO.FileInfo
        ' Patches the theme part of an otherwise default invoice: it always renames the colour
        ' scheme, and it renames the theme only when themeName is given.
        Return Edit(Invoice(), Sub(d)
                                   Dim theme = d.WorkbookPart.ThemePart.Theme
                                   theme.ThemeElements.ColorScheme.Name = colorScheme
                                   If themeName IsNot Nothing Then theme.Name = themeName
                               End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_5_1_ComparesTheColourSchemeAndMistakesInTheThemeName()
        Dim answer = WithTheme("青")
        Assert.True(Check(Of Verifier2_5_1)(WithTheme("青"), answer))
        ' The unmodified invoice keeps whatever colour scheme name ClosedXML writes, so it does
        ' not match 青.
        Assert.False(Check(Of Verifier2_5_1)(Invoice(), answer))
        ' The right scheme name under a different theme name still fails.
        Assert.False(Check(Of Verifier2_5_1)(WithTheme("青", "Other"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_2_ComparesTheTabColour()
        Dim answer = Invoice()
        Assert.True(Check(Of Verifier2_5_2)(Invoice(), answer))
        Assert.False(Check(Of Verifier2_5_2)(Invoice(Sub(ws) ws.SetTabColor(XLColor.FromTheme(XLThemeColor.Accent3))), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_3_AcceptsTheListedFormsOfF16()
        Dim answer = Invoice()
        ' Both the product and the sum have their operands reordered, and this form is accepted.
        Assert.True(Check(Of Verifier2_5_3)(Invoice(Sub(ws) ws.Cell("F16").FormulaA1 = "E16*(F15+F14)"), answer))
        ' The expanded form gives the same value, but it is not among the accepted forms and
        ' fails.
        Assert.False(Check(Of Verifier2_5_3)(Invoice(Sub(ws) ws.Cell("F16").FormulaA1 = "F14*E16+F15*E16"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_4_ComparesThePrintAreaAndMargins()
        Dim answer = Invoice()
        Assert.True(Check(Of Verifier2_5_4)(Invoice(), answer))
        ' Clearing the print areas removes the only print area, so the comparison fails even
        ' though the margins are unchanged.
        Assert.False(Check(Of Verifier2_5_4)(Invoice(Sub(ws) ws.PageSetup.PrintAreas.Clear()), answer))
        Assert.False(Check(Of Verifier2_5_4)(Invoice(Sub(ws) ws.PageSetup.Margins.Left = 0.7), answer))
    End Sub

    ''' <summary>The invoice with a text box anchored at one cell, with this client data.</summary>
    Private Shared Function InvoiceTextBox(ByVal clientData As String) As IO.FileInfo
        ' The box is anchored at one cell, B2 counted from zero, with a fixed extent of 900000 by
        ' 300000 EMU. clientData is added last inside the anchor, after the shape.
        Return Edit(Invoice(), Sub(d) AddDrawing(d, 0, "<xdr:oneCellAnchor><xdr:from><xdr:col>1</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>1</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from><xdr:ext cx=""900000"" cy=""300000""/>" &
                                       "<xdr:sp><xdr:nvSpPr><xdr:cNvPr id=""2"" name=""TextBox 1""/><xdr:cNvSpPr txBox=""1""/></xdr:nvSpPr><xdr:spPr/></xdr:sp>" & clientData & "</xdr:oneCellAnchor>"))
    End Function

    <Fact>
    Public Sub Verifier2_5_5_ComparesWhetherTheTextBoxPrints()
        Dim answer = InvoiceTextBox("<xdr:clientData fPrintsWithSheet=""0""/>")
        Assert.True(Check(Of Verifier2_5_5)(InvoiceTextBox("<xdr:clientData fPrintsWithSheet=""0""/>"), answer))
        ' An empty clientData leaves fPrintsWithSheet at its schema default, which means the box
        ' prints. The answer explicitly sets it not to print, so this fails.
        Assert.False(Check(Of Verifier2_5_5)(InvoiceTextBox("<xdr:clientData/>"), answer))
    End Sub

    ''' <summary>商品一覧 with a table at A4:I45 whose third column keeps this value, or no filter.</summary>
    Private Shared Function Products(ByVal kept As String) As IO.FileInfo
        ' Row 4 gets the headers 項目1 to 項目9 and every cell in C5:C45 is 文具, so the table A4:I45
        ' has 41 data rows. A filter, when given, is set on the third column, C.
        Return Sheet("商品一覧", Sub(ws)
                                 For c = 1 To 9
                                     ws.Cell(4, c).Value = "項目" & c
                                 Next
                                 ws.Range("C5:C45").Value = "文具"
                                 Dim table = ws.Range("A4:I45").CreateTable()
                                 If kept IsNot Nothing Then table.AutoFilter.Column(3).AddFilter(kept)
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_5_6_ComparesTheTableFilter()
        Dim answer = Products("文具")
        Assert.True(Check(Of Verifier2_5_6)(Products("文具"), answer))
        ' No filter at all differs from a filter that keeps 文具.
        Assert.False(Check(Of Verifier2_5_6)(Products(Nothing), answer))
        ' A filter keeping 家具 differs in its value even though the column is the same.
        Assert.False(Check(Of Verifier2_5_6)(Products("家具"), answer))
    End Sub

    <Fact>
    Public Sub IsSameTabColor_TellsThemeColoursFromRgbAndTints()
        Dim answer = Invoice()
        ' A literal RGB tab colour does not match the answer's theme colour.
        Assert.False(Check(Of Verifier2_5_2)(Invoice(Sub(ws) ws.SetTabColor(XLColor.FromArgb(&HED7D31))), answer))
        ' Accent2 with a tint of 0.4 differs from plain Accent2, so the tint is compared too.
        Assert.False(Check(Of Verifier2_5_2)(Invoice(Sub(ws) ws.SetTabColor(XLColor.FromTheme(XLThemeColor.Accent2, 0.4))), answer))
        Dim noColour = Sheet("請求書", Sub(ws) ws.Cell("A1").Value = "請求書")
        ' A sheet with no tab colour compared with itself passes, so two missing tab colours count
        ' as equal.
        Assert.True(Check(Of Verifier2_5_2)(noColour, noColour))
    End Sub

    ' 2-6: 緑町注文数 (row 3 styled, IF formulas in H4:H27, their count in H28) and 注文数分析 (formulas in F8:F32, C4, C5).
    Private Shared Function Orders(Optional ByVal change As Action(Of XLWorkbook) = Nothing) As IO.FileInfo
        ' Builds two sheets. 緑町注文数 has a styled header row, IF flags for G below 50 in H4:H27, and
        ' their count in H28. 注文数分析 gets formulas in F8:F32 and C4:C5.
        Return Book(Sub(wb)
                        Dim green = wb.AddWorksheet("緑町注文数")
                        Dim analysis = wb.AddWorksheet("注文数分析")
                        green.Range("A3:G3").Style.Font.SetBold().Fill.SetBackgroundColor(XLColor.LightGreen)
                        For row = 4 To 27
                            green.Cell(row, 8).FormulaA1 = $"IF(G{row}<50,""注文数少"","""")"
                            ' Sheet row r maps to analysis row r+4, so the loop over rows 4..27
                            ' fills F8:F31. For example, r = 4 gives F8 = COUNTIF(緑町注文数!B8:F8,0).
                            analysis.Cell(row + 4, 6).FormulaA1 = $"COUNTIF(緑町注文数!B{row + 4}:F{row + 4},0)"
                        Next
                        green.Cell("H28").FormulaA1 = "COUNTIF(H4:H27,""注文数少"")"
                        analysis.Cell("F32").FormulaA1 = "SUM(F8:F31)"
                        analysis.Cell("C4").FormulaA1 = "AVERAGE(緑町3月注文数)"
                        analysis.Cell("C5").FormulaA1 = "AVERAGEIF(緑町3月注文数,""<>0"")"
                        change?.Invoke(wb)
                    End Sub)
    End Function

    Private Shared Function Orders(ByVal sheet As String, ByVal cell As String, ByVal formula As String) As IO.FileInfo
        ' Replaces one cell's formula on the named sheet after the default build, so a work
        ' differs from the answer in that cell only.
        Return Orders(Sub(wb) wb.Worksheet(sheet).Cell(cell).FormulaA1 = formula)
    End Function

    <Fact>
    Public Sub Verifier2_6_1_ComparesTheStylesOfA3ToG3()
        Dim answer = Orders()
        Assert.True(Check(Of Verifier2_6_1)(Orders(), answer))
        ' The fill of G3, the last cell of A3:G3, is the only style change.
        Assert.False(Check(Of Verifier2_6_1)(Orders(Sub(wb) wb.Worksheet("緑町注文数").Cell("G3").Style.Fill.SetBackgroundColor(XLColor.Yellow)), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_2_AcceptsTheListedFormsOfTheIfFormulas()
        Dim answer = Orders()
        ' Swapping the operands to 50>G10 is an accepted form.
        Assert.True(Check(Of Verifier2_6_2)(Orders("緑町注文数", "H10", "IF(50>G10,""注文数少"","""")"), answer))
        ' Reversing the test to G10>50 and swapping the two branches is also accepted.
        Assert.True(Check(Of Verifier2_6_2)(Orders("緑町注文数", "H10", "IF(G10>50,"""",""注文数少"")"), answer))
        ' <= instead of < fails.
        Assert.False(Check(Of Verifier2_6_2)(Orders("緑町注文数", "H10", "IF(G10<=50,""注文数少"","""")"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_3_ComparesTheCountifFormulas()
        Dim answer = Orders()
        Assert.True(Check(Of Verifier2_6_3)(Orders(), answer))
        ' Counting 1 instead of 0 in F20 breaks the match.
        Assert.False(Check(Of Verifier2_6_3)(Orders("注文数分析", "F20", "COUNTIF(緑町注文数!B20:F20,1)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_4_NeedsTheNamedRangeInC4()
        Dim answer = Orders()
        Assert.True(Check(Of Verifier2_6_4)(Orders(), answer))
        ' The same cells referenced directly instead of through the name fail, so C4 must use the
        ' named range.
        Assert.False(Check(Of Verifier2_6_4)(Orders("注文数分析", "C4", "AVERAGE(緑町注文数!F4:F27)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_5_AcceptsTheListedFormsOfC5()
        Dim answer = Orders()
        ' An AVERAGEIF that uses ">0" and names the average range explicitly passes alongside the
        ' answer's "<>0" form.
        Assert.True(Check(Of Verifier2_6_5)(Orders("注文数分析", "C5", "AVERAGEIF(緑町3月注文数,"">0"",緑町3月注文数)"), answer))
        ' A plain AVERAGE also counts the zero cells and fails.
        Assert.False(Check(Of Verifier2_6_5)(Orders("注文数分析", "C5", "AVERAGE(緑町3月注文数)"), answer))
    End Sub

    ' 2-7: 優勝記録 with years in B, names in D, PROPER formulas in E7:E33, records in F:I, column D hidden.
    Private Shared Function Records(Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Sheet("優勝記録", Sub(ws)
                                 For row = 7 To 33
                                     ws.Cell(row, 2).Value = 1980 + row
                                     ws.Cell(row, 4).Value = "name" & row
                                     ws.Cell(row, 5).FormulaA1 = $"PROPER(D{row})"
                                     ws.Cell(row, 6).Value = "記録" & row
                                     ws.Cell(row, 9).Value = row
                                 Next
                                 ws.Column("D").Hide()
                                 change?.Invoke(ws)
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_7_1_ComparesB7ToB34()
        Dim answer = Records()
        Assert.True(Check(Of Verifier2_7_1)(Records(), answer))
        ' Row 34 lies past the builder's rows, so a value in B34 shows that the compared range
        ' extends to it.
        Assert.False(Check(Of Verifier2_7_1)(Records(Sub(ws) ws.Cell("B34").Value = 2015), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_2_ComparesF7ToI34()
        Dim answer = Records()
        Assert.True(Check(Of Verifier2_7_2)(Records(), answer))
        ' G20 is empty in the answer, so one text inside F7:I34 breaks the match.
        Assert.False(Check(Of Verifier2_7_2)(Records(Sub(ws) ws.Cell("G20").Value = "x"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_3_NeedsProperOfItsOwnRow()
        Dim answer = Records()
        Assert.True(Check(Of Verifier2_7_3)(Records(), answer))
        ' E12 pointing at D11 instead of D12 fails because the formula must reference its own row.
        Assert.False(Check(Of Verifier2_7_3)(Records(Sub(ws) ws.Cell("E12").FormulaA1 = "PROPER(D11)"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_4_ComparesWhichOfCToEAreHidden()
        Dim answer = Records()
        Assert.True(Check(Of Verifier2_7_4)(Records(), answer))
        ' Unhiding D leaves C to E all visible, which differs from the answer.
        Assert.False(Check(Of Verifier2_7_4)(Records(Sub(ws) ws.Column("D").Unhide()), answer))
    End Sub

    <Fact>
    Public Sub IsSameFormulaA1_ReadsSharedFormulasAndTakesNoFormulaOnBothSidesAsSame()
        ' Rewrites every formula as a member of shared group 0 with no text. Only the first cell,
        ' E7, keeps a range and the text PROPER(D7), so every other cell's formula can only be
        ' found by shifting E7's text; E12 reads as PROPER(D12).
        Dim sharedFormulas = EditSheet(Records(), Sub(p)
                                              ' ToList snapshots the formulas first, because each
                                              ' ReplaceChild changes the tree that Descendants
                                              ' walks.
                                              For Each formula In p.Worksheet.Descendants(Of S.CellFormula)().ToList()
                                                  formula.Parent.ReplaceChild(New S.CellFormula() With {.FormulaType = S.CellFormulaValues.Shared, .SharedIndex = 0UI}, formula)
                                              Next
                                              Dim first = p.Worksheet.Descendants(Of S.CellFormula)().First()
                                              first.Reference = "E7:E33"
                                              first.Text = "PROPER(D7)"
                                          End Sub)
        ' The shared-formula work must read the same as a build with an explicit formula in every
        ' cell.
        Assert.True(Check(Of Verifier2_7_3)(sharedFormulas, Records()))
        ' The answer has no formula in E34, so adding one fails.
        Assert.False(Check(Of Verifier2_7_3)(Records(Sub(ws) ws.Cell("E34").FormulaA1 = "PROPER(D34)"), Records()))
    End Sub
End Class
