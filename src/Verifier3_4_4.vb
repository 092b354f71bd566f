' Checks that the chart was moved off the data sheet onto its own sheet. The data sheet must hold
' no plot area, a chart sheet must exist with the answer's name, and the chart on the named chart
' sheet must be a bar chart whose title text matches the answer's.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 2-4 間接指定も可能 グラフを別シートに移動する
''' </summary>
Public Class Verifier3_4_4
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const WorkSheetName As String = "成績上位者"
    Const GraphSheetName As String = "上位5位グラフ"

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(WorkSheetName)
        If targetIndexWork < 0 Then
            Return False
        End If

        '' 元のシートにあるグラフがないこと
        If WorkDocument.GetPlotAreas(targetIndexWork) IsNot Nothing AndAlso 0 < WorkDocument.GetPlotAreas(targetIndexWork).Count Then
            Return False
        End If

        '' グラフのシート
        Dim sheetGraphWork As Sheet = WorkDocument.GetGraphSheet
        Dim sheetGraphAnswer As Sheet = AnswerDocument.GetGraphSheet
        If sheetGraphWork Is Nothing Then
            Return False
        End If

        '' シート名の判定
        If Not IsSameVal_OpenXmlSimpleType(sheetGraphWork.Name, sheetGraphAnswer.Name, Nothing) Then
            Return False
        End If

        '' グラフを取得「上位5位グラフ」
        Dim graphIndexWork As Integer = WorkDocument.GetSheetIndex(GraphSheetName)
        Dim graphIndexAnswer As Integer = AnswerDocument.GetSheetIndex(GraphSheetName)
        Dim chartWork As Chart = WorkDocument.GetCharts(graphIndexWork).FirstOrDefault
        Dim chartAnswer As Chart = AnswerDocument.GetCharts(graphIndexAnswer).FirstOrDefault
        If chartWork Is Nothing Then
            Return False
        End If

        '' Bar Chartかを判定
        If chartWork.Descendants(Of BarChart).FirstOrDefault Is Nothing Then
            Return False
        End If

        '' グラフの設定項目が同じであることを確認
        If Not IsSameGraphTitle(chartWork, chartAnswer) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Both titles absent passes, and one absent fails. Otherwise InnerText joins all text runs, so
    ''' a title split into several runs matches one with the same combined text, compared
    ''' case-sensitively.
    ''' </summary>
    Private Function IsSameGraphTitle(workChart As Chart, answerChart As Chart) As Boolean
        Dim workTitle As Title = workChart.Title
        Dim answerTitle As Title = answerChart.Title
        '' どちらも設定しないことは認める
        If workTitle Is Nothing AndAlso answerTitle Is Nothing Then
        Else
            If workTitle Is Nothing OrElse answerTitle Is Nothing Then
                Return False
            End If
            '' 内容が同じであることを確認
            If Not workTitle.InnerText.Equals(answerTitle.InnerText) Then
                Return False
            End If
        End If

        Return True
    End Function
End Class
