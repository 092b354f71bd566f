Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports S = DocumentFormat.OpenXml.Spreadsheet

''' <summary>Chapter 3, tasks 5 to 7: Verifier3_5_1 to Verifier3_7_4.</summary>
Public Class Chapter3BTests

    ''' <summary>
    ''' The part is resolved from the first sheet entry in workbook order, so it matches the first
    ''' tab. CType throws if that entry is a chart sheet.
    ''' </summary>
    Private Shared Function FirstSheetPart(ByVal document As SpreadsheetDocument) As WorksheetPart
        Return CType(document.WorkbookPart.GetPartById(document.WorkbookPart.Workbook.Sheets.Elements(Of S.Sheet)().First().Id.Value), WorksheetPart)
    End Function

    ''' <summary>物件一覧 with column K's formulas for rows 6 to 49.</summary>
    Private Shared Function RightFormulas(ByVal formula As Func(Of Integer, String)) As IO.FileInfo
        ' formula gets each row from 6 to 49 and returns that row's formula. In the answer, r = 6
        ' gives RIGHT(A6).
        Return Sheet("物件一覧", Sub(ws)
                                 For r = 6 To 49
                                     ws.Cell(r, "K").FormulaA1 = formula(r)
                                 Next
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_5_1_ComparesColumnKFormulas()
        Dim answer = RightFormulas(Function(r) "RIGHT(A" & r & ")")
        Assert.True(Check(Of Verifier3_5_1)(answer, answer))
        ' Only K49, the last row, differs, which shows that the check reaches the end of the
        ' range.
        Assert.False(Check(Of Verifier3_5_1)(RightFormulas(Function(r) If(r = 49, "LEFT(A49)", "RIGHT(A" & r & ")")), answer))
    End Sub

    ''' <summary>物件一覧 with a yellow fill on range, and on the whole row 5 when wholeRow.</summary>
    Private Shared Function Fills(ByVal range As String, Optional ByVal wholeRow As Boolean = False) As IO.FileInfo
        Return Sheet("物件一覧", Sub(ws)
                                 ' A5:L5 get values first, so every cell in row 5 is stored before
                                 ' range gets its fill.
                                 ws.Range("A5:L5").Value = "x"
                                 ws.Range(range).Style.Fill.BackgroundColor = XLColor.Yellow
                                 ' wholeRow adds the fill to row 5's own style as well, on top of
                                 ' the cell fills.
                                 If wholeRow Then ws.Row(5).Style.Fill.BackgroundColor = XLColor.Yellow
                             End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_5_2_ComparesCellFillsThenRowFormats()
        Dim answer = Fills("A5:L5")
        Assert.True(Check(Of Verifier3_5_2)(answer, answer))
        ' Stopping the fill at K5 leaves L5 plain, and that fails.
        Assert.False(Check(Of Verifier3_5_2)(Fills("A5:K5"), answer))
        ' The same cell fills, but set on the whole row: the mistake check fails.
        Assert.False(Check(Of Verifier3_5_2)(Fills("A5:L5", True), answer))
    End Sub

    ''' <summary>女性向け物件 with the table A5:J48, changed by change.</summary>
    Private Shared Function Listing(ByVal change As Action(Of IXLTable)) As IO.FileInfo
        Return Sheet("女性向け物件", Sub(ws)
                                   ' Column B is 1 everywhere. Column A is 1 in A6 and A21:A48 and
                                   ' 2 in A7:A20, so a filter on 2 keeps rows 7 to 20.
                                   ws.Range("A6:B48").Value = 1
                                   ws.Range("A7:A20").Value = 2
                                   change(ws.Range("A5:J48").CreateTable())
                               End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_5_3_ComparesTableFilterAndSort()
        ' value is the filter value on the table's first column. sorted adds a descending sort on
        ' the second column.
        Dim filtered = Function(value As Integer, sorted As Boolean) Listing(Sub(t)
                                                                              t.AutoFilter.Column(1).AddFilter(value)
                                                                              If sorted Then t.AutoFilter.Sort(2, XLSortOrder.Descending)
                                                                          End Sub)
        Dim answer = filtered(2, True)
        Assert.True(Check(Of Verifier3_5_3)(answer, answer))
        Assert.False(Check(Of Verifier3_5_3)(filtered(1, True), answer))
        Assert.False(Check(Of Verifier3_5_3)(filtered(2, False), answer))
    End Sub
    ''' <summary>女性向け物件 with one picture at B3 of this size, its cNvPr carrying altText, over an image of this many bytes.</summary>
    Private Shared Function Picture(ByVal altText As String, ByVal width As Long, ByVal imageBytes As Integer) As IO.FileInfo
        ' A1 gets a value so the sheet part is written.
        Return Edit(Sheet("女性向け物件", Sub(ws) ws.Cell("A1").Value = "x"),
                    Sub(d)
                        ' The picture is anchored from (1,2) to (5,10). Its height is fixed at
                        ' 500000 EMU, its width comes from width, and altText is spliced raw into
                        ' cNvPr.
                        AddDrawing(d, 0, Anchor(1, 2, 5, 10,
                            "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=""2"" name=""Picture 1"" " & altText & "/><xdr:cNvPicPr/></xdr:nvPicPr>" &
                            "<xdr:blipFill><a:blip r:embed=""rIdImage""/><a:stretch><a:fillRect/></a:stretch></xdr:blipFill>" &
                            "<xdr:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""" & width & """ cy=""500000""/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></xdr:spPr></xdr:pic>"))
                        ' The image part is added under rIdImage, the id the blip's r:embed names,
                        ' so the two must stay equal. It goes on the drawing part of the first
                        ' sheet.
                        Dim image = FirstSheetPart(d).DrawingsPart.AddImagePart(ImagePartType.Png, "rIdImage")
                        Using stream = image.GetStream()
                            ' The image content is imageBytes zero bytes. The tests vary only its
                            ' length.
                            stream.Write(New Byte(imageBytes - 1) {}, 0, imageBytes)
                        End Using
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_5_4_ComparesPictureAltTextSizeAndImage()
        Dim answer = Picture("title=""外観""", 1000000, 1000)
        Assert.True(Check(Of Verifier3_5_4)(answer, answer))
        ' The answer's title may be given as the description, within 20% of size and image length.
        Assert.True(Check(Of Verifier3_5_4)(Picture("descr=""外観""", 1200000, 800), answer))
        Assert.False(Check(Of Verifier3_5_4)(Picture("title=""外観"" descr=""外観""", 1000000, 1000), answer))
        Assert.False(Check(Of Verifier3_5_4)(Picture("title=""内観""", 1000000, 1000), answer))
        ' A width of 1300000 is 30% over the answer's 1000000 and fails. The passing case uses
        ' 1200000 and 800 bytes, each exactly 20% away from the answer.
        Assert.False(Check(Of Verifier3_5_4)(Picture("title=""外観""", 1300000, 1000), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_5_ComparesZoom()
        Dim answer = Sheet("女性向け物件", Sub(ws) ws.SheetView.ZoomScale = 120)
        Assert.True(Check(Of Verifier3_5_5)(answer, answer))
        Assert.False(Check(Of Verifier3_5_5)(Sheet("女性向け物件", Sub(ws) ws.SheetView.ZoomScale = 100), answer))
    End Sub

    <Fact>
    Public Sub IsSameSheetZoomScale_MissingZoomReadsAsHundred()
        Dim noZoom = Sheet("女性向け物件", Sub(ws) ws.Cell("A1").Value = 1)
        ' hundred sets zoomScale to 100 explicitly on the first sheet view, while noZoom has no
        ' zoomScale. Both orders pass.
        Dim hundred = Edit(noZoom, Sub(d) FirstSheetPart(d).Worksheet.SheetViews.GetFirstChild(Of S.SheetView)().ZoomScale = 100UI)
        Assert.True(Check(Of Verifier3_5_5)(hundred, noZoom))
        Assert.True(Check(Of Verifier3_5_5)(noZoom, hundred))
    End Sub

    ''' <summary>Two sheets, with filterPrivacy when asked, and a comment on the second when comment.</summary>
    Private Shared Function Privacy(ByVal filterPrivacy As Boolean, ByVal comment As Boolean) As IO.FileInfo
        Dim file = Book(Sub(wb)
                            wb.AddWorksheet("物件一覧")
                            Dim ws = wb.AddWorksheet("女性向け物件")
                            ' When asked, the comment goes on A1 of the second sheet, 女性向け物件.
                            If comment Then ws.Cell("A1").Comment.AddText("memo")
                        End Sub)
        If Not filterPrivacy Then Return file
        ' Assigning WorkbookProperties replaces any element of that kind the book already had,
        ' together with the attributes it carried.
        Return Edit(file, Sub(d) d.WorkbookPart.Workbook.WorkbookProperties = New S.WorkbookProperties() With {.FilterPrivacy = True})
    End Function

    <Fact>
    Public Sub Verifier3_5_6_WantsPrivacyFilterAndNoComments()
        Dim answer = Privacy(True, False)
        Assert.True(Check(Of Verifier3_5_6)(answer, answer))
        Assert.False(Check(Of Verifier3_5_6)(Privacy(False, False), answer))
        Assert.False(Check(Of Verifier3_5_6)(Privacy(True, True), answer))
    End Sub

    ''' <summary>物件分析 with a chart whose cNvPr carries altText.</summary>
    Private Shared Function ChartAltText(ByVal altText As String) As IO.FileInfo
        ' The frame's name attribute is found by its exact text name="Chart 1", and altText is
        ' appended after it. An empty altText leaves cNvPr with neither title nor descr. The chart
        ' itself is only an empty plot area.
        Return Edit(Sheet("物件分析", Sub(ws) ws.Cell("A1").Value = 1),
                    Sub(d) AddDrawing(d, 0, Anchor(1, 1, 6, 12, ChartFrame("{chart0}").Replace("name=""Chart 1""", "name=""Chart 1"" " & altText)),
                                      "<c:chart><c:plotArea><c:layout/></c:plotArea></c:chart>"))
    End Function

    <Fact>
    Public Sub Verifier3_5_7_ComparesChartAltTextWithAnswerTitle()
        Dim answer = ChartAltText("title=""家賃分布""")
        Assert.True(Check(Of Verifier3_5_7)(answer, answer))
        Assert.True(Check(Of Verifier3_5_7)(ChartAltText("descr=""家賃分布"""), answer))
        Assert.False(Check(Of Verifier3_5_7)(ChartAltText("title=""家賃"""), answer))
        Assert.False(Check(Of Verifier3_5_7)(ChartAltText(""), answer))
    End Sub
    ''' <summary>
    ''' These are the structured references the calculated columns carry. They sum, or count the
    ''' blanks of, 基礎研修 to 応用研修 in the same row.
    ''' </summary>
    Private Const TotalColumn As String = "SUM(テーブル1[[#This Row],[基礎研修]:[応用研修]])"
    Private Const BlankColumn As String = "COUNTBLANK(テーブル1[[#This Row],[基礎研修]:[応用研修]])"

    ''' <summary>
    ''' 修了テスト成績 with the table A3:I23, whose H and I cells sum and count the blanks of F:G,
    ''' changed by change; H and I are calculated columns when calculated, else not.
    ''' </summary>
    Private Shared Function Scores(ByVal calculated As Boolean, Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Dim file = Sheet("修了テスト成績", Sub(ws)
                                         ' F3 and G3 become the table's column names 基礎研修 and
                                         ' 応用研修, which the references in TotalColumn and
                                         ' BlankColumn depend on.
                                         ws.Cell("F3").Value = "基礎研修"
                                         ws.Cell("G3").Value = "応用研修"
                                         For r = 4 To 23
                                             ' Each row's own A1 formulas are written here, for
                                             ' example SUM(F4:G4) and COUNTBLANK(F4:G4) in row 4.
                                             ws.Cell(r, "H").FormulaA1 = String.Format("SUM(F{0}:G{0})", r)
                                             ws.Cell(r, "I").FormulaA1 = String.Format("COUNTBLANK(F{0}:G{0})", r)
                                         Next
                                         ' The table is named テーブル1 to match the references.
                                         ' change runs after it is created, so its edits land on
                                         ' cells inside the table.
                                         ws.Range("A3:I23").CreateTable("テーブル1")
                                         change?.Invoke(ws)
                                     End Sub)
        ' ClosedXML writes the first cell's A1 formula for a column of alike formulas; Excel writes the table's own.
        Return Edit(file, Sub(d)
                              Dim columns = FirstSheetPart(d).TableDefinitionParts.First().Table.TableColumns.Elements(Of S.TableColumn)().ToList()
                              ' When calculated is False, the calculated column formulas are
                              ' removed, leaving only the cells' A1 formulas.
                              columns(7).CalculatedColumnFormula = If(calculated, New S.CalculatedColumnFormula(TotalColumn), Nothing)
                              columns(8).CalculatedColumnFormula = If(calculated, New S.CalculatedColumnFormula(BlankColumn), Nothing)
                          End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_6_1_ComparesTotalColumnFormula()
        Dim answer = Scores(True)
        Assert.True(Check(Of Verifier3_6_1)(answer, answer))
        ' Without a calculated column, each cell's A1 formula is accepted.
        Assert.True(Check(Of Verifier3_6_1)(Scores(False), answer))
        ' A plain value in H10 instead of a formula fails.
        Assert.False(Check(Of Verifier3_6_1)(Scores(False, Sub(ws) ws.Cell("H10").Value = 5), answer))
        ' The roles swapped fail: an answer without calculated columns does not accept a work that
        ' has them.
        Assert.False(Check(Of Verifier3_6_1)(answer, Scores(False)))
        ' Each row takes only its own row's forms.
        Assert.False(Check(Of Verifier3_6_1)(Scores(False, Sub(ws) ws.Cell("H10").FormulaA1 = "SUM(F4:G4)"), answer))
        ' No table over A3:I23.
        Assert.False(Check(Of Verifier3_6_1)(Sheet("修了テスト成績"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_6_2_ComparesBlankCountColumnFormula()
        Dim answer = Scores(True)
        Assert.True(Check(Of Verifier3_6_2)(answer, answer))
        Assert.True(Check(Of Verifier3_6_2)(Scores(False), answer))
        Assert.False(Check(Of Verifier3_6_2)(Scores(False, Sub(ws) ws.Cell("I23").FormulaA1 = "COUNTA(F23:G23)"), answer))
        Assert.False(Check(Of Verifier3_6_2)(Scores(False, Sub(ws) ws.Cell("I12").FormulaA1 = "COUNTBLANK(F5:G5)"), answer))
        ' A sheet with no table over A3:I23 fails.
        Assert.False(Check(Of Verifier3_6_2)(Sheet("修了テスト成績"), answer))
    End Sub

    ''' <summary>修了テスト成績 with F, G and H of this row: functionName over F4:F and G4:G down to lastRow, then F minus G.</summary>
    Private Shared Function SummaryRow(ByVal row As Integer, ByVal functionName As String, Optional ByVal lastRow As Integer = 23) As IO.FileInfo
        Return Sheet("修了テスト成績", Sub(ws)
                                         ' Row 25 with MAX gives MAX(F4:F23), MAX(G4:G23) and
                                         ' F25-G25. lastRow shortens both ranges, while H always
                                         ' refers to its own row.
                                         ws.Cell(row, "F").FormulaA1 = String.Format("{0}(F4:F{1})", functionName, lastRow)
                                         ws.Cell(row, "G").FormulaA1 = String.Format("{0}(G4:G{1})", functionName, lastRow)
                                         ws.Cell(row, "H").FormulaA1 = String.Format("F{0}-G{0}", row)
                                     End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_6_3_ComparesMaximumRow()
        Dim answer = SummaryRow(25, "MAX")
        Assert.True(Check(Of Verifier3_6_3)(answer, answer))
        Assert.False(Check(Of Verifier3_6_3)(SummaryRow(25, "MAX", 22), answer))
        Assert.False(Check(Of Verifier3_6_3)(SummaryRow(24, "MAX"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_6_4_ComparesMinimumRow()
        Dim answer = SummaryRow(26, "MIN")
        Assert.True(Check(Of Verifier3_6_4)(answer, answer))
        ' MAX in row 26, where the answer has MIN, fails.
        Assert.False(Check(Of Verifier3_6_4)(SummaryRow(26, "MAX"), answer))
    End Sub

    ''' <summary>修了テスト成績 with L25 copied to L26 as l26, and column L of this width (none: no col element).</summary>
    Private Shared Function CopiedValue(ByVal l26 As String, ByVal width As Double?) As IO.FileInfo
        Return Sheet("修了テスト成績", Sub(ws)
                                         ws.Cell("L25").Value = "80"
                                         ' Apart from width, L26 is the only cell that varies, so
                                         ' each failing case isolates either the copy or the
                                         ' width.
                                         ws.Cell("L26").Value = l26
                                         If width.HasValue Then ws.Column("L").Width = width.Value
                                     End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_6_5_ComparesCopiedValueThenColumnWidths()
        Dim answer = CopiedValue("80", 12)
        Assert.True(Check(Of Verifier3_6_5)(answer, answer))
        ' An empty L26 fails.
        Assert.False(Check(Of Verifier3_6_5)(CopiedValue("", 12), answer))
        ' The value is copied, but column L was widened: the mistake check fails.
        Assert.False(Check(Of Verifier3_6_5)(CopiedValue("80", 15), answer))
    End Sub

    <Fact>
    Public Sub IsSameColumnWidth_AllowsTheGivenRangeAndNeedsColumnOnBothSides()
        Dim answer = CopiedValue("80", 12)
        Assert.True(Check(Of Verifier3_6_5)(CopiedValue("80", 12.2), answer))
        Assert.False(Check(Of Verifier3_6_5)(CopiedValue("80", 12.3), answer))
        Assert.False(Check(Of Verifier3_6_5)(CopiedValue("80", Nothing), answer))
        Assert.True(Check(Of Verifier3_6_5)(CopiedValue("80", Nothing), CopiedValue("80", Nothing)))
    End Sub

    ''' <summary>
    ''' 勤務管理 (first) and 集計: A1:D1, I3:I4 and J3:K4 merged, A1, A2, E1 and J3 formatted as the
    ''' tasks ask; then changed by change.
    ''' </summary>
    Private Shared Function Attendance(Optional ByVal change As Action(Of XLWorkbook) = Nothing) As IO.FileInfo
        Return Book(Sub(wb)
                        ' 勤務管理 is added first, so it is the first sheet, the one the real checks
                        ' read.
                        Dim ws = wb.AddWorksheet("勤務管理")
                        wb.AddWorksheet("集計")
                        ws.Cell("A1").Value = "勤務管理表"
                        ws.Range("A1:D1").Merge().Style.Font.SetFontSize(13).Font.SetBold().Fill.SetBackgroundColor(XLColor.LightBlue).Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)
                        ws.Cell("A2").Style.NumberFormat.Format = "yyyy""年""m""月"""
                        ws.Cell("E1").Style.Font.FontColor = XLColor.FromTheme(XLThemeColor.Text1)
                        ws.Cell("I3").Value = "年"
                        ws.Range("I3:I4").Merge()
                        ' J3's formula is what the Verifier3_7_4 test replaces with the value 0 to
                        ' make the book fail.
                        ws.Cell("J3").FormulaA1 = "$K$40"
                        ws.Range("J3:K4").Merge().Style.NumberFormat.SetFormat("""¥""#,##0_);[Red]\(""¥""#,##0\)").Font.SetFontSize(13).
                            Fill.SetBackgroundColor(XLColor.Yellow).Font.SetFontColor(XLColor.FromTheme(XLThemeColor.Background1))
                        change?.Invoke(wb)
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier3_7_1_ComparesSheetCountAndName()
        Dim answer = Attendance()
        Assert.True(Check(Of Verifier3_7_1)(answer, answer))
        Assert.False(Check(Of Verifier3_7_1)(Attendance(Sub(wb) wb.AddWorksheet("Sheet3")), answer))
        Assert.False(Check(Of Verifier3_7_1)(Attendance(Sub(wb) wb.Worksheet(1).Name = "勤務表"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_7_2_ComparesMergeAndFormats()
        Dim answer = Attendance()
        Dim renamed = Attendance(Sub(wb) wb.Worksheet(1).Name = "勤務表")
        ' Every case runs twice, with real mode off and then on.
        For Each real In {False, True}
            Assert.True(Check(Of Verifier3_7_2)(answer, answer, real))
            Assert.False(Check(Of Verifier3_7_2)(Attendance(Sub(wb) wb.Worksheet(1).Range("A1:D1").Unmerge()), answer, real))
            Assert.False(Check(Of Verifier3_7_2)(Attendance(Sub(wb) wb.Worksheet(1).Cell("A1").Style.Font.FontSize = 12), answer, real))
            ' The real check reads the work's first sheet, whatever its name.
            Assert.Equal(real, Check(Of Verifier3_7_2)(renamed, answer, real))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_7_3_ComparesMergeAndText()
        Dim answer = Attendance()
        For Each real In {False, True}
            Assert.True(Check(Of Verifier3_7_3)(answer, answer, real))
            Assert.False(Check(Of Verifier3_7_3)(Attendance(Sub(wb) wb.Worksheet(1).Range("I3:I4").Unmerge()), answer, real))
            Assert.False(Check(Of Verifier3_7_3)(Attendance(Sub(wb) wb.Worksheet(1).Cell("I3").Value = "月"), answer, real))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_7_4_ComparesMergeFormatsAndLink()
        Dim answer = Attendance()
        For Each real In {False, True}
            Assert.True(Check(Of Verifier3_7_4)(answer, answer, real))
            ' White as an RGB colour is not the theme's 白、背景1.
            Assert.False(Check(Of Verifier3_7_4)(Attendance(Sub(wb) wb.Worksheet(1).Cell("J3").Style.Font.FontColor = XLColor.FromArgb(255, 255, 255)), answer, real))
            ' Replacing J3's formula with the plain value 0 fails.
            Assert.False(Check(Of Verifier3_7_4)(Attendance(Sub(wb) wb.Worksheet(1).Cell("J3").Value = 0), answer, real))
        Next
    End Sub
End Class
