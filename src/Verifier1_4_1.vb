' Checks the title of the first bar chart on the target sheet against the first bar chart on the
' same sheet of the answer workbook. VerifyInner picks each chart as the first one containing a
' BarChart element. IsSameGraphTitle then compares title presence, the number of drawing
' paragraphs in the title, and the title text assembled by GetGraphTitle.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports ClosedXML.Excel
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_4_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>工作表名称</summary>
    Private Const TargetSheetName As String = "売上数集計"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workIdx < 0 Then
            Return False
        End If

        Dim work1_4_1_ChartList = WorkDocument.GetCharts(workIdx)
        ' Any chart with a BarChart anywhere beneath it qualifies, and the first in the order
        ' GetCharts returns is used.
        Dim workChart = work1_4_1_ChartList.FirstOrDefault(Function(c) c.Descendants(Of BarChart)().Count() <> 0)

        Dim answer1_4_1_ChartList = AnswerDocument.GetCharts(answerIdx)
        Dim answerChart = answer1_4_1_ChartList.FirstOrDefault(Function(c) c.Descendants(Of BarChart)().Count() <> 0)

        If workChart Is Nothing Then
            Return False
        End If

        ' 图表标题
        If Not IsSameGraphTitle(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 判断Graph Title是否相同
    ''' </summary>
    Private Function IsSameGraphTitle(workChart As Chart, answerChart As Chart) As Boolean
        Dim workChartTitle As Title = workChart.Title
        Dim answerChartTitle As Title = answerChart.Title
        ' Both charts without a title count as equal. A title on only one of them fails at the
        ' next check.
        If workChartTitle Is Nothing AndAlso answerChartTitle Is Nothing Then
            Return True
        End If

        If workChartTitle Is Nothing OrElse answerChartTitle Is Nothing Then
            Return False
        End If

        Dim workParagraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = workChartTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
        Dim answerParagraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answerChartTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
        ' The paragraph count is compared because GetGraphTitle joins runs with no separator. Runs
        ' "A" and "B" in two paragraphs and "AB" in one both give "AB", but the counts 2 and 1
        ' tell them apart.
        If workParagraphList.Count() <> answerParagraphList.Count() Then
            Return False
        End If

        Dim workChartGraphTitle As String = GetGraphTitle(workChart)
        Dim answerChartGraphTitle As String = GetGraphTitle(answerChart)
        ' String.Equals here is ordinal and case-sensitive, so any difference in characters or
        ' spacing fails.
        If Not workChartGraphTitle.Equals(answerChartGraphTitle) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 获取Graph Title
    ''' </summary>
    Private Function GetGraphTitle(chart As Chart) As String
        ' The result is an empty string when there is no title, no rich text, or no runs. Two
        ' titles lacking runs therefore compare equal on text.
        If chart.Title Is Nothing Then
            Return [String].Empty
        End If

        If chart.Title.ChartText Is Nothing Then
            Return [String].Empty
        End If

        ' Only drawing run text is collected, in document order, across all paragraphs of the
        ' title.
        Dim runList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Run) = chart.Title.ChartText.Descendants(Of DocumentFormat.OpenXml.Drawing.Run)()
        If runList.Count() <= 0 Then
            Return [String].Empty
        End If

        Dim sb As New System.Text.StringBuilder()
        For Each run As DocumentFormat.OpenXml.Drawing.Run In runList
            ' A run without a text element adds nothing and does not stop the remaining runs from
            ' being read.
            If run.Text Is Nothing Then
                Continue For
            End If

            sb.Append(run.Text.InnerText)
        Next

        Return sb.ToString()
    End Function

End Class
