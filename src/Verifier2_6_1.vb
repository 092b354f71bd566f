' Compares the cell style of row 3, columns A through G inclusive, on the target sheet with the
' answer workbook.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "緑町注文数"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' A missing sheet on either side, returned as -1, fails before any cell is read.
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		Dim start As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
		Dim [end] As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")

		' The loop stops at the first column whose style differs.
		For col As Integer = start To [end]
			If Not IsSameCellStyle(workSheetIndex, 3, col, answerSheetIndex) Then Return False
		Next

		Return True
	End Function
End Class
