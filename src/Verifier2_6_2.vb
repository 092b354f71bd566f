' Checks the IF formulas in column H, rows 4 to 27, of the target sheet against expanded
' templates. It then checks H28 through the overload that takes no list of accepted spellings.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "緑町注文数"

	''' <summary>
	''' Each entry is a template in which {0} stands for the row. The four entries differ in
	''' comparison direction and in operand order. Doubled quotes in the literals become single
	''' quotes in the formula.
	''' </summary>
	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("IF(G{0}<50,""注文数少"","""")")
				_expectedFormulaBaseList.Add("IF(G{0}>50,"""",""注文数少"")")
				_expectedFormulaBaseList.Add("IF(50<G{0},"""",""注文数少"")")
				_expectedFormulaBaseList.Add("IF(50>G{0},""注文数少"","""")")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property
	Private Shared _expectedFormulaBaseList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		For row As Integer = 4 To 27
			Dim expectedFormulaList As New List(Of String)

			For Each expectedFormulaBase As String In ExpectedFormulaBaseList
				' The templates are expanded once per row; for example, row 4 turns every G{0}
				' into G4.
				expectedFormulaList.Add(String.Format(expectedFormulaBase, row))
			Next

			' The first row whose formula matches none of the expanded spellings ends the check
			' with False.
			If Not IsSameFormulaA1(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter("H"), answerSheetIndex, expectedFormulaList) Then Return False

			expectedFormulaList.Clear()
		Next

		' Row 28 is checked with no list of accepted spellings.
		If Not IsSameFormulaA1(workSheetIndex, 28, SpreadsheetDocument.GetColumnNumberFromLetter("H"), answerSheetIndex) Then Return False

		Return True
	End Function
End Class
