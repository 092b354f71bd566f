' Compares the first chart on the target sheet of the work workbook with the first chart on the
' same sheet of the answer workbook, through the first text box shape drawn over each chart. The
' work side is guarded one layer at a time, so a missing chart, drawing part or user shape returns
' False rather than throwing. The answer side is read without those guards. The shape name, the
' text-box flag and the full text must all match. The first run of the work text must also have no
' solid fill.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.ChartDrawing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Drawing = DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_4_4
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "ランキング分析"

	Protected Overrides Function VerifyInner() As Boolean
		' Each document resolves the sheet name on its own, so the two indexes can differ if the
		' sheets are ordered differently.
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

		Dim workChart As ChartPart = WorkDocument.GetChartParts(workSheetIndex).FirstOrDefault
		Dim answerChart As ChartPart = AnswerDocument.GetChartParts(answerSheetIndex).FirstOrDefault

		
		' すでにテキストボックスが存在する. 文字列をチェックする
		If workChart Is Nothing OrElse workChart.ChartDrawingPart Is Nothing Then Return False
		If workChart.ChartDrawingPart.UserShapes.Count = 0 Then Return False
		' User shapes can be present but hold only other anchor kinds, so this second count
		' catches that before FirstOrDefault could return Nothing.
		If workChart.ChartDrawingPart.UserShapes.Elements(Of RelativeAnchorSize).Count = 0 Then Return False
		Dim workDrawing As RelativeAnchorSize = workChart.ChartDrawingPart.UserShapes.Elements(Of RelativeAnchorSize)().FirstOrDefault
		Dim answerDrawing As RelativeAnchorSize = answerChart.ChartDrawingPart.UserShapes.Elements(Of RelativeAnchorSize).FirstOrDefault


		Dim workTextBox As Shape = workDrawing.Elements(Of Shape).FirstOrDefault
		Dim answerTextBox As Shape = answerDrawing.Elements(Of Shape).FirstOrDefault

		If Not IsSameVal_OpenXmlSimpleType(workTextBox.NonVisualShapeProperties.NonVisualDrawingProperties.Name, answerTextBox.NonVisualShapeProperties.NonVisualDrawingProperties.Name) Then
			Return False
		End If

		If Not IsSameVal_OpenXmlSimpleType(workTextBox.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox, answerTextBox.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox) Then
			Return False
		End If

		' Only the first run of the first paragraph feeds the colour test below.
		Dim workRun As Drawing.Run = workTextBox.TextBody.GetFirstChild(Of Drawing.Paragraph).GetFirstChild(Of Drawing.Run)
		Dim answerRun As Drawing.Run = answerTextBox.TextBody.GetFirstChild(Of Drawing.Paragraph).GetFirstChild(Of Drawing.Run)

		' InnerText joins the text of every paragraph and run, so a difference anywhere in the
		' body fails, while formatting differences do not.
		If workTextBox.TextBody.InnerText.Equals(answerTextBox.TextBody.InnerText) = False Then Return False
		Dim workColor As Drawing.SolidFill = workRun.RunProperties.GetFirstChild(Of Drawing.SolidFill)
		' Any SolidFill under the run properties fails the check, whatever colour it holds.
		If workColor IsNot Nothing Then Return False

		Return True
	End Function
End Class
