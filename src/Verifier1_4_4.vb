Imports Zalrovan.Mos.Mos2016.Core


''' <summary>
''' Checks the pie-of-pie chart added beside an existing chart: the chart count, the anchor
''' cells, the legend position, the pie-of-pie settings and the first series.
''' </summary>
Public Class Verifier1_4_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    '''  対象シート名
    ''' </summary>
    Private Const TargetSheetName = "売上数集計"

    ''' <summary>
    ''' 除外するグラフ名
    ''' </summary>
    Private Const NontargetGraph = "グラフ 1"

    ''' <summary>
    ''' 除外するグラフタイトル
    ''' </summary>
    Private Const NontargetGraphTitle = "商品別売上数"

    ''' <summary>
    ''' 除外するグラフid
    ''' </summary>
    Private Const NonTargetGraphId = 2UI

    ''' <summary>
    ''' Returns True only when the chart counts match, the work anchor sits in the expected cells,
    ''' and the chosen charts agree on legend and pie-of-pie settings. Each step returns False at
    ''' the first mismatch, so a later check runs only after every earlier one has passed.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '' グラフの追加

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Both documents look up the sheet by the same name, so the work and answer sheets may sit
        ' at different indexes without affecting the result.
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' グラフを取得する
        Dim workCharts = WorkDocument.GetCharts(workSheetIndex)
        Dim answerCharts = AnswerDocument.GetCharts(answerSheetIndex)


        ' グラフの数
        If Not workCharts.Count.ToString.Equals(answerCharts.Count.ToString) Then
            ' The counts are compared as strings, and equal integers give equal strings, so this
            ' acts as a plain count comparison. For example, 2 against 2 passes and 2 against 1
            ' fails.
            Return False
        End If

        ' Each loop keeps the last chart whose title differs from the excluded title.
        ' IsSamePlotArea later requires this chart to contain an OfPieChart.
        Dim workTargetChart As New DocumentFormat.OpenXml.Drawing.Charts.Chart
        ' Both targets start as empty Chart objects, not Nothing. If every chart carries the
        ' excluded title, that empty object reaches IsSameChart. It has no legend and no PlotArea,
        ' so IsSamePlotArea returns False for it.
        Dim answerTargetChart As New DocumentFormat.OpenXml.Drawing.Charts.Chart

        For Each workChart In workCharts
            ' 対象グラフの除外
            If workChart.Title IsNot Nothing AndAlso workChart.Title.InnerText = NontargetGraphTitle Then
                ' A chart without a title is never skipped, because the title test needs a
                ' non-null Title before it reads InnerText.
                Continue For
            End If

            If workTargetChart Is Nothing Then
                Return False
            End If

            ' The target is overwritten on each chart that is not skipped. With untitled charts A
            ' then B, the loop ends holding B.
            workTargetChart = workChart
        Next

        For Each answerChart In answerCharts
            ' 対象グラフの除外
            If answerChart.Title IsNot Nothing AndAlso answerChart.Title.InnerText = NontargetGraphTitle Then
                Continue For
            End If

            If answerTargetChart Is Nothing Then
                Return False
            End If

            ' The answer loop uses the same selection rule as the work loop. The two targets are
            ' paired by being the last qualifying chart in each document, not by name or id.
            answerTargetChart = answerChart
        Next

        ' The anchor position is checked before the chart settings, and both must pass.
        Dim sameTwoCellAnchor = IsSameTwoCellAnchor(workSheetIndex, answerSheetIndex)
        If Not sameTwoCellAnchor Then
            Return False
        End If
        ' IsSameChart runs only after the anchor check has passed. It checks the legend first and
        ' then the plot area.
        Dim sameChart = IsSameChart(workTargetChart, answerTargetChart)
        If Not sameChart Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' グラフに関する設定を判定する
    ''' </summary>
    Private Function IsSameChart(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart,
                                answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean

        'グラフの凡例設定が一致するか
        Dim sameLegend = IsSameLegend(workChart, answerChart)
        If Not sameLegend Then
            Return False
        End If

        ' The plot area is not examined once the legends differ, so a legend mismatch alone
        ' decides the result.
        Dim samePlotArea = IsSamePlotArea(workChart, answerChart)
        If Not samePlotArea Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' グラフの凡例設定は一致するか
    ''' </summary>
    Private Function IsSameLegend(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart,
                                 answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean

        ' Legend is Nothing when the chart has no legend child, which is the case the both-absent
        ' branch below accepts.
        Dim workLegend = workChart.Legend
        Dim answerLegend = answerChart.Legend

        '' グラフの凡例設定（配置）を比較する

        ' 両方nothingなら正解
        If workLegend Is Nothing AndAlso answerLegend Is Nothing Then
            Return True
        End If

        ' 一方のみが存在しないなら不正解
        If IsExistEither(workLegend, answerLegend) Then
            Return False
        End If


        ' The position element must be present in both legends or absent in both. When it is
        ' absent in both, the check passes.
        If IsExistEither(answerLegend.LegendPosition, workLegend.LegendPosition) Then
            Return False
        End If

        ' Only the position value is compared. Other legend children, such as overlay or text
        ' formatting, are never read, so legends that differ only in those still match.
        If answerLegend.LegendPosition IsNot Nothing _
            AndAlso Not IsSameVal_OpenXmlSimpleType(workLegend.LegendPosition.Val, answerLegend.LegendPosition.Val, Nothing) Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' グラフの系列とデータラベルの設定
    ''' </summary>
    Private Function IsSamePlotArea(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        ' PlotArea holds the chart-type groups. A chart without one, including the empty Chart
        ' created in VerifyInner, fails at once.
        Dim workPlotArea = workChart.PlotArea
        Dim answerPlotArea = answerChart.PlotArea

        'PlotArea設定(要素があるか)チェック
        If (workPlotArea Is Nothing OrElse answerPlotArea Is Nothing) Then
            Return False
        End If

        'OfPieChart(要素があるか)チェック
        Dim workOfPieChart = workPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.OfPieChart).FirstOrDefault
        ' Only the first OfPieChart in each plot area is read. Any further pie-of-pie group in the
        ' same plot area plays no part in the result.
        Dim answerOfPieChart = answerPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.OfPieChart).FirstOrDefault

        If (workOfPieChart Is Nothing OrElse answerOfPieChart Is Nothing) Then
            Return False
        End If

        ' 対象のOfPieChartの取得
        Dim workPieChart = workOfPieChart
        Dim answerPieChart = answerOfPieChart

        ' データラベルの取得
        Dim workDataLabels = workPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataLabels).FirstOrDefault
        ' These are the labels set on the chart group. Labels set on a series inside
        ' PieChartSeries are not compared anywhere in this class.
        Dim answerDataLabels = answerPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataLabels).FirstOrDefault

        'GapWidth
        Dim workGapWidth = workPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.GapWidth).FirstOrDefault
        Dim answerGapWidth = answerPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.GapWidth).FirstOrDefault

        'SecondPieSize
        Dim workSecondPieSize = workPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.SecondPieSize).FirstOrDefault
        Dim answerSecondPieSize = answerPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.SecondPieSize).FirstOrDefault

        '' 属性を比較する
        'VaryColors
        If Not IsSameVal_OpenXmlSimpleType(workPieChart.VaryColors.Val, answerPieChart.VaryColors.Val, Nothing) Then
            Return False
        End If

        'OfPieType
        If Not IsSameVal_OpenXmlSimpleType(workPieChart.OfPieType.Val, answerPieChart.OfPieType.Val, Nothing) Then
            ' OfPieType decides whether the secondary plot is drawn as a pie or as a bar. A
            ' bar-of-pie chart therefore fails here even when every other setting matches.
            ' VaryColors and OfPieType are both read through .Val directly, so both charts are
            ' expected to carry these children.
            Return False
        End If

        'SecondPieSize
        If Not workSecondPieSize.Val.Value = answerSecondPieSize.Val.Value Then
            ' SecondPieSize is the second plot's size as a percentage of the first, compared as a
            ' number. A work value of 75 against an answer value of 100 ends here with False.
            Return False
        End If

        'DataLabels
        If Not IsSameDataLabels(workDataLabels, answerDataLabels) Then
            Return False
        End If

        ' 値を比較する
        Dim workPieChartSeries = workPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries).FirstOrDefault
        ' Only the first series of each chart is compared, and any further series are not read.
        ' The three checks below take the values formula, then the data points, then the
        ' categories, each stopping at its first difference.
        Dim answerPieChartSeries = answerPieChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries).FirstOrDefault

        'Values
        If Not IsSameValues(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        'DataPoint
        If Not IsSameDataPoints(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        'CategoryAxisData
        If Not IsSameCategoryAxisData(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If


        Return True

    End Function

    ''' <summary>
    ''' DataLabels判定
    ''' </summary>
    Private Function IsSameDataLabels(
        work As DocumentFormat.OpenXml.Drawing.Charts.DataLabels,
        answer As DocumentFormat.OpenXml.Drawing.Charts.DataLabels) As Boolean

        ' 両方nothingなら正解
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If

        ' 一方のみが存在しないなら不正解
        If IsExistEither(work, answer) Then
            Return False
        End If

        'ShowLegendKey
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLegendKey),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLegendKey)) Then
            ' Each flag is taken from the first matching child and handed to IsSameBooleanTypeVal.
            ' A flag missing on one side arrives there as Nothing, and IsSameBooleanTypeVal
            ' decides how that case is judged.
            Return False
        End If

        'ShowValue
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowValue),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowValue)) Then
            Return False
        End If

        'ShowCategoryName
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowCategoryName),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowCategoryName)) Then
            Return False
        End If

        'ShowSeriesName
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowSeriesName),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowSeriesName)) Then
            Return False
        End If

        'ShowPercent
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowPercent),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowPercent)) Then
            Return False
        End If

        'ShowBubbleSize
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowBubbleSize),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowBubbleSize)) Then
            Return False
        End If

        'ShowLeaderLines
        If Not IsSameBooleanTypeVal(work.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLeaderLines),
                                  answer.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLeaderLines)) Then
            Return False
        End If

        ' This point is reached only when all seven label flags match.
        Return True

    End Function

    ''' <summary>
    ''' Values要素(値)の判定
    ''' </summary>
    Private Function IsSameValues(
                                work As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries,
                                answer As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries) As Boolean

        ' 値の取得
        Dim workValues = work.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault
        Dim answerValues = answer.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

        ' Only the formula text of the number reference is compared, not the cached numbers. The
        ' comparison is an exact string match, so $B$2:$B$6 and B2:B6 count as different even
        ' though they name the same cells.
        Dim workFormula = workValues.NumberReference.Formula.InnerText
        Dim answerFormula = answerValues.NumberReference.Formula.InnerText

        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' DataPoint要素の判定
    ''' </summary>
    Private Function IsSameDataPoints(
                                work As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries,
                                answer As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries) As Boolean

        ' Data points are paired by their position in the series, not by their index value.
        ' The counts must match first.
        Dim workDataPoints = work.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataPoint)
        Dim answerDataPoints = answer.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataPoint)

        If Not workDataPoints.Count = answerDataPoints.Count Then
            Return False
        End If

        ' Each pair is checked in one direction only. A property present on the answer point must
        ' also be present on the work point, but extra properties on the work point are allowed.
        For i As Integer = 0 To workDataPoints.Count - 1
            Dim workDataPoint As DocumentFormat.OpenXml.Drawing.Charts.DataPoint = workDataPoints.ElementAt(i)
            Dim answerDataPoint As DocumentFormat.OpenXml.Drawing.Charts.DataPoint = answerDataPoints.ElementAt(i)
            'Bubble3D判定
            If answerDataPoint.Bubble3D IsNot Nothing Then
                If workDataPoint.Bubble3D Is Nothing Then
                    Return False
                End If
                ' The Bubble3D value is compared only when the answer point has one.
                If Not IsSameVal_OpenXmlSimpleType(workDataPoint.Bubble3D.Val, answerDataPoint.Bubble3D.Val, Nothing) Then
                    Return False
                End If
            End If
            'ChartShapeProperties判定
            If answerDataPoint.ChartShapeProperties IsNot Nothing Then
                ' Shape properties are checked for presence only. The fill, line and colour inside
                ' them are not compared, so any recoloured slice passes when the answer slice is
                ' recoloured too.
                If workDataPoint.ChartShapeProperties Is Nothing Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' CategoryAxisData要素(軸ラベル)の判定
    ''' </summary>
    Private Function IsSameCategoryAxisData(work As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries, answer As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries) As Boolean

        ' The category range formula must match exactly. Then the cached point count must
        ' match, and then each cached label must match by position.
        Dim workCategoryAxisData = work.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
        Dim answerCategoryAxisData = answer.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault

        ' The categories are read only through StringReference, and its formula must match the
        ' answer's text exactly.
        Dim workStrRef = workCategoryAxisData.StringReference
        Dim answerStrRef = answerCategoryAxisData.StringReference


        Dim workFormula = workStrRef.Formula.InnerText
        Dim answerFormula = answerStrRef.Formula.InnerText
        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If


        'pointの数
        If Not workStrRef.StringCache.PointCount.Val.Value = answerStrRef.StringCache.PointCount.Val.Value Then
            ' PointCount is the count the cache declares. The actual StringPoint elements are
            ' counted again below, because the declared number and the elements present are
            ' separate values in the XML.
            Return False
        End If

        Dim workStringPoints = workStrRef.StringCache.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.StringPoint).ToList
        Dim answerStringPoints = answerStrRef.StringCache.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.StringPoint).ToList
        If Not workStringPoints.Count = answerStringPoints.Count Then
            Return False
        End If

        For i As Integer = 0 To workStringPoints.Count - 1
            Dim workStringPoint As DocumentFormat.OpenXml.Drawing.Charts.StringPoint = workStringPoints(i)
            Dim answerStringPoint As DocumentFormat.OpenXml.Drawing.Charts.StringPoint = answerStringPoints(i)
            'numericValue要素判定
            If Not workStringPoint.NumericValue.InnerText.Equals(answerStringPoint.NumericValue.InnerText) Then
                ' Labels are compared by the text of each cached point's value, in order. For
                ' labels X,Y against Y,X, the first pair already fails.
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Only the work anchors are checked for position. The answer anchors are used only for
    ''' their count.
    ''' </summary>
    Private Function IsSameTwoCellAnchor(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean


        Dim workTwoCellAnchors = WorkDocument.GetTwoCellAncor(workSheetIndex, False)
        Dim answerTwoCellAnchors = AnswerDocument.GetTwoCellAncor(answerSheetIndex, False)

        ' A drawing that differs only in its number of anchors fails here, before any position
        ' is read.
        If Not workTwoCellAnchors.Count.ToString.Equals(answerTwoCellAnchors.Count.ToString) Then
            Return False
        End If

        ' If no anchor passes the filter below, this empty anchor, not Nothing, is what
        ' IsSameCellAddress receives.
        Dim workTargetCellAnchor As New DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor

        ' Each anchor is read through its GraphicFrame, whose non-visual properties supply the
        ' name and the id used to find the target.
        For Each workCellAnchor In workTwoCellAnchors

            ' 子要素の GraphicFrame を取得
            Dim graphicFrame = workCellAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.GraphicFrame).FirstOrDefault()

            ' NonVisualDrawingProperties を取得
            Dim nonVisualDrawingProperties = graphicFrame.NonVisualGraphicFrameProperties.NonVisualDrawingProperties

            'グラフ名でチェック
            If Not nonVisualDrawingProperties.Name.Value.Equals(NontargetGraph) Then
                'グラフidでチェック
                If nonVisualDrawingProperties.Id.Value.Equals(NonTargetGraphId) Then
                    ' An anchor whose name differs from the excluded name but whose id equals the
                    ' excluded id ends the whole check with False. The constant is declared as 2UI
                    ' so that Equals compares it with the unsigned Id value. A plain Integer 2
                    ' boxed into Equals would never equal it.
                    Return False
                End If


                ' When several anchors qualify, the last one in document order is the one
                ' whose cells are checked.
                workTargetCellAnchor = workCellAnchor
            End If
        Next

        If workTargetCellAnchor Is Nothing Then
            Return False
        End If

        ' The target anchor is checked against rows 2 and 13 and columns G and M.
        If Not IsSameCellAddress(workTargetCellAnchor, 2, "G", 13, "M") Then
            ' This is reached when the target anchor's cells are not rows 2 to 13 and columns G to
            ' M, as IsSameCellAddress judges them.
            Return False
        End If

        ' 両方そろっていた
        Return True


    End Function

End Class
