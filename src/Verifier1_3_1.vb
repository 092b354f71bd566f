' Checks the target sheet for a merged A1:G1. Each of the seven cells A1 to G1 must also have the
' same cell style and alignment as the answer workbook, and the check stops at the first cell that
' differs.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_3_1
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "2月売上記録"
    Const TargetAddress As String = "A1:G1"
    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        'セルの結合
        Dim mergeCell = WorkDocument.GetMergeCell(sheetIndex, TargetAddress)
        If mergeCell Is Nothing Then
            Return False
        End If

        'セルの書式設定
        Dim fromColumnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim toColumnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")
        ' All seven cells are checked, not just A1, because each cell inside a merged range keeps
        ' its own format.
        For columnIndex As Integer = fromColumnIndex To toColumnIndex
            If Not IsSameCellStyle(sheetIndex, 1, columnIndex, answerSheetIndex) Then
                Return False
            End If

            Dim cellFormat As DocumentFormat.OpenXml.Spreadsheet.CellFormat = WorkDocument.GetCellFormat(sheetIndex, 1, columnIndex)
            Dim answerCellFormat As DocumentFormat.OpenXml.Spreadsheet.CellFormat = AnswerDocument.GetCellFormat(answerSheetIndex, 1, columnIndex)

            '-- Alignmentのチェック
            If Not IsSameAlignment(cellFormat.Alignment, answerCellFormat.Alignment) Then
                Return False
            End If

        Next

        Return True

    End Function
End Class
