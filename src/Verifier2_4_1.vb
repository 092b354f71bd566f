' Checks that the first radar chart on the target sheet refers to the same data in the work and
' answer documents. Each document goes through the same lookup: sheet index, plot areas, the first
' plot area holding a radar chart, then that chart's series in document order. The series counts
' must match. Each pair of series at the same position must then have the same name, category and
' value reference formulas. A missing radar plot area or any mismatch gives False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Drawing.Charts

Public Class Verifier2_4_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "ランキング分析"
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workPlotAreas As List(Of PlotArea) = WorkDocument.GetPlotAreas(workSheetIndex)
        ' Plot areas with other chart types are skipped, so a sheet whose first chart is a bar
        ' chart and whose second is a radar chart still matches on the second.
        Dim workPlotArea As PlotArea = workPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        If workPlotArea Is Nothing Then
            Return False
        End If
        ' Elements looks only at direct children, while the filter above used Descendants.
        Dim workRadar As RadarChart = workPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim workSeries As New List(Of RadarChartSeries)(workRadar.Elements(Of RadarChartSeries))

        Dim answerPlotAreas As List(Of PlotArea) = AnswerDocument.GetPlotAreas(answerSheetIndex)
        Dim answerPlotArea As PlotArea = answerPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        If answerPlotArea Is Nothing Then
            Return False
        End If
        Dim answerRadar As RadarChart = answerPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim answerSeries As New List(Of RadarChartSeries)(answerRadar.Elements(Of RadarChartSeries))

        ' 系列の数を比較する
        If workSeries.Count <> answerSeries.Count Then
            Return False
        End If

        ' 系列の比較
        For i As Integer = 0 To workSeries.Count - 1
            Dim workSer As RadarChartSeries = workSeries(i)
            Dim answerSer As RadarChartSeries = answerSeries(i)
            ' 系列名の比較
            If workSer.SeriesText Is Nothing OrElse workSer.SeriesText.StringReference Is Nothing Then
                Return False
            End If
            ' The formula text is compared literally, so a reference like Sheet!$B$2 does not
            ' equal Sheet!B2 even though both point to the same cell.
            If workSer.SeriesText.StringReference.Formula.InnerText <> answerSer.SeriesText.StringReference.Formula.InnerText Then
                Return False
            End If
            ' カテゴリデータの比較
            If workSer.Elements(Of CategoryAxisData).FirstOrDefault().StringReference.Formula.InnerText <> answerSer.Elements(Of CategoryAxisData).FirstOrDefault().StringReference.Formula.InnerText Then
                Return False
            End If

            If workSer.Elements(Of Values).FirstOrDefault().NumberReference.Formula.InnerText <> answerSer.Elements(Of Values).FirstOrDefault().NumberReference.Formula.InnerText Then
                Return False
            End If

        Next

        Return True
    End Function
End Class
