' Checks a column chart on one sheet. The work sheet must have exactly one two-cell drawing
' anchor, and the first plot area on each side must hold a bar chart with the same direction,
' grouping and colour variation as the answer. IsSameBarChart then compares the chart-level data
' label flags. For the first series only, it also compares the value formula, the name reference
' and cached name, and the category reference, extension text and cached labels. Each helper
' returns False at the first difference. The checks run in order, so later ones run only after
' both bar charts are found.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports D = DocumentFormat.OpenXml.Drawing

Public Class Verifier4_5_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "最高売上分析"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Exactly one anchored drawing is required, so an extra chart or shape on the sheet fails
        ' even if the chart itself matches.
        Dim workAnchors As IEnumerable(Of TwoCellAnchor) = WorkDocument.GetTwoCellAncor(workIndex)
        If workAnchors Is Nothing OrElse workAnchors.Count <> 1 Then
            Return False
        End If

        If Not IsSameBarChart(workIndex, answerIndex) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' データを積み上げたグラフの種類で2点目と同じ種類の縦棒グラフを挿入する
    ''' </summary>
    Private Function IsSameBarChart(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean

        Dim workPlotArea As C.PlotArea = WorkDocument.GetPlotAreas(workSheetIndex).FirstOrDefault
        Dim answerPlotArea As C.PlotArea = AnswerDocument.GetPlotAreas(answerSheetIndex).FirstOrDefault

        ' Only the first plot area on each sheet is used, and a sheet without one fails.
        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then
            Return False
        End If

        Dim workBarChart As C.BarChart = workPlotArea.Elements(Of C.BarChart).FirstOrDefault
        Dim answerBarChart As C.BarChart = answerPlotArea.Elements(Of C.BarChart).FirstOrDefault

        If workBarChart Is Nothing OrElse answerBarChart Is Nothing Then
            Return False
        End If

        ' BarDirection separates column charts from horizontal bar charts, BarGrouping separates
        ' stacked from clustered layouts, and VaryColors controls colouring per data point. All
        ' three values must match.
        If Not IsSameVal_OpenXmlSimpleType(workBarChart.BarDirection.Val, answerBarChart.BarDirection.Val) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workBarChart.BarGrouping.Val, answerBarChart.BarGrouping.Val) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workBarChart.VaryColors.Val, answerBarChart.VaryColors.Val) Then
            Return False
        End If

        If Not IsSameDataLabels(workBarChart, answerBarChart) Then
            Return False
        End If

        ' Only the first series of each chart is compared below. Any further series are not
        ' examined.
        Dim workSeries As C.BarChartSeries = workBarChart.Elements(Of C.BarChartSeries).FirstOrDefault
        Dim answerSeries As C.BarChartSeries = answerBarChart.Elements(Of C.BarChartSeries).FirstOrDefault

        If Not IsSameValues(workSeries, answerSeries) Then
            Return False
        End If

        If Not IsSameSeriesText(workSeries, answerSeries) Then
            Return False
        End If

        If Not IsSameCategoryAxisData(workSeries, answerSeries) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' データラベルの表示
    ''' </summary>
    Private Function IsSameDataLabels(work As C.BarChart, answer As C.BarChart) As Boolean

        ' Reads the DataLabels element at chart level, not the per-series labels. The six show
        ' flags are compared one by one, so for example ShowValue on in the answer but off in the
        ' work fails.
        Dim workDataLabels As C.DataLabels = work.Elements(Of C.DataLabels).FirstOrDefault
        Dim answerDataLabels As C.DataLabels = answer.Elements(Of C.DataLabels).FirstOrDefault

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowLegendKey), answerDataLabels.GetFirstChild(Of C.ShowLegendKey)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowValue), answerDataLabels.GetFirstChild(Of C.ShowValue)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowCategoryName), answerDataLabels.GetFirstChild(Of C.ShowCategoryName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowSeriesName), answerDataLabels.GetFirstChild(Of C.ShowSeriesName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowPercent), answerDataLabels.GetFirstChild(Of C.ShowPercent)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of C.ShowBubbleSize), answerDataLabels.GetFirstChild(Of C.ShowBubbleSize)) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares the formulas of the series values as exact strings. The same range written
    ''' differently, for example with and without $ signs or a sheet name, counts as different.
    ''' </summary>
    Private Function IsSameValues(work As C.BarChartSeries, answer As C.BarChartSeries) As Boolean

        Dim workValues As C.Values = work.Elements(Of C.Values).FirstOrDefault
        Dim answerValues As C.Values = answer.Elements(Of C.Values).FirstOrDefault

        Dim workFormula As String = workValues.NumberReference.Formula.Text
        Dim answerFormula As String = answerValues.NumberReference.Formula.Text

        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Return True

    End Function

    Private Function IsSameSeriesText(work As C.BarChartSeries, answer As C.BarChartSeries) As Boolean

        ' The series name reference formula must match exactly, and then the text of the first
        ' cached point must match too. A series without a name matches only one without a name.
        If work.SeriesText Is Nothing OrElse answer.SeriesText Is Nothing Then Return work.SeriesText Is Nothing AndAlso answer.SeriesText Is Nothing

        Dim workSeriesTextFormula As String = work.SeriesText.StringReference.Formula.InnerText
        Dim answerSeriesTextFormula As String = answer.SeriesText.StringReference.Formula.InnerText

        If Not workSeriesTextFormula.Equals(answerSeriesTextFormula) Then
            Return False
        End If

        ' The cached name is the text of the first string point, which is the value the file
        ' stored for the name cell. It must match in addition to the reference formula.
        Dim workCacheStringValue As String = work.SeriesText.StringReference.StringCache.Elements(Of C.StringPoint).FirstOrDefault.NumericValue.InnerText
        Dim answerCacheStringValue As String = answer.SeriesText.StringReference.StringCache.Elements(Of C.StringPoint).FirstOrDefault.NumericValue.InnerText

        If Not workCacheStringValue.Equals(answerCacheStringValue) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares category labels. A missing string reference on both sides passes, and on only one
    ''' side fails. Otherwise the extension list text, the formula, the point count and each cached
    ''' label, in order, must all match.
    ''' </summary>
    Private Function IsSameCategoryAxisData(work As C.BarChartSeries, answer As C.BarChartSeries) As Boolean

        Dim workCategoryAxisData As C.CategoryAxisData = work.Elements(Of C.CategoryAxisData).FirstOrDefault
        Dim answerCategoryAxisData As C.CategoryAxisData = answer.Elements(Of C.CategoryAxisData).FirstOrDefault

        Dim workStringRef As C.StringReference = workCategoryAxisData?.StringReference
        Dim answerStringRef As C.StringReference = answerCategoryAxisData?.StringReference

        If workStringRef Is Nothing AndAlso answerStringRef Is Nothing Then
            Return True
        End If
        If workStringRef Is Nothing OrElse answerStringRef Is Nothing Then Return False

        ' String.Equals treats two missing extension lists as equal. A difference in presence or
        ' in content fails.
        Dim workExtensionListText As String = workStringRef.StrRefExtensionList?.InnerText
        Dim answerExtensionListText As String = answerStringRef.StrRefExtensionList?.InnerText

        If Not String.Equals(workExtensionListText, answerExtensionListText) Then
            Return False
        End If

        Dim workCategoryFormula As String = workStringRef.Elements(Of C.Formula).FirstOrDefault.Text
        Dim answerCategoryFormula As String = answerStringRef.Elements(Of C.Formula).FirstOrDefault.Text

        If Not workCategoryFormula.Equals(answerCategoryFormula) Then
            Return False
        End If

        Dim workCache As C.StringCache = workStringRef.Elements(Of C.StringCache).FirstOrDefault
        Dim answerCache As C.StringCache = answerStringRef.Elements(Of C.StringCache).FirstOrDefault

        ' The point counts must agree before the labels are compared by position. For example, 5
        ' points against 5 points compares labels 0 through 4.
        If workCache.PointCount.Val.Value <> answerCache.PointCount.Val.Value Then
            Return False
        End If

        Dim workList As List(Of C.StringPoint) = workCache.Elements(Of C.StringPoint).ToList
        Dim answerList As List(Of C.StringPoint) = answerCache.Elements(Of C.StringPoint).ToList

        For i As Integer = 0 To workList.Count - 1
            Dim workString As C.StringPoint = workList(i)
            Dim answerString As C.StringPoint = answerList(i)
            ' Each cached label must match exactly, including case and spacing.
            If Not workString.NumericValue.InnerText.Equals(answerString.NumericValue.InnerText) Then
                Return False
            End If

        Next
        Return True

    End Function

End Class
