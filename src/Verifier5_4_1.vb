' Grades a chart task by comparing the first chart on the named sheet of the work document with
' the first chart on the same sheet of the answer document. VerifyInner finds both charts and
' hands them to IsSameChart, which runs the legend, plot area and title checks in that order. The
' plot-area check moves from the 3-D floor and walls into the first 3-D pie chart, then its data
' labels, then its first series. Each helper returns False at the first difference, so the result
' is True only when every check passes.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

Public Class Verifier5_4_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Both documents are looked up by this sheet name, so the sheet must have the same name in
    ''' each.
    ''' </summary>
    Private Const TargetSheetName = "売上集計"

    ''' <summary>
    ''' Only the first chart of each sheet is considered, so extra charts on the sheet are ignored.
    ''' A work sheet with no chart fails immediately.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workChart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault()
        Dim answerChart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault()

        If (workChart Is Nothing) Then
            Return False
        End If

        If Not IsSameChart(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The checks are independent. Their order only decides which mismatch is hit first, since each
    ''' one short-circuits.
    ''' </summary>
    Private Function IsSameChart(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        If Not IsSameLegend(workChart, answerChart) Then
            Return False
        End If

        If Not IsSamePlotArea(workChart, answerChart) Then
            Return False
        End If

        If Not IsSameGraphTitle(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Two absent legends count as a match. Otherwise the result of IsExistEither, first on the
    ''' legends and then on their positions, can reject the pair before any value is read. Position
    ''' values are compared only when the answer defines a position.
    ''' </summary>
    Private Function IsSameLegend(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workLegend = workChart.Legend
        Dim answerLegend = answerChart.Legend

        If workLegend Is Nothing AndAlso answerLegend Is Nothing Then
            Return True
        End If

        If IsExistEither(workLegend, answerLegend) Then
            Return False
        End If

        If IsExistEither(answerLegend.LegendPosition, workLegend.LegendPosition) Then
            Return False
        End If

        If answerLegend.LegendPosition IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LegendPositionValues))(workLegend.LegendPosition.Val, answerLegend.LegendPosition.Val, Nothing) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' A title matches when both are absent, or when both have the same number of drawing
    ''' paragraphs and the same joined run text.
    ''' </summary>
    Private Function IsSameGraphTitle(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workTitle = workChart.Title
        Dim answerTitle = answerChart.Title

        If workTitle Is Nothing AndAlso answerTitle Is Nothing Then
            Return True
        End If

        If IsExistEither(workTitle, answerTitle) Then
            Return False
        End If

        Dim workParagraphs = workTitle.Descendants(Of Paragraph)()
        Dim answerParagraphs = answerTitle.Descendants(Of Paragraph)()

        ' The paragraph count is checked before the text. A title split across two paragraphs
        ' therefore fails against a one-paragraph title, even when the joined text is identical.
        If workParagraphs.Count() <> answerParagraphs.Count() Then
            Return False
        End If

        Dim workGraphTitle = GetGraphTitle(workChart)
        Dim answerGraphTitle = GetGraphTitle(answerChart)

        ' String.Equals here is ordinal and case-sensitive, so "Total" and "total" differ.
        If Not workGraphTitle.Equals(answerGraphTitle) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Flattens the title's rich text into one string. Every Run under ChartText adds its text in
    ''' document order, with no separator between runs or paragraphs. For runs "Q1 " and "Sales" the
    ''' result is "Q1 Sales". A missing title, missing ChartText or no runs all give an empty
    ''' string.
    ''' </summary>
    Private Function GetGraphTitle(ByVal targetChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As String
        If targetChart.Title Is Nothing Then
            Return String.Empty
        End If
        If targetChart.Title.ChartText Is Nothing Then
            Return String.Empty
        End If

        Dim runs = targetChart.Title.ChartText.Descendants(Of Run)()

        If runs.Count() <= 0 Then
            Return String.Empty
        End If

        Dim titleBuilder = New StringBuilder()

        For Each titleRun In runs
            ' A run with no text element adds nothing instead of failing.
            If titleRun.Text Is Nothing Then
                Continue For
            End If

            titleBuilder.Append(titleRun.Text.InnerText)
        Next

        Return titleBuilder.ToString()
    End Function

    ''' <summary>
    ''' Both plot areas must exist. The floor, side wall and back wall are read from the chart
    ''' element itself, not from the plot area, and are compared before the pie chart.
    ''' </summary>
    Private Function IsSamePlotArea(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workPlotArea = workChart.PlotArea
        Dim answerPlotArea = answerChart.PlotArea

        If (workPlotArea Is Nothing) OrElse (answerPlotArea Is Nothing) Then
            Return False
        End If

        If Not IsSameFloor(workChart.Floor, answerChart.Floor) Then
            Return False
        End If

        If Not IsSameSidewall(workChart.SideWall, answerChart.SideWall) Then
            Return False
        End If

        If Not IsSameBackWall(workChart.BackWall, answerChart.BackWall) Then
            Return False
        End If

        ' Only the first 3-D pie chart in each plot area is compared. A plot area without one, in
        ' either document, fails.
        Dim workPie3DChart = workPlotArea.Elements(Of Pie3DChart)().FirstOrDefault()
        Dim answerPie3DChart = answerPlotArea.Elements(Of Pie3DChart)().FirstOrDefault()

        If (workPie3DChart Is Nothing) OrElse (answerPie3DChart Is Nothing) Then
            Return False
        End If

        Dim workDataLabels = workPie3DChart.Elements(Of DataLabels)().FirstOrDefault()
        Dim answerDataLabels = answerPie3DChart.Elements(Of DataLabels)().FirstOrDefault()

        ' VaryColors controls whether each slice gets its own colour, and its value must agree.
        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(workPie3DChart.VaryColors.Val, answerPie3DChart.VaryColors.Val, Nothing) Then
            Return False
        End If

        If Not IsSameDataLabels(workDataLabels, answerDataLabels) Then
            Return False
        End If

        ' Only the first series of each pie is compared. The checks cover its value formula, then
        ' its per-point overrides, then its category data.
        Dim workPieChartSeries = workPie3DChart.Elements(Of PieChartSeries)().FirstOrDefault()
        Dim answerPieChartSeries = answerPie3DChart.Elements(Of PieChartSeries)().FirstOrDefault()

        If Not IsSameValues(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        If Not IsSameDataPoints(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        If Not IsSameCategoryAxisData(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Labels absent on both sides match. Otherwise seven display flags are compared one by one,
    ''' each taken as the first child of its type in each label block. Any disagreement fails.
    ''' </summary>
    Private Function IsSameDataLabels(ByVal work As DataLabels, ByVal answer As DataLabels) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If

        If IsExistEither(work, answer) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowLegendKey)(work.GetFirstChild(Of ShowLegendKey)(), answer.GetFirstChild(Of ShowLegendKey)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowValue)(work.GetFirstChild(Of ShowValue)(), answer.GetFirstChild(Of ShowValue)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowCategoryName)(work.GetFirstChild(Of ShowCategoryName)(), answer.GetFirstChild(Of ShowCategoryName)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowSeriesName)(work.GetFirstChild(Of ShowSeriesName)(), answer.GetFirstChild(Of ShowSeriesName)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowPercent)(work.GetFirstChild(Of ShowPercent)(), answer.GetFirstChild(Of ShowPercent)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowBubbleSize)(work.GetFirstChild(Of ShowBubbleSize)(), answer.GetFirstChild(Of ShowBubbleSize)()) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowLeaderLines)(work.GetFirstChild(Of ShowLeaderLines)(), answer.GetFirstChild(Of ShowLeaderLines)()) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares only the reference formula text behind the series values, not the cached numbers.
    ''' Two series pointing at the same cells therefore match even if their cached values differ.
    ''' </summary>
    Private Function IsSameValues(ByVal work As PieChartSeries, ByVal answer As PieChartSeries) As Boolean
        Dim workValues = work.Elements(Of Values)().FirstOrDefault()
        Dim answerValues = answer.Elements(Of Values)().FirstOrDefault()

        Dim workFormula = workValues.NumberReference.Formula.InnerText
        Dim answerFormula = answerValues.NumberReference.Formula.InnerText

        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Data point overrides are paired by position, not by their index attribute. The answer drives
    ''' the check: a property present in the answer must also be present in the work, and extra work
    ''' properties are not penalised. For example, if the answer's second point has Bubble3D set to
    ''' false, the work's second point needs a Bubble3D with that same value.
    ''' </summary>
    Private Function IsSameDataPoints(ByVal work As PieChartSeries, ByVal answer As PieChartSeries) As Boolean
        Dim workDataPoint = work.Elements(Of DataPoint)()
        Dim answerDataPoint = answer.Elements(Of DataPoint)()

        If workDataPoint.Count() <> answerDataPoint.Count() Then
            Return False
        End If

        For i = 0 To workDataPoint.Count() - 1
            Dim workDp = workDataPoint.ElementAt(i)
            Dim answerDp = answerDataPoint.ElementAt(i)

            If answerDp.Bubble3D IsNot Nothing Then
                If workDp.Bubble3D Is Nothing Then
                    Return False
                End If

                If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(workDp.Bubble3D.Val, answerDp.Bubble3D.Val, Nothing) Then
                    Return False
                End If
            End If

            ' Only the presence of shape properties is required; their contents are not compared.
            If answerDp.ChartShapeProperties IsNot Nothing Then
                If workDp.ChartShapeProperties Is Nothing Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Category labels must come from the same string reference formula. The cached labels must
    ''' also agree in count and in text, compared pair by pair in cache order.
    ''' </summary>
    Private Function IsSameCategoryAxisData(ByVal work As PieChartSeries, ByVal answer As PieChartSeries) As Boolean
        Dim workCategoryAxisData = work.Elements(Of CategoryAxisData)().FirstOrDefault()
        Dim answerCategoryAxisData = answer.Elements(Of CategoryAxisData)().FirstOrDefault()

        Dim workStringReference = workCategoryAxisData.StringReference
        Dim answerStringReference = answerCategoryAxisData.StringReference

        Dim workFormula = workStringReference.Formula.InnerText
        Dim answerFormula = answerStringReference.Formula.InnerText

        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        ' The declared point count of each cache is compared first, so a range of four labels
        ' never matches one of five.
        If workStringReference.StringCache.PointCount.Val.Value <> answerStringReference.StringCache.PointCount.Val.Value Then
            Return False
        End If

        Dim workDataPoints = workStringReference.StringCache.Elements(Of StringPoint)().ToList()
        Dim answerDataPoints = answerStringReference.StringCache.Elements(Of StringPoint)().ToList()

        For i = 0 To workDataPoints.Count() - 1
            Dim workStr = workDataPoints(i)
            Dim answerStr = answerDataPoints(i)

            ' Each cached label's text is held in the point's value element, read here through
            ' NumericValue and compared ordinally.
            If Not workStr.NumericValue.InnerText.Equals(answerStr.NumericValue.InnerText) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The floor must be present in both or neither, and both absent counts as a match. When both
    ''' exist, thickness must be equal, and shape properties must be present in both or neither.
    ''' When they are present, only whether each has a NoFill child is compared, so two different
    ''' solid fills still match.
    ''' </summary>
    Private Function IsSameFloor(ByVal workFloor As Floor, ByVal answerFloor As Floor) As Boolean
        If (workFloor Is Nothing) <> (answerFloor Is Nothing) Then
            Return False
        End If

        If (workFloor Is Nothing) And (answerFloor Is Nothing) Then
            Return True
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of ByteValue)(workFloor.Thickness.Val, answerFloor.Thickness.Val, Nothing) Then
            Return False
        End If


        If (workFloor.ShapeProperties Is Nothing) <> (answerFloor.ShapeProperties Is Nothing) Then
            Return False
        End If

        If (workFloor.ShapeProperties Is Nothing) And (answerFloor.ShapeProperties Is Nothing) Then
            Return True
        End If

        Dim workNofill = workFloor.ShapeProperties.Elements(Of NoFill).FirstOrDefault()
        Dim answerNofill = answerFloor.ShapeProperties.Elements(Of NoFill).FirstOrDefault()

        If (workNofill Is Nothing) <> (answerNofill Is Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies the same rules as IsSameFloor to the side wall.
    ''' </summary>
    Private Function IsSameSidewall(ByVal workSidewall As SideWall, ByVal answerSidewall As SideWall) As Boolean
        If (workSidewall Is Nothing) <> (answerSidewall Is Nothing) Then
            Return False
        End If

        If (workSidewall Is Nothing) And (answerSidewall Is Nothing) Then
            Return True
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of ByteValue)(workSidewall.Thickness.Val, answerSidewall.Thickness.Val, Nothing) Then
            Return False
        End If

        If (workSidewall.ShapeProperties Is Nothing) <> (answerSidewall.ShapeProperties Is Nothing) Then
            Return False
        End If

        If (workSidewall.ShapeProperties Is Nothing) And (answerSidewall.ShapeProperties Is Nothing) Then
            Return True
        End If

        Dim workNofill = workSidewall.ShapeProperties.Elements(Of NoFill).FirstOrDefault()
        Dim answerNofill = answerSidewall.ShapeProperties.Elements(Of NoFill).FirstOrDefault()

        If (workNofill Is Nothing) <> (answerNofill Is Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies the same rules as IsSameFloor to the back wall.
    ''' </summary>
    Private Function IsSameBackWall(ByVal workBackWall As BackWall, ByVal answerBackWall As BackWall) As Boolean
        If (workBackWall Is Nothing) <> (answerBackWall Is Nothing) Then
            Return False
        End If

        If (workBackWall Is Nothing) And (answerBackWall Is Nothing) Then
            Return True
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of ByteValue)(workBackWall.Thickness.Val, answerBackWall.Thickness.Val, Nothing) Then
            Return False
        End If

        If (workBackWall.ShapeProperties Is Nothing) <> (answerBackWall.ShapeProperties Is Nothing) Then
            Return False
        End If

        If (workBackWall.ShapeProperties Is Nothing) And (answerBackWall.ShapeProperties Is Nothing) Then
            Return True
        End If

        Dim workNofill = workBackWall.ShapeProperties.Elements(Of NoFill).FirstOrDefault()
        Dim answerNofill = answerBackWall.ShapeProperties.Elements(Of NoFill).FirstOrDefault()

        If (workNofill Is Nothing) <> (answerNofill Is Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
