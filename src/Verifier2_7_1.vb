' Compares the strings from row 7, column B to row 34, column B on the target sheet with the
' answer workbook, using full sheet indexes.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "優勝記録"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the work sheet's presence is checked before the comparison runs.
		If workSheetIndex < 0 Then Return False

		If Not IsSameString(workSheetIndex, answerSheetIndex, 7, "B", 34, "B", SheetIndexType.FullIndex) Then Return False

		Return True
	End Function
End Class
