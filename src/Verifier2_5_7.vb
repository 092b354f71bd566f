' Compares how many WorkbookView entries the work and answer workbooks define under BookViews.
' Only the count is compared, not the attributes of any view.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_7
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "商品一覧"

	''' <summary>
	''' Built on first use and shared by all instances. It holds the target sheet name followed by
	''' one other sheet name.
	''' </summary>
	Private Shared ReadOnly Property TargetSheetNameList As List(Of String)
		Get
			If _targetSheetNameList Is Nothing Then
				_targetSheetNameList = New List(Of String)
				_targetSheetNameList.Add(TargetSheetName)
				_targetSheetNameList.Add("請求書")
			End If
			Return _targetSheetNameList
		End Get
	End Property
	Private Shared _targetSheetNameList As List(Of String)

	Protected Overrides Function VerifyInner() As Boolean
		Dim workBookViews As BookViews = WorkDocument.Document.WorkbookPart.Workbook.BookViews
		Dim workBookViewList As List(Of WorkbookView) = workBookViews.Elements(Of WorkbookView).ToList

		Dim answerBookViews As BookViews = AnswerDocument.Document.WorkbookPart.Workbook.BookViews
		Dim answerBookViewList As List(Of WorkbookView) = answerBookViews.Elements(Of WorkbookView).ToList

		' Each workbook window is stored as its own WorkbookView, so opening an extra window
		' changes this count.
		If workBookViewList.Count <> answerBookViewList.Count Then Return False

		Return True
	End Function
End Class
