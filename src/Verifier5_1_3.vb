' Checks that the chart on the 申込人数集計 sheet of the work document matches the bar chart in the
' answer document. VerifyInner first requires the work sheet to hold exactly one two-cell anchor,
' then passes both sheet indexes to IsSameBarChart. IsSameBarChart takes the first plot area and
' first BarChart on each side and compares the bar direction, grouping, vary-colors setting,
' data-label flags and first series. The series checks are split into IsSameValues,
' IsSameSeriesText and IsSameCategoryAxisData. Each check returns False at its first mismatch, so
' a later check runs only when every earlier one has passed.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 「申込人数集計」シートにおいて、縦棒グラフが同じ位置に追加されているかを検証します。
''' </summary>
Public Class Verifier5_1_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名</summary>
    Private Const TargetSheetName As String = "申込人数集計"

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        ' Both indexes are looked up by name, and each index is used only with its own document,
        ' so the sheet may sit at a different tab position in each workbook.
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        Dim workTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = WorkDocument.GetTwoCellAncor(workSheetIndex, False)
        ' Exactly one anchor is required. A sheet with no drawing object, or with a second one
        ' beside the chart, fails before any chart content is read.
        If workTwoCellAnchors Is Nothing OrElse workTwoCellAnchors.Count <> 1 Then
            Return False
        End If

        If Not Me.IsSameBarChart(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameBarChart(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer) As Boolean

        ' Only the first plot area on each sheet is compared, which fits the single-anchor rule
        ' enforced in VerifyInner.
        Dim workPlotArea As PlotArea = Me.WorkDocument.GetPlotAreas(workSheetIndex).FirstOrDefault
        Dim answerPlotArea As PlotArea = Me.AnswerDocument.GetPlotAreas(answerSheetIndex).FirstOrDefault
        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then
            Return False
        End If

        Dim workBarChart As BarChart = workPlotArea.Elements(Of BarChart)().FirstOrDefault()
        Dim answerBarChart As BarChart = answerPlotArea.Elements(Of BarChart)().FirstOrDefault()
        ' BarChartエレメントが存在しない場合、完成ファイルで縦棒グラフを作るように指示されたにもかかわらず、
        ' 縦棒グラフが作成されていないことになるので、Falseを返す。
        If workBarChart Is Nothing OrElse answerBarChart Is Nothing Then
            Return False
        End If

        ' BarChartが縦棒かどうかを比較
        If Not Me.IsSameVal_OpenXmlSimpleType(workBarChart.BarDirection.Val, answerBarChart.BarDirection.Val, Nothing) Then
            Return False
        End If

        ' BarChartグループ化 種類を比較
        If Not Me.IsSameVal_OpenXmlSimpleType(workBarChart.BarGrouping.Val, answerBarChart.BarGrouping.Val, Nothing) Then
            Return False
        End If

        ' VaryColorsが異なる場合、Falseを返す
        If Not Me.IsSameVal_OpenXmlSimpleType(workBarChart.VaryColors.Val, answerBarChart.VaryColors.Val, Nothing) Then
            Return False
        End If

        ' データラベルの表示に関する設定が異なる場合、Falseを返す
        If Not Me.IsSameDataLabels(workBarChart, answerBarChart) Then
            Return False
        End If

        ' Only the first series of each chart is compared, so any further series have no effect on
        ' the result.
        Dim workBarChartSeries As BarChartSeries = workBarChart.Elements(Of BarChartSeries)().FirstOrDefault()
        Dim answerBarChartSeries As BarChartSeries = answerBarChart.Elements(Of BarChartSeries)().FirstOrDefault()

        ' 値が異なる場合、Falseを返す
        If Not Me.IsSameValues(workBarChartSeries, answerBarChartSeries) Then
            Return False
        End If

        ' 凡例項目が異なる場合、Falseを返す
        If Not Me.IsSameSeriesText(workBarChartSeries, answerBarChartSeries) Then
            Return False
        End If

        ' 項目軸ラベル範囲が異なる場合、Falseを返す
        If Not Me.IsSameCategoryAxisData(workBarChartSeries, answerBarChartSeries) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the six show flags of the chart-level DataLabels pairwise through
    ''' IsSameBooleanTypeVal, in a fixed order, and stops at the first difference. GetFirstChild
    ''' returns Nothing for an absent flag element, so a flag missing on one side is passed to
    ''' IsSameBooleanTypeVal as Nothing.
    ''' </summary>
    Private Function IsSameDataLabels(ByVal work As BarChart, ByVal answer As BarChart) As Boolean

        ' Elements(Of T) reads direct children only, so this picks up the DataLabels placed
        ' directly under BarChart and not labels set on individual series.
        Dim workDataLabels As DataLabels = work.Elements(Of DataLabels)().FirstOrDefault()
        Dim answerDataLabels As DataLabels = answer.Elements(Of DataLabels)().FirstOrDefault()

        ' ShowLegendKeyが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowLegendKey)(), answerDataLabels.GetFirstChild(Of ShowLegendKey)()) Then
            Return False
        End If

        ' ShowValueが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowValue)(), answerDataLabels.GetFirstChild(Of ShowValue)()) Then
            Return False
        End If

        ' ShowCategoryNameが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowCategoryName)(), answerDataLabels.GetFirstChild(Of ShowCategoryName)()) Then
            Return False
        End If

        ' ShowSeriesNameが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowSeriesName)(), answerDataLabels.GetFirstChild(Of ShowSeriesName)()) Then
            Return False
        End If

        ' ShowPercentが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowPercent)(), answerDataLabels.GetFirstChild(Of ShowPercent)()) Then
            Return False
        End If

        ' ShowBubbleSizeが異なる場合、Falseを返す
        If Not Me.IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowBubbleSize)(), answerDataLabels.GetFirstChild(Of ShowBubbleSize)()) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares only the range formula behind the first series' values, taken from
    ''' NumberReference.Formula, using an exact ordinal string comparison; the cached numbers are
    ''' not compared. For example, Sheet!$B$3:$B$6 against Sheet!B3:B6 fails because the $ signs
    ''' differ, even though both name the same cells.
    ''' </summary>
    Private Function IsSameValues(ByVal work As BarChartSeries, ByVal answer As BarChartSeries) As Boolean

        Dim workValues As Charts.Values = work.Elements(Of Charts.Values)().FirstOrDefault()
        Dim answerValues As Charts.Values = answer.Elements(Of Charts.Values)().FirstOrDefault()

        Dim workValuesFormula As String = workValues.NumberReference.Formula.InnerText
        Dim answerValuesFormula As String = answerValues.NumberReference.Formula.InnerText

        If Not workValuesFormula.Equals(answerValuesFormula) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the series name in two steps: first the reference formula for the name, then the
    ''' cached text in the first StringPoint of its StringCache. If the work SeriesText lacks a
    ''' StringReference, the method fails at once.
    ''' </summary>
    Private Function IsSameSeriesText(ByVal work As BarChartSeries, ByVal answer As BarChartSeries) As Boolean

        ' SeriesTextのスタイル設定部分(StringReference)が異なっていた場合、falseを返す
        If work.SeriesText?.StringReference Is Nothing Then
            Return False
        End If
        Dim workSeriesText As String = work.SeriesText.StringReference.Formula.InnerText
        Dim answerSeriesText As String = answer.SeriesText.StringReference.Formula.InnerText
        If Not workSeriesText.Equals(answerSeriesText) Then
            Return False
        End If

        ' SeriesTextのデータ設定部分(StringCache)が異なっていた場合、falseを返す
        Dim workSeriesTextData As String = work.SeriesText.StringReference.StringCache.Elements(Of StringPoint).FirstOrDefault().NumericValue.InnerText
        Dim answerSeriesTextData As String = answer.SeriesText.StringReference.StringCache.Elements(Of StringPoint).FirstOrDefault().NumericValue.InnerText
        If Not workSeriesTextData.Equals(answerSeriesTextData) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the category (axis label) range. If both sides lack a StringReference, they count
    ''' as equal; if only one side lacks it, they differ. Otherwise the formula text, the cached
    ''' point count and each cached label are compared, in that order.
    ''' </summary>
    Private Function IsSameCategoryAxisData(ByVal work As BarChartSeries, ByVal answer As BarChartSeries) As Boolean

        Dim workCategoryAxisData As CategoryAxisData = work.Elements(Of CategoryAxisData)().FirstOrDefault()
        Dim answerCategoryAxisData As CategoryAxisData = answer.Elements(Of CategoryAxisData)().FirstOrDefault()

        Dim workStringReference As StringReference = workCategoryAxisData?.StringReference
        Dim answerStringReference As StringReference = answerCategoryAxisData?.StringReference

        ' StringReferenceが無い場合
        If workStringReference Is Nothing AndAlso answerStringReference Is Nothing Then
            Return True
        End If
        If workStringReference Is Nothing OrElse answerStringReference Is Nothing Then
            Return False
        End If

        ' Formulaが異なっていた場合、falseを返す
        Dim workFormula As String = workStringReference.Elements(Of Formula)().FirstOrDefault().Text
        Dim answerFormula As String = answerStringReference.Elements(Of Formula)().FirstOrDefault().Text
        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Dim workStringCache As StringCache = workStringReference.Elements(Of StringCache)().FirstOrDefault()
        Dim answerStringCache As StringCache = answerStringReference.Elements(Of StringCache)().FirstOrDefault()

        ' キャッシュされている数値が異なっていた場合、falseを返す
        Dim workStringCachePointCount As UInteger = workStringCache.PointCount.Val.Value
        Dim answerStringCachePointCount As UInteger = answerStringCache.PointCount.Val.Value
        If Not workStringCachePointCount = answerStringCachePointCount Then
            Return False
        End If

        ' 項目軸ラベル範囲のキャッシュされている値が異なっていた場合、falseを返す
        Dim workStringCachePoints As List(Of StringPoint) = workStringCache.Elements(Of StringPoint).ToList()
        Dim answerStringCachePoints As List(Of StringPoint) = answerStringCache.Elements(Of StringPoint).ToList()
        ' Points are paired by list position, so the labels must appear in the same order. Each
        ' pair is compared by the text of its value element.
        For i As Integer = 0 To workStringCachePoints.Count - 1
            Dim workStringCachePoint As StringPoint = workStringCachePoints(i)
            Dim answerStringCachePoint As StringPoint = answerStringCachePoints(i)

            Dim workStringCachePointValue As String = workStringCachePoint.NumericValue.InnerText
            Dim answerStringCachePointValue As String = answerStringCachePoint.NumericValue.InnerText

            If Not workStringCachePointValue.Equals(answerStringCachePointValue) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
