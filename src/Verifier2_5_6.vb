' Finds the table whose range is exactly A4:I45 on the target sheet in each workbook, then
' compares the AutoFilter settings of those two tables.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_6
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "商品一覧"
	Private Const TargetAddress As String = "A4:I45"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the work index is validated, so a missing work sheet fails before any tables are
		' read.
		If workSheetIndex < 0 Then Return False

		Dim workTableList = WorkDocument.GetTables(workSheetIndex)
		' The reference must equal TargetAddress exactly. A table covering any other range yields
		' Nothing, and that Nothing is passed on to IsSameTableAutoFilter.
		Dim workTable = workTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

		Dim answerTableList = AnswerDocument.GetTables(answerSheetIndex)
		Dim answerTable = answerTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))


		If Not IsSameTableAutoFilter(workTable, answerTable) Then Return False

		Return True
	End Function
End Class
