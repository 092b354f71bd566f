' Compares rows 1 and 9 of the target sheet, in columns E through H, with the answer. Each cell
' must hold the same value and have the same formatting. VerifyInnerMistake checks F2 and F10, the
' cells just below F1 and F9, in the same two ways. Formatting goes through the private
' IsSameCellFormat, which chains several attribute comparisons and a full style comparison and
' stops at the first mismatch.
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-7-1の検証
''' </summary>
Public Class Verifier5_7_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "営業成績"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' situation1
        For col As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E") To SpreadsheetDocument.GetColumnNumberFromLetter("H")
            ' IsSameString takes the sheet name, while IsSameCellFormat takes the indices resolved
            ' above.
            If IsSameString(TargetSheetName, 1, col) = False _
                Then Return False
            If IsSameCellFormat(sheetIndex, answerSheetIndex, 1, col) = False _
                Then Return False

            If IsSameString(TargetSheetName, 9, col) = False _
                Then Return False
            If IsSameCellFormat(sheetIndex, answerSheetIndex, 9, col) = False _
                Then Return False
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If IsSameString(TargetSheetName, 2, SpreadsheetDocument.GetColumnNumberFromLetter("F")) = False _
            Then Return False

        If IsSameCellFormat(sheetIndex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("F")) = False _
            Then Return False

        If IsSameString(TargetSheetName, 10, SpreadsheetDocument.GetColumnNumberFromLetter("F")) = False _
            Then Return False

        If IsSameCellFormat(sheetIndex, answerSheetIndex, 10, SpreadsheetDocument.GetColumnNumberFromLetter("F")) = False _
            Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Compares the formatting of one cell at the same row and column in both sheets. Alignment,
    ''' fill, style, font size and font color are compared by separate helpers in that order, and
    ''' then the two CellStyle objects are compared in full. It returns True only when all six
    ''' comparisons pass.
    ''' </summary>
    Private Function IsSameCellFormat(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Boolean
        ' Both styles are fetched up front but are used only by the final full comparison.
        Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

        If IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False

        If IsSameCellStyleFull(workCellStyle, answerCellStyle) = False Then Return False

        Return True
    End Function
End Class
