' Compares the text of every cell in A3:F39 of the target sheet with the answer workbook, and
' fails on the first cell that differs.
Option Strict On
Option Explicit On

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_3
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "アンケート結果（10月1日）"
    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        ' Rows 3 to 39 by columns A to F gives 37 × 6 = 222 cells. The first mismatch ends the
        ' check.
        For row As Integer = 3 To 39
            ' Letters are turned into numbers because this IsSameString overload takes a column
            ' index.
            Dim colIndexFrom As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
            Dim colIndexTo As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("F")
            For colIndex As Integer = colIndexFrom To colIndexTo
                If Not IsSameString(sheetIndex, answerSheetIndex, row, colIndex) Then
                    Return False
                End If
            Next
        Next

        Return True

    End Function
End Class
