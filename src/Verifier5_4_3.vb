' Grades a chart by comparing the first chart on one named sheet in the work workbook with the
' first chart on the same sheet in the answer workbook. VerifyInner finds the sheet in both
' documents, takes their first charts and passes them to IsSameChart, which checks the plot area
' and then the title. The plot-area check covers the chart's 3D view, floor, side wall and back
' wall, then the first Pie3DChart group: its vary-colors value, its data labels, and its first
' series' value formula and data points. Each comparison returns False at the first mismatch, so
' the result is True only when every check passes in turn.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

Public Class Verifier5_4_3
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' Sheet name looked up in both workbooks; the chart on this sheet is the one graded.
    ''' </summary>
    Const TargetSheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        ' The name is resolved to an index separately in each workbook, so the sheet may sit at a
        ' different position in each.
        Dim indexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim indexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the first chart on the sheet is graded; any further charts are ignored.
        Dim workChart As Charts.Chart = WorkDocument.GetCharts(indexWork).FirstOrDefault()
        Dim answerChart As Charts.Chart = AnswerDocument.GetCharts(indexAnswer).FirstOrDefault()


        '作業用ブックにグラフが定義されていない場合、採点しない。
        If Nothing Is workChart Then Return False

        '作業用ブックがグラフの設定が正しいか、確認する。
        If Not IsSameChart(workChart, answerChart) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The plot area is checked before the title, so a plot-area mismatch returns False without the
    ''' title being read.
    ''' </summary>
    Private Function IsSameChart(workChart As Charts.Chart, answerChart As Charts.Chart) As Boolean
        '作業用ブックのグラフがplotAreaの設定が正しいか、確認する。
        If Not IsSamePlotArea(workChart, answerChart) Then Return False

        '作業用ブックのグラフがタイトルの設定が正しいか、確認する。
        If Not IsSameGraphTitle(workChart, answerChart) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Two missing legends count as a match; otherwise presence is compared through IsExistEither,
    ''' and the position value is compared only when the answer's legend defines a position.
    ''' </summary>
    Private Function IsSameLegend(workChart As Charts.Chart, answerChart As Charts.Chart) As Boolean
        Dim workLegend As Legend = workChart.Legend
        Dim answerLegend As Legend = answerChart.Legend

        If Nothing Is workLegend AndAlso Nothing Is answerLegend Then Return True
        If IsExistEither(workLegend, answerLegend) Then Return False
        If IsExistEither(answerLegend.LegendPosition, workLegend.LegendPosition) Then Return False
        If Not Nothing Is answerLegend.LegendPosition AndAlso Not IsSameVal_OpenXmlSimpleType(workLegend.LegendPosition.Val, answerLegend.LegendPosition.Val) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Two missing titles count as a match. Otherwise the number of paragraphs under each title
    ''' must agree before the joined run text is compared with a case-sensitive ordinal Equals.
    ''' Example: a title held in two paragraphs in the answer but one in the work fails on the count
    ''' even when the words are the same.
    ''' </summary>
    Private Function IsSameGraphTitle(workChart As Charts.Chart, answerChart As Charts.Chart) As Boolean
        Dim workTitle = workChart.Title
        Dim answerTitle = answerChart.Title
        If Nothing Is workTitle AndAlso Nothing Is answerTitle Then Return True
        If IsExistEither(workTitle, answerTitle) Then Return False

        Dim workParagraphs As IEnumerable(Of Paragraph) = workTitle.Descendants(Of Paragraph)()
        Dim answerParagraphs As IEnumerable(Of Paragraph) = answerTitle.Descendants(Of Paragraph)()

        If Not workParagraphs.Count() = answerParagraphs.Count() Then Return False
        Dim workTitleString As String = GetGraphTitle(workChart)
        Dim answerTitleString As String = GetGraphTitle(answerChart)
        If Not workTitleString.Equals(answerTitleString) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Builds the title text by joining the text of every run under the title's chart text, in
    ''' document order, and skipping runs that have no text element. For example, runs "Sales" and "
    ''' 2016" give "Sales 2016". Returns an empty string when the title, its chart text or its runs
    ''' are missing.
    ''' </summary>
    Private Function GetGraphTitle(chart As Charts.Chart) As String
        If Nothing Is chart.Title Then Return String.Empty
        If Nothing Is chart.Title.ChartText Then Return String.Empty

        Dim runs As IEnumerable(Of Run) = chart.Title.ChartText.Descendants(Of Run)()
        If runs.Count <= 0 Then Return String.Empty

        Dim titleString As New StringBuilder
        For Each r In runs
            If r.Text Is Nothing Then Continue For
            titleString.Append(r.Text.InnerText)
        Next
        Return titleString.ToString()
    End Function

    ''' <summary>
    ''' Both plot areas must exist. The 3D view and the floor, side wall and back wall are read from
    ''' the chart itself, not from the plot area, and are compared before the pie group. Both plot
    ''' areas must then hold a Pie3DChart group, so a chart of any other type fails here.
    ''' </summary>
    Private Function IsSamePlotArea(workChart As Charts.Chart, answerChart As Charts.Chart) As Boolean
        Dim workPlotArea As PlotArea = workChart.PlotArea
        Dim answerPlotArea As PlotArea = answerChart.PlotArea

        If Nothing Is workPlotArea OrElse Nothing Is answerPlotArea Then Return False

        If Not IsSameView3D(workChart.View3D, answerChart.View3D) Then Return False
        If Not IsSameFloor(workChart.Floor, answerChart.Floor) Then Return False
        If Not IsSameSidewall(workChart.SideWall, answerChart.SideWall) Then Return False
        If Not IsSameBackWall(workChart.BackWall, answerChart.BackWall) Then Return False

        ' Only the first 3D pie group in each plot area is examined.
        Dim workChartGroup As Pie3DChart = workPlotArea.Elements(Of Pie3DChart).FirstOrDefault
        Dim answerChartGroup As Pie3DChart = answerPlotArea.Elements(Of Pie3DChart).FirstOrDefault
        If Nothing Is workChartGroup OrElse Nothing Is answerChartGroup Then Return False

        Dim workDatalabels As DataLabels = workChartGroup.Elements(Of DataLabels).FirstOrDefault
        Dim answerDatalabels As DataLabels = answerChartGroup.Elements(Of DataLabels).FirstOrDefault
        ' The vary-colors value must match before the data labels are compared.
        If Not IsSameVal_OpenXmlSimpleType(workChartGroup.VaryColors.Val, answerChartGroup.VaryColors.Val) Then Return False
        If Not IsSameDataLabels(workDatalabels, answerDatalabels) Then Return False

        ' Only the first series of each group is compared; both the value formula and the data
        ' point overrides are taken from it.
        Dim workPieSeries As PieChartSeries = workChartGroup.Elements(Of PieChartSeries).FirstOrDefault
        Dim answerPieSeries As PieChartSeries = answerChartGroup.Elements(Of PieChartSeries).FirstOrDefault

        If Not IsSameValues(workPieSeries, answerPieSeries) Then Return False

        If Not IsSameDataPoints(workPieSeries, answerPieSeries) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Xor returns False when exactly one side has a 3D view, and the following line returns True
    ''' when both are absent. The rotation, depth and right-angle values are therefore compared only
    ''' when both views exist, each through IsSameVal_OpenXmlSimpleType.
    ''' </summary>
    Private Function IsSameView3D(workView3D As View3D, answerView3D As View3D) As Boolean
        If Nothing Is workView3D Xor Nothing Is answerView3D Then Return False
        If Nothing Is workView3D And Nothing Is answerView3D Then Return True

        If Not IsSameVal_OpenXmlSimpleType(workView3D.RotateX.Val, answerView3D.RotateX.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workView3D.RotateY.Val, answerView3D.RotateY.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workView3D.DepthPercent.Val, answerView3D.DepthPercent.Val) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workView3D.RightAngleAxes.Val, answerView3D.RightAngleAxes.Val) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Two missing label sets count as a match. Otherwise each of the seven show flags is fetched
    ''' as the first child of its type and compared through IsSameBooleanTypeVal, stopping at the
    ''' first difference.
    ''' </summary>
    Private Function IsSameDataLabels(work As DataLabels, answer As DataLabels) As Boolean
        If Nothing Is work AndAlso Nothing Is answer Then Return True
        If IsExistEither(work, answer) Then Return False

        If Not IsSameBooleanTypeVal(Of ShowLegendKey)(work.GetFirstChild(Of ShowLegendKey), answer.GetFirstChild(Of ShowLegendKey)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowValue)(work.GetFirstChild(Of ShowValue), answer.GetFirstChild(Of ShowValue)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowCategoryName)(work.GetFirstChild(Of ShowCategoryName), answer.GetFirstChild(Of ShowCategoryName)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowSeriesName)(work.GetFirstChild(Of ShowSeriesName), answer.GetFirstChild(Of ShowSeriesName)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowPercent)(work.GetFirstChild(Of ShowPercent), answer.GetFirstChild(Of ShowPercent)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowBubbleSize)(work.GetFirstChild(Of ShowBubbleSize), answer.GetFirstChild(Of ShowBubbleSize)) Then Return False
        If Not IsSameBooleanTypeVal(Of ShowLeaderLines)(work.GetFirstChild(Of ShowLeaderLines), answer.GetFirstChild(Of ShowLeaderLines)) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Series values match only when the formula text of the number reference is identical. The
    ''' comparison is ordinal, so the same cells written differently, for example with or without $
    ''' signs, count as different.
    ''' </summary>
    Private Function IsSameValues(work As PieChartSeries, answer As PieChartSeries) As Boolean
        Dim workValues As Values = work.Elements(Of Values).FirstOrDefault
        Dim answerValues As Values = answer.Elements(Of Values).FirstOrDefault

        Dim workFormula As String = workValues.NumberReference.Formula.InnerText
        Dim answerFormula As String = answerValues.NumberReference.Formula.InnerText
        If Not workFormula.Equals(answerFormula) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Data point overrides are paired by position, so both series must have the same number of
    ''' them, and the i-th override in one is compared with the i-th in the other. Bubble3D is
    ''' compared only when the answer sets it. For shape properties only their presence in the work
    ''' is required, not their content. Example: if the answer has two points with shape properties
    ''' and the work has two points without any, the result is False at the first point.
    ''' </summary>
    Private Function IsSameDataPoints(work As PieChartSeries, answer As PieChartSeries) As Boolean
        Dim workDataPoints As IEnumerable(Of DataPoint) = work.Elements(Of DataPoint)()
        Dim answerDataPoints As IEnumerable(Of DataPoint) = answer.Elements(Of DataPoint)()
        If Not workDataPoints.Count() = answerDataPoints.Count() Then Return False

        For i As Integer = 0 To workDataPoints.Count() - 1
            Dim workDataPoint As DataPoint = workDataPoints.ElementAt(i)
            Dim answerDataPoint As DataPoint = answerDataPoints.ElementAt(i)

            If Not answerDataPoint.Bubble3D Is Nothing Then
                If workDataPoint.Bubble3D Is Nothing Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workDataPoint.Bubble3D.Val, answerDataPoint.Bubble3D.Val) Then Return False
            End If
            If Not answerDataPoint.ChartShapeProperties Is Nothing Then
                If workDataPoint.ChartShapeProperties Is Nothing Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Category data is compared in steps: first the string reference formula text, then the cached
    ''' point counts, then each cached point's value text by index. The loop runs over the length of
    ''' the work list.
    ''' </summary>
    Private Function IsSameCategoryAxisData(work As PieChartSeries, answer As PieChartSeries) As Boolean
        Dim workCategoryAxisData As CategoryAxisData = work.Elements(Of CategoryAxisData)().FirstOrDefault()
        Dim answerCategoryAxisData As CategoryAxisData = answer.Elements(Of CategoryAxisData)().FirstOrDefault()

        Dim workStringReference As StringReference = workCategoryAxisData.StringReference
        Dim answerStringReference As StringReference = answerCategoryAxisData.StringReference

        Dim workFormula As String = workStringReference.Formula.InnerText
        Dim answerFormula As String = answerStringReference.Formula.InnerText

        If Not workFormula.Equals(answerFormula) Then Return False
        If Not workStringReference.StringCache.PointCount.Val.Value = answerStringReference.StringCache.PointCount.Val.Value Then Return False

        Dim workItems As List(Of StringPoint) = workStringReference.StringCache.Elements(Of StringPoint)().ToList()
        Dim answerItems As List(Of StringPoint) = answerStringReference.StringCache.Elements(Of StringPoint)().ToList()

        For i As Integer = 0 To workItems.Count - 1
            Dim workStringPoint As StringPoint = workItems(i)
            Dim answerStringPoint As StringPoint = answerItems(i)
            If Not workStringPoint.NumericValue.InnerText.Equals(answerStringPoint.NumericValue.InnerText) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Floors use the same Xor-then-And pair as the 3D view, then compare thickness, then the
    ''' presence of shape properties. When both have shape properties, only whether each contains a
    ''' NoFill child is compared. For example, a work floor with a solid fill fails against an
    ''' answer with NoFill, while two different solid fills pass.
    ''' </summary>
    Private Function IsSameFloor(workFloor As Floor, answerFloor As Floor) As Boolean
        If Nothing Is workFloor Xor Nothing Is answerFloor Then Return False
        If Nothing Is workFloor And Nothing Is answerFloor Then Return True

        If Not IsSameVal_OpenXmlSimpleType(workFloor.Thickness.Val, answerFloor.Thickness.Val) Then Return False
        If Nothing Is workFloor.ShapeProperties Xor Nothing Is answerFloor.ShapeProperties Then Return False
        If Nothing Is workFloor.ShapeProperties And Nothing Is answerFloor.ShapeProperties Then Return True
        Dim workNoFill As NoFill = workFloor.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        Dim answerNoFill As NoFill = answerFloor.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        If Nothing Is workNoFill Xor Nothing Is answerNoFill Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Applies the same rules as the floor to the side wall.
    ''' </summary>
    Private Function IsSameSidewall(workSidewall As SideWall, answerSidewall As SideWall) As Boolean
        If Nothing Is workSidewall Xor Nothing Is answerSidewall Then Return False
        If Nothing Is workSidewall And Nothing Is answerSidewall Then Return True

        If Not IsSameVal_OpenXmlSimpleType(workSidewall.Thickness.Val, answerSidewall.Thickness.Val) Then Return False
        If Nothing Is workSidewall.ShapeProperties Xor Nothing Is answerSidewall.ShapeProperties Then Return False
        If Nothing Is workSidewall.ShapeProperties And Nothing Is answerSidewall.ShapeProperties Then Return True
        Dim workNoFill As NoFill = workSidewall.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        Dim answerNoFill As NoFill = answerSidewall.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        If Nothing Is workNoFill Xor Nothing Is answerNoFill Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Applies the same rules to the back wall; when neither wall has shape properties, the wall
    ''' passes once the thickness values match.
    ''' </summary>
    Private Function IsSameBackWall(workBackWall As BackWall, answerBackWall As BackWall) As Boolean
        If Nothing Is workBackWall Xor Nothing Is answerBackWall Then Return False
        If Nothing Is workBackWall And Nothing Is answerBackWall Then Return True

        If Not IsSameVal_OpenXmlSimpleType(workBackWall.Thickness.Val, answerBackWall.Thickness.Val) Then Return False
        If Nothing Is workBackWall.ShapeProperties Xor Nothing Is answerBackWall.ShapeProperties Then Return False
        If Nothing Is workBackWall.ShapeProperties And Nothing Is answerBackWall.ShapeProperties Then Return True
        Dim workNoFill As NoFill = workBackWall.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        Dim answerNoFill As NoFill = answerBackWall.ShapeProperties.Elements(Of NoFill)().FirstOrDefault()
        If Nothing Is workNoFill Xor Nothing Is answerNoFill Then Return False

        Return True
    End Function

End Class
