' Checks the order of two named sheets and cell A1 on each. VerifyInner requires the total sheet
' count to equal the answer's. VerifyRealInner instead allows one extra named sheet and caps the
' total count. In both methods, each listed sheet must sit at the same index in both workbooks and
' pass IsSameString at row 1, column A.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_1_1
	Inherits AbstractSpreadsheetVerifier

	''' <summary>
	''' This sheet may be included only by VerifyRealInner.
	''' </summary>
	Private Const TargetSheetNameForReal As String = "2017年秋大会エントリー"

	Private ReadOnly Property WorkSheetNameList As List(Of String)
		Get
			If _workSheetNameList Is Nothing Then
				_workSheetNameList = New List(Of String)
				_workSheetNameList.Add("優勝集計")
				_workSheetNameList.Add("優勝記録")
			End If
			Return _workSheetNameList
		End Get
	End Property
	Private Shared _workSheetNameList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean

		If WorkDocument.GetSheets().Count <> AnswerDocument.GetSheets().Count Then Return False

		For Each sheetName As String In WorkSheetNameList
			Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
			Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(sheetName)
			If workSheetIndex <> answerSheetIndex Then Return False

			' Both sheets must keep their answer positions, so sheet order is checked as well as
			' the A1 text.
			If IsSameString(sheetName, 1, SpreadsheetDocument.GetColumnNumberFromLetter("A")) = False Then Return False
		Next

		Return True
	End Function

	Protected Overrides Function VerifyRealInner() As Boolean
		' A copy is made so that the Add below never grows the shared list.
		Dim targetSheetNameList As New List(Of String)(WorkSheetNameList)

		Dim realSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetNameForReal)
		' With the extra sheet present, four or more sheets fail. For example, the two listed
		' sheets plus the extra one make 3 and continue, while any further sheet makes 4 and
		' fails. Without the extra sheet, more than 2 sheets fail.
		If realSheetIndex >= 0 Then
			If WorkDocument.GetSheets().Count >= 4 Then Return False
			targetSheetNameList.Add(TargetSheetNameForReal)
		Else
			If WorkDocument.GetSheets().Count > 2 Then Return False
		End If

		For Each sheetName As String In targetSheetNameList
			Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
			Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(sheetName)
			If workSheetIndex <> answerSheetIndex Then Return False

			If IsSameString(sheetName, 1, SpreadsheetDocument.GetColumnNumberFromLetter("A")) = False Then Return False
		Next

		Return True
	End Function

End Class
