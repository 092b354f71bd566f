' Passes only when C1:F1 is merged on the work sheet and that merged cell's hyperlink matches the
' one at the same address in the answer workbook.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "アンケート結果（10月1日）"
    Private Const TargetUrl As String = "http://travel.example/1001"
    Private Const TargetMergeCell As String = "C1:F1"

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        ' Nothing means no merged range at C1:F1 was found on the work sheet.
        If WorkDocument.GetMergeCell(sheetIndex, TargetMergeCell) Is Nothing Then
            Return False
        End If

        ' The link is judged against the answer workbook's merged cell, not against a fixed
        ' address.
        If Not IsSameMergeCellHyperLink(sheetIndex, TargetMergeCell, answerSheetIndex) Then
            Return False
        End If


        Return True

    End Function
End Class
