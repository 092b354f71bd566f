' Compares the workbook themes of the two documents. VerifyInner requires the theme's colour
' scheme names to match. VerifyInnerMistake compares the name of the theme itself instead of its
' colour scheme.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Office2013.Drawing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_1
	Inherits AbstractSpreadsheetVerifier

	Protected Overrides Function VerifyInner() As Boolean
		Dim workColorScheme = WorkDocument.GetWorkBookTheme().ThemeElements.ColorScheme
		Dim answerColorScheme = AnswerDocument.GetWorkBookTheme().ThemeElements.ColorScheme

		If Not IsSameVal_OpenXmlSimpleType(workColorScheme.Name, answerColorScheme.Name) Then Return False

		Return True
	End Function

	Protected Overrides Function VerifyInnerMistake() As Boolean
		Dim workTheme = WorkDocument.GetWorkBookTheme()
		Dim answerTheme = AnswerDocument.GetWorkBookTheme()

		If Not IsSameVal_OpenXmlSimpleType(workTheme.Name, answerTheme.Name) Then Return False

		Return True
	End Function
End Class
