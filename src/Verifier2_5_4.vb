' Checks the print area and the page margins of the target sheet against the answer workbook.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_4
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "請求書"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' The sheet must sit at the same position in both workbooks, so one index can stand for
		' both in the margin check below.
		If workSheetIndex <> answerSheetIndex Then Return False

		If Not IsSamePrintArea(workSheetIndex, answerSheetIndex) Then Return False

		' Only the work index is passed here, and the equality check above makes it valid for the
		' answer sheet too.
		If Not IsSamePageMargins(workSheetIndex, SheetIndexType.FullIndex) Then Return False

		Return True
	End Function
End Class
