' Checks that cell C4 on the target sheet holds the single accepted AVERAGE formula, whose
' argument is a name rather than a cell address.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_4
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "注文数分析"

	''' <summary>
	''' The template has no {0} placeholder and is passed without formatting, so exactly one
	''' spelling is accepted.
	''' </summary>
	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("AVERAGE(緑町3月注文数)")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property
	Private Shared _expectedFormulaBaseList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		' Row 4 together with the column number of "C" addresses cell C4.
		If Not IsSameFormulaA1(workSheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex, ExpectedFormulaBaseList) Then Return False

		Return True
	End Function
End Class
