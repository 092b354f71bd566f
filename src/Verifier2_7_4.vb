' Compares whether columns C, D and E are visible on the target sheet in the work and answer
' workbooks.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_4
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "優勝記録"

	''' <summary>
	''' Built on first use and shared by all instances. It holds the column letters to compare, in
	''' order.
	''' </summary>
	Private Shared ReadOnly Property checkColumnList As List(Of String)
		Get
			If _checkColumnList Is Nothing Then
				_checkColumnList = New List(Of String)
				_checkColumnList.Add("C")
				_checkColumnList.Add("D")
				_checkColumnList.Add("E")
			End If
			Return _checkColumnList
		End Get
	End Property
	Private Shared _checkColumnList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex < 0 Then Return False

		For Each col In checkColumnList
			' The two visibility results are compared with each other, so a column hidden in both
			' workbooks passes, and a column hidden in only one fails.
			If WorkDocument.IsVisibleColumn(workSheetIndex, col) <> AnswerDocument.IsVisibleColumn(answerSheetIndex, col) Then Return False
		Next

		Return True
	End Function
End Class
