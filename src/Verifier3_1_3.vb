Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_1_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "優勝集計"

	''' <summary>
	''' Passes only when the cell's hyperlink agrees with the same-named sheet in the answer
	''' document.
	''' </summary>
	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' A negative index means the work sheet was not found, which fails verification.
		If workSheetIndex < 0 Then Return False

		' Converts the column letter to a column number for the cell call.
		Dim col As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
		' Only A12 is checked, and its hyperlink must match the answer's.
		If Not IsSameCellHyperLink(workSheetIndex, 12, col, answerSheetIndex) Then Return False

		Return True
	End Function
End Class
