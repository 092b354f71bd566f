' Checks that column F, rows 3 to 22, of one sheet in the work document holds the same formulas as
' the answer document, stopping at the first row that differs.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "成績最優秀者"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex < 0 Then Return False

        ' 成績のセルF3～F22に「=D3/E3」～「=D22/E22」の数式が入力されていることを確認
        For row As Integer = 3 To 22
            If Not IsSameFormulaA1(workIndex, row, "F", answerIndex) Then Return False
        Next

        Return True
    End Function
End Class
