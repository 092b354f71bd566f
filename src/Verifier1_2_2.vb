' Checks that the target sheet's freeze or split pane matches the answer workbook. The sheets must
' have the same number of sheet views, and only the first view's pane is then compared by state
' and vertical split. Missing views or panes on both sides count as a match.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_2_2
    Inherits AbstractSpreadsheetVerifier

    Private Const targetSheetName As String = "クーポンコード発行用"

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(targetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(targetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        If Not IsSameSheetViewPane(sheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameSheetViewPane(sheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        ' GetSheetIndex gives -1 for a missing sheet. VerifyInner already rejects a negative work
        ' index, so this mainly catches a missing answer sheet.
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        Dim workWorksheet As Worksheet = WorkDocument.GetWorkSheetPart(sheetIndex).Worksheet
        Dim answerWorkSheet As Worksheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet
        Dim workSheetViews As SheetViews = workWorksheet.SheetViews
        Dim answerSheetViews As SheetViews = answerWorkSheet.SheetViews

        ' Count() here counts the child elements of each SheetViews, so a different number of
        ' views fails before any pane is read.
        If workSheetViews.Count() <> answerSheetViews.Count() Then
            Return False
        End If

        Dim workSheetView As SheetView = workSheetViews.Elements(Of SheetView)().FirstOrDefault()
        Dim answerSheetView As SheetView = answerSheetViews.Elements(Of SheetView)().FirstOrDefault()

        ' Only the first view is compared. When neither side has one, the sheets are treated as
        ' the same.
        If workSheetView Is Nothing AndAlso answerSheetView Is Nothing Then
            Return True
        End If

        ' Catches a view present on one side only. The both-missing case has already returned
        ' True.
        If IsExistEither(Of SheetView)(workSheetView, answerSheetView) Then
            Return False
        End If

        Dim workPane As Pane = workSheetView.Pane
        Dim answerPane As Pane = answerSheetView.Pane

        ' No pane on either side means neither sheet is frozen or split, which is a match.
        If workPane Is Nothing AndAlso answerPane Is Nothing Then
            Return True
        End If

        If IsExistEither(Of Pane)(workPane, answerPane) Then
            Return False
        End If

        ' Only State and VerticalSplit are compared. For example, two sheets frozen below row 3
        ' both have VerticalSplit 3 and pass, even if their frozen columns differ.
        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.EnumValue(Of PaneStateValues))(workPane.State, answerPane.State) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.DoubleValue)(workPane.VerticalSplit, answerPane.VerticalSplit) Then
            Return False
        End If

        Return True
    End Function
End Class
