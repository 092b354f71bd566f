' Checks a clustered column chart built from the ranked data. The work chart must contain a bar
' chart, and its first category and value formulas must equal the answer's or one of the accepted
' ranges. VerifyInner reads both charts from the data sheet, while VerifyRealInner looks for the
' work chart on the chart sheet first and falls back to the data sheet. Both end in
' IsSameGraphFormula, which compares categories before values and stops at the first mismatch.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 2-2 集合縦棒グラフを作成する
''' </summary>
Public Class Verifier3_4_2
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "成績上位者"
    Const GraphSheetName As String = "上位5位グラフ"

    ''' <summary>
    ''' Accepted category formulas when the work chart differs from the answer: B4:B22, B8:B22, or
    ''' the union of B4:B19 and B22 written in parentheses. Each is a full string matched exactly.
    ''' </summary>
    Private Shared _expectedCatFormulaList As List(Of String)
    Private ReadOnly Property ExpectedCatFormulaList As List(Of String)
        Get
            If _expectedCatFormulaList Is Nothing Then
                _expectedCatFormulaList = New List(Of String)
                _expectedCatFormulaList.Add("成績上位者!$B$4:$B$22")
                _expectedCatFormulaList.Add("成績上位者!$B$8:$B$22")
                _expectedCatFormulaList.Add("(成績上位者!$B$4:$B$19,成績上位者!$B$22)")
            End If
            Return _expectedCatFormulaList
        End Get
    End Property

    ''' <summary>
    ''' Value formulas that mirror the category list in column D, so the same three range shapes are
    ''' accepted for the data.
    ''' </summary>
    Private Shared _expectedValFormulaList As List(Of String)
    Private ReadOnly Property ExpectedValFormulaList As List(Of String)
        Get
            If _expectedValFormulaList Is Nothing Then
                _expectedValFormulaList = New List(Of String)
                _expectedValFormulaList.Add("成績上位者!$D$4:$D$22")
                _expectedValFormulaList.Add("成績上位者!$D$8:$D$22")
                _expectedValFormulaList.Add("(成績上位者!$D$4:$D$19,成績上位者!$D$22)")
            End If
            Return _expectedValFormulaList
        End Get
    End Property

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '' グラフを取得
        Dim chartWork As Chart = WorkDocument.GetCharts(targetIndexWork).FirstOrDefault
        Dim chartAnswer As Chart = AnswerDocument.GetCharts(targetIndexAnswer).FirstOrDefault
        If chartWork Is Nothing Then
            Return False
        End If

        '' Bar Chartかを判定
        If chartWork.Descendants(Of BarChart).FirstOrDefault Is Nothing Then
            Return False
        End If

        '' グラフの数式（カテゴリとデータソース）を判定
        If Not IsSameGraphFormula(chartWork, chartAnswer) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 正解データなしの検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        ' A result of -1 from both lookups fails; the answer chart is always taken from the chart
        ' sheet.
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(GraphSheetName)
        If targetIndexWork = -1 Then
            targetIndexWork = WorkDocument.GetSheetIndex(TargetSheetName)
            If targetIndexWork = -1 Then
                Return False
            End If
        End If
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(GraphSheetName)

        '' グラフを取得
        Dim chartWork As Chart = WorkDocument.GetCharts(targetIndexWork).FirstOrDefault
        Dim chartAnswer As Chart = AnswerDocument.GetCharts(targetIndexAnswer).FirstOrDefault
        If chartWork Is Nothing Then
            Return False
        End If

        '' Bar Chartかを判定
        If chartWork.Descendants(Of BarChart).FirstOrDefault Is Nothing Then
            Return False
        End If

        '' グラフの数式（カテゴリとデータソース）を判定
        If Not IsSameGraphFormula(chartWork, chartAnswer) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' グラフのカテゴリとデータソースの数式の検査
    ''' </summary>
    ''' <param name="workChart"></param>
    ''' <param name="answerChart"></param>
    ''' <returns></returns>
    Private Function IsSameGraphFormula(workChart As Chart, answerChart As Chart) As Boolean
        '' カテゴリが同じであることを確認（同じかリストのいずれかに該当する）
        Dim categoryAxisWork As CategoryAxisData = workChart.Descendants(Of CategoryAxisData).FirstOrDefault
        Dim categoryAxisAnswer As CategoryAxisData = answerChart.Descendants(Of CategoryAxisData).FirstOrDefault
        ' A missing CategoryAxisData, or a category that uses no StringReference, yields Nothing
        ' and fails; the answer side is read without null checks.
        Dim catFormulaWork As String = categoryAxisWork?.StringReference?.Formula.Text
        Dim catFormulaAnswer As String = categoryAxisAnswer.StringReference.Formula.Text
        If catFormulaWork Is Nothing Then
            Return False
        End If
        ' An exact match with the answer passes. Otherwise Contains compares whole strings, so
        ' $B$4:$B$22 without the sheet prefix is rejected.
        If catFormulaWork.Equals(catFormulaAnswer) Then
        Else
            If Not ExpectedCatFormulaList.Contains(catFormulaWork) Then
                Return False
            End If
        End If

        '' データソースが同じであることを確認（同じかリストのいずれかに該当する）
        Dim valueWork As Values = workChart.Descendants(Of Values).FirstOrDefault
        Dim valueAnswer As Values = answerChart.Descendants(Of Values).FirstOrDefault
        ' Values must use a NumberReference; a missing one yields Nothing and fails, as for
        ' categories.
        Dim valFormulaWork As String = valueWork?.NumberReference?.Formula.Text
        Dim valFormulaAnswer As String = valueAnswer.NumberReference.Formula.Text
        If valFormulaWork Is Nothing Then
            Return False
        End If
        If valFormulaWork.Equals(valFormulaAnswer) Then
        Else
            If Not ExpectedValFormulaList.Contains(valFormulaWork) Then
                Return False
            End If
        End If

        Return True
    End Function
End Class
