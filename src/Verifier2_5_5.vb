' Checks that the target sheet carries a one-cell-anchored drawing and that its print-with-sheet
' setting matches the answer. Each missing layer on the work side returns False. These layers are
' the drawings part, the first OneCellAnchor and its ClientData. The answer side's drawings part,
' anchor and client data are read without those checks.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_5
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "請求書"

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

		Dim workPart = WorkDocument.GetWorkSheetPart(workSheetIndex).DrawingsPart

		' drawingPt が生成されている
		If workPart Is Nothing Then Return False


		' テキストボックスが生成されている
		Dim workTextBox As OneCellAnchor = workPart.WorksheetDrawing.Elements(Of OneCellAnchor).FirstOrDefault
		' Only the first OneCellAnchor is examined, and two-cell or absolute anchors are not
		' searched.
		If workTextBox Is Nothing Then Return False

		' Clientデータが生成されている
		Dim workClientData As ClientData = workTextBox.Elements(Of ClientData).FirstOrDefault
		If workClientData Is Nothing Then Return False

		Dim answerPart = AnswerDocument.GetWorkSheetPart(answerSheetIndex).DrawingsPart

		Dim answerTextBox As OneCellAnchor = answerPart.WorksheetDrawing.Elements(Of OneCellAnchor).FirstOrDefault
		Dim answerClientData As ClientData = answerTextBox.Elements(Of ClientData).FirstOrDefault

		' PrintWithSheet is an optional ClientData attribute and may be absent on either side, so
		' both values are handed to the helper as they are.
		If Not IsSameVal_OpenXmlSimpleType(workClientData.PrintWithSheet, answerClientData.PrintWithSheet) Then Return False

		Return True
	End Function
End Class
