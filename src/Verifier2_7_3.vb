' Checks column E, rows 7 to 33, of the target sheet for PROPER applied to column D of the same
' row. It then checks E34 through the overload that takes no list of accepted spellings.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "優勝記録"

	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				' There is one template, and {0} is replaced by the current row.
				_expectedFormulaBaseList.Add("PROPER(D{0})")
			End If

			Return _expectedFormulaBaseList
		End Get
	End Property
	Private Shared _expectedFormulaBaseList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		For row As Integer = 7 To 33

			Dim expectedFormulaList As New List(Of String)

			For Each expectedFormulaBase As String In ExpectedFormulaBaseList
				' For example, row 7 expands to PROPER(D7), so the formula must refer to its own
				' row.
				expectedFormulaList.Add(String.Format(expectedFormulaBase, row))
			Next

			' The first row that does not match ends the check with False.
			If Not IsSameFormulaA1(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter("E"), answerSheetIndex, expectedFormulaList) Then Return False

			expectedFormulaList.Clear()
		Next

		' Cell E34 is compared without any list of accepted spellings.
		If Not IsSameFormulaA1(workSheetIndex, 34, SpreadsheetDocument.GetColumnNumberFromLetter("E"), answerSheetIndex) Then Return False

		Return True
	End Function
End Class
