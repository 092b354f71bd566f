' Checks that row 10, columns B through G, of the target sheet holds AVERAGEIF or AVERAGEIFS
' formulas whose criterion refers to row 9 of the same column. The accepted formulas are stored as
' templates with a {0} placeholder. For each column the templates are filled with that column's
' letter and passed, with row 10 and the column number, to the base class comparison. A separate
' mistake check compares column H of row 10 with the answer document and supplies no accepted
' list.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "物件分析"

    Private Shared _expectedFormulaList As List(Of String)

    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                ' Four forms are accepted: either function, with the criterion row written
                ' relative or absolute. For example, for column C the first template yields a
                ' criterion of C9 and the second yields C$9.
                _expectedFormulaList.Add("AVERAGEIF(間取り,{0}9,価格_万円)")
                _expectedFormulaList.Add("AVERAGEIF(間取り,{0}$9,価格_万円)")
                _expectedFormulaList.Add("AVERAGEIFS(価格_万円,間取り,{0}9)")
                _expectedFormulaList.Add("AVERAGEIFS(価格_万円,間取り,{0}$9)")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        For i As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B") To SpreadsheetDocument.GetColumnNumberFromLetter("G")

            ' A fresh list for each column leaves the shared templates untouched, so each later
            ' column can still fill the placeholder.
            Dim expectedFormulaListTemp = New List(Of String)

            For Each item As String In ExpectedFormulaList
                expectedFormulaListTemp.Add(String.Format(item, SpreadsheetDocument.GetColumnLetterFromNumber(i)))
            Next

            If Not IsSameFormulaA1(workSheetIndex, 10, i, answerSheetIndex,
                                 expectedFormulaListTemp) Then
                ' The first column that does not match ends the check without looking at the
                ' remaining columns.
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If Not IsSameFormulaA1(workSheetIndex, 10, SpreadsheetDocument.GetColumnNumberFromLetter("H"), answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function
End Class
