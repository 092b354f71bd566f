' Passes only when the first category axis on the target sheet has the same scaling orientation as
' the answer's, and the first value axis has the same axis position. A sheet without either axis
' fails.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_4_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "売上数集計"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workCategoryAxis = WorkDocument.GetCategoryAxises(workSheetIndex).FirstOrDefault
        Dim workValueAxis = WorkDocument.GetValueAxis(workSheetIndex).FirstOrDefault

        Dim answerCategoryAxis = AnswerDocument.GetCategoryAxises(answerSheetIndex).FirstOrDefault
        Dim answerValueAxis = AnswerDocument.GetValueAxis(answerSheetIndex).FirstOrDefault

        If workCategoryAxis Is Nothing OrElse workValueAxis Is Nothing Then
            Return False
        End If

        ' Orientation is the OpenXML scaling direction, minMax or maxMin, so this catches reversed
        ' category order.
        If Not workCategoryAxis.Scaling.Orientation.Val.Value = answerCategoryAxis.Scaling.Orientation.Val.Value Then
            Return False
        End If

        ' Axis position is left, right, top or bottom.
        If Not workValueAxis.AxisPosition.Val.Value = answerValueAxis.AxisPosition.Val.Value Then
            Return False
        End If

        Return True

    End Function

End Class
