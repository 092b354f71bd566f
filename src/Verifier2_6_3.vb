' Checks column F, rows 8 to 31, of the target sheet for a COUNTIF that counts zeros across
' columns B to F of the same row on another sheet. It then checks F32 through the overload that
' takes no list of accepted spellings.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "注文数分析"

	''' <summary>
	''' There is a single template, and {0} appears twice in it so that both ends of the range
	''' receive the same row number.
	''' </summary>
	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("COUNTIF(緑町注文数!B{0}:F{0},0)")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property
	Private Shared _expectedFormulaBaseList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		For row As Integer = 8 To 31
			Dim expectedFormulaList As New List(Of String)

			For Each expectedFormulaBase As String In ExpectedFormulaBaseList
				' For example, row 8 expands to COUNTIF(緑町注文数!B8:F8,0).
				expectedFormulaList.Add(String.Format(expectedFormulaBase, row))
			Next

			' The first row that does not match ends the check with False.
			If Not IsSameFormulaA1(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, expectedFormulaList) Then Return False

			expectedFormulaList.Clear()
		Next

		' Cell F32 is compared without any list of accepted spellings.
		If Not IsSameFormulaA1(workSheetIndex, 32, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex) Then Return False

		Return True
	End Function
End Class
