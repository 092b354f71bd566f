' Grades the submitted workbook by whether the first bar chart on the target sheet has the same
' chart style id as the first bar chart on that sheet in the answer workbook. Each document looks
' up the sheet by name separately, so the two sheet indexes may differ.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_4_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "売上数集計"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workChartParts = WorkDocument.GetChartParts(workSheetIndex)

        If workChartParts Is Nothing Then
            ' グラフが無かったら不正解
            Return False
        End If

        ' Only charts whose chart space contains a bar chart element qualify. The first of them is
        ' graded, and any other charts on the sheet are ignored.
        Dim targetChart = workChartParts.FirstOrDefault(Function(c) c.ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChart).Count <> 0)

        Dim answerChartParts = AnswerDocument.GetChartParts(answerSheetIndex)

        Dim answerChart = answerChartParts.FirstOrDefault(Function(c) c.ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChart).Count <> 0)

        Dim workChartStyleId = WorkDocument.GetChartStyleId(targetChart)
        Dim answerChartStyleId = AnswerDocument.GetChartStyleId(answerChart)

        If Not answerChartStyleId.Equals(workChartStyleId) Then
            ' グラフスタイルが正解ファイルの値と異なれば不正解
            Return False
        End If

        Return True

    End Function

End Class
