' Compares the colours of the series in the first radar chart on the target sheet between the work
' and answer documents. Both entry points build the series lists the same way. Each index-matched
' pair is passed to isSameSerColor, which checks the series line colour, the marker fill and the
' marker border in that order and stops at the first difference. Only the SchemeColor value of
' each solid fill is compared, so colours are judged by theme colour slot. VerifyInner also
' requires equal series counts, while VerifyRealInner compares only as many series as the shorter
' list holds.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing

Public Class Verifier2_4_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "ランキング分析"
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workPlotAreas As List(Of PlotArea) = WorkDocument.GetPlotAreas(workSheetIndex)
        Dim workPlotArea As PlotArea = workPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        If workPlotArea Is Nothing Then
            Return False
        End If
        Dim workRadar As RadarChart = workPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim workSeries As New List(Of RadarChartSeries)(workRadar.Elements(Of RadarChartSeries))

        Dim answerPlotAreas As List(Of PlotArea) = AnswerDocument.GetPlotAreas(answerSheetIndex)
        Dim answerPlotArea As PlotArea = answerPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        Dim answerRadar As RadarChart = answerPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim answerSeries As New List(Of RadarChartSeries)(answerRadar.Elements(Of RadarChartSeries))

        ' 系列の数を比較する
        If workSeries.Count <> answerSeries.Count Then
            Return False
        End If
        ' 色の比較
        For i As Integer = 0 To workSeries.Count - 1
            If isSameSerColor(workSeries(i), answerSeries(i)) = False Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' 2セットの色を比較する。
    ''' </summary>
    ''' <param name="workSer"></param>
    ''' <param name="answerSer"></param>
    ''' <returns></returns>
    Private Function isSameSerColor(ByVal workSer As RadarChartSeries, ByVal answerSer As RadarChartSeries) As Boolean
        ' 系列の線
        Dim workSerOutline As Outline = workSer.ChartShapeProperties.Elements(Of Outline).FirstOrDefault
        Dim answerSerOutline As Outline = answerSer.ChartShapeProperties.Elements(Of Outline).FirstOrDefault
        ' 線の色を比較する。
        Dim workSerColor As SolidFill = workSerOutline.Elements(Of SolidFill).FirstOrDefault
        Dim answerSerColor As SolidFill = answerSerOutline.Elements(Of SolidFill).FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(workSerColor.SchemeColor.Val, answerSerColor.SchemeColor.Val, Nothing) = False Then
            Return False
        End If
        ' マーカー比較
        ' マーカーの塗りつぶし色を比較する
        Dim workMarkerColor As SolidFill = workSer.Elements(Of Marker).FirstOrDefault().ChartShapeProperties.Elements(Of SolidFill).FirstOrDefault
        Dim answerMarkerColor As SolidFill = answerSer.Elements(Of Marker).FirstOrDefault().ChartShapeProperties.Elements(Of SolidFill).FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(workMarkerColor.SchemeColor.Val, answerMarkerColor.SchemeColor.Val, Nothing) = False Then
            Return False
        End If

        ' マーカーの枠線の色を比較する
        Dim workMarkerOutline As Outline = workSer.Elements(Of Marker).FirstOrDefault().ChartShapeProperties.Elements(Of Outline).FirstOrDefault
        Dim answerMarkerOutline As Outline = answerSer.Elements(Of Marker).FirstOrDefault().ChartShapeProperties.Elements(Of Outline).FirstOrDefault
        Dim workMarkerBorder As SolidFill = workMarkerOutline.Elements(Of SolidFill).FirstOrDefault
        Dim answerMarkerBorder As SolidFill = answerMarkerOutline.Elements(Of SolidFill).FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(workMarkerBorder.SchemeColor.Val, answerMarkerBorder.SchemeColor.Val, Nothing) = False Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Unlike VerifyInner, this method does not reject different series counts. It checks colours
    ''' only for the series both documents have.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workPlotAreas As List(Of PlotArea) = WorkDocument.GetPlotAreas(workSheetIndex)
        Dim workPlotArea As PlotArea = workPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        If workPlotArea Is Nothing Then
            Return False
        End If
        Dim workRadar As RadarChart = workPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim workSeries As New List(Of RadarChartSeries)(workRadar.Elements(Of RadarChartSeries))

        Dim answerPlotAreas As List(Of PlotArea) = AnswerDocument.GetPlotAreas(answerSheetIndex)
        Dim answerPlotArea As PlotArea = answerPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count <> 0)
        Dim answerRadar As RadarChart = answerPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim answerSeries As New List(Of RadarChartSeries)(answerRadar.Elements(Of RadarChartSeries))


        ' serNum is the last index shared by both lists. For example, 3 work series and 5 answer
        ' series give serNum 2, so indices 0 to 2 are compared. If either list is empty, serNum is
        ' -1, the loop does not run and the result is True.
        Dim serNum As Integer = 0
        If workSeries.Count > answerSeries.Count Then
            serNum = answerSeries.Count - 1
        Else
            serNum = workSeries.Count - 1
        End If

        ' 色の比較
        For i As Integer = 0 To serNum
            If isSameSerColor(workSeries(i), answerSeries(i)) = False Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
