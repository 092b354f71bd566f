' Compares the strings from row 3, column E to row 33, column H on the target sheet with the
' answer workbook, using full sheet indexes.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_1_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "優勝記録"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the work sheet's presence is checked before the comparison runs.
		If workSheetIndex < 0 Then Return False

		If Not IsSameString(workSheetIndex, answerSheetIndex, 3, "E", 33, "H", SheetIndexType.FullIndex) Then Return False

		Return True
	End Function
End Class
