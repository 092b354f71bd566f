' Passes only when the target sheet exists in the work workbook and its zoom scale matches the
' same sheet's zoom in the answer workbook, as judged by IsSameSheetZoomScale.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_5
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "女性向け物件"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        If Not IsSameSheetZoomScale(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function
End Class
