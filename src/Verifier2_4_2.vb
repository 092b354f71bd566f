' Checks that the radar chart on the target sheet has the same title in the work and answer
' documents. VerifyInner takes the first chart in each document containing a radar chart and
' passes the pair to IsSameGraphTitle. That method compares whether a title exists, then the
' number of title paragraphs, then the run text joined by GetGraphTitle.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Drawing.Charts

Public Class Verifier2_4_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "ランキング分析"
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workCharts As List(Of Chart) = WorkDocument.GetCharts(workSheetIndex)
        ' Descendants searches the whole chart tree, so it finds the radar chart nested inside the
        ' plot area.
        Dim workChart As Chart = workCharts.FirstOrDefault(Function(c) c.Descendants(Of RadarChart).Count <> 0)

        Dim answerCharts As List(Of Chart) = AnswerDocument.GetCharts(answerSheetIndex)
        Dim answerChart As Chart = answerCharts.FirstOrDefault(Function(c) c.Descendants(Of RadarChart).Count <> 0)
        If workChart Is Nothing Then
            Return False
        End If

        If IsSameGraphTitle(workChart, answerChart) = False Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' グラフタイトルを比較する
    ''' </summary>
    ''' <param name="workChart"></param>
    ''' <param name="answerChart"></param>
    ''' <returns></returns>
    Private Function IsSameGraphTitle(ByVal workChart As Chart, ByVal answerChart As Chart) As Boolean
        Dim workTitle As Title = workChart.Title
        Dim answerTitle As Title = answerChart.Title

        ' Two charts without titles count as a match, but a title on only one side is a mismatch.
        If workTitle Is Nothing AndAlso answerTitle Is Nothing Then
            Return True
        End If
        If workTitle Is Nothing OrElse answerTitle Is Nothing Then
            Return False
        End If

        Dim paragraph As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = workTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
        Dim answerParagraph As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answerTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

        ' Counting paragraphs first separates titles that join to the same text. For example, "A"
        ' and "B" on two lines and "AB" on one line both become "AB" in GetGraphTitle, but they
        ' have different paragraph counts.
        If paragraph.Count <> answerParagraph.Count Then
            Return False
        End If

        Dim workChartTitle As String = GetGraphTitle(workChart)
        Dim answerChartTitle As String = GetGraphTitle(answerChart)
        ' String.Equals here is ordinal and case-sensitive, so "Score" and "score" differ.
        If workChartTitle.Equals(answerChartTitle) = False Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' グラフタイトル取得
    ''' </summary>
    ''' <param name="chart"></param>
    ''' <returns></returns>
    Private Function GetGraphTitle(ByVal chart As Chart) As String
        ' A missing title, missing title text or text with no runs all give an empty string, so
        ' such titles compare equal to each other.
        If chart.Title Is Nothing Then
            Return String.Empty
        End If

        If chart.Title.ChartText Is Nothing Then
            Return String.Empty
        End If

        Dim chartTitleList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Run)
        chartTitleList = chart.Title.ChartText.Descendants(Of DocumentFormat.OpenXml.Drawing.Run)()

        If chartTitleList.Count <= 0 Then
            Return String.Empty
        End If

        Dim chartTitle As New System.Text.StringBuilder()
        ' Runs without a text element are skipped. The text of the other runs is appended in
        ' document order, with no separator between runs or paragraphs.
        For Each t As DocumentFormat.OpenXml.Drawing.Run In chartTitleList
            If t.Text Is Nothing Then
                Continue For
            End If
            chartTitle.Append(t.Text.InnerText)
        Next

        Return chartTitle.ToString()
    End Function
End Class
