' Checks the formula in cell F16 of the target sheet against a fixed set of accepted spellings.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "請求書"

	''' <summary>
	''' Built on first use and then shared by all instances. The four entries cover both operand
	''' orders of the sum and of the product, such as "(F15+F14)*E16" and "E16*(F14+F15)". Each is
	''' written without a leading equals sign.
	''' </summary>
	Private Shared ReadOnly Property CheckFormulaList As List(Of String)
		Get
			If _checkFormulaList Is Nothing Then
				_checkFormulaList = New List(Of String)
				_checkFormulaList.Add("(F14+F15)*E16")
				_checkFormulaList.Add("(F15+F14)*E16")
				_checkFormulaList.Add("E16*(F14+F15)")
				_checkFormulaList.Add("E16*(F15+F14)")
			End If
			Return _checkFormulaList
		End Get
	End Property
	Private Shared _checkFormulaList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

		' Row 16 together with the column number of "F" addresses cell F16.
		If Not IsSameFormulaA1(workSheetIndex, 16, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, CheckFormulaList) Then Return False

		Return True
	End Function
End Class
