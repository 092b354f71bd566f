Option Strict On
Option Explicit On

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Compares the A1-notation formulas in H7:H64 with the answer sheet.
''' </summary>
Public Class Verifier1_2_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' The sheet is looked up by this name in both the work and answer workbooks, so a renamed
    ''' sheet in either fails the check.
    ''' </summary>
    Const TargetSheetName As String = "クーポンコード発行用"
    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'アンケート結果参照式
        If sheetIndex < 0 Then Return False
        ' The letter is turned into a column number because IsSameFormulaA1 takes numeric row and
        ' column indexes.
        Dim targetColumnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("H")
        ' This also rejects a missing answer sheet, so both indexes are valid before any cell is
        ' compared.
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False
        ' 58 rows, from 7 to 64. The first mismatch fails the check.
        For vRow As Integer = 7 To 64
            ' Each row compares the same cell on both sheets: row 7 compares H7 with H7.
            If Not IsSameFormulaA1(sheetIndex, vRow, targetColumnIndex, answerSheetIndex) Then
                Return False
            End If
        Next

        ' This is reached only when all 58 cells match.
        Return True

    End Function
End Class
