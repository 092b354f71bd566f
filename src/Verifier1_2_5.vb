' VerifyInner requires the sparklines in F7:F64 of the target sheet to match the answer workbook.
' VerifyInnerMistake checks the cells just outside that range, F6 and F65. They must match the
' answer in both text and sparkline.
Option Strict On
Option Explicit On

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        ' 58 rows, F7 through F64. The first row whose sparkline differs ends the check.
        For vRow As Integer = 7 To 64
            If Not IsSameSparkLine(sheetIndex, answerSheetIndex, vRow, "F") Then
                Return False
            End If
        Next

        Return True


    End Function

    ''' <summary>
    ''' Rows 6 and 65 border the range VerifyInner checks. Text is compared before sparklines, so a
    ''' text difference returns first.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If Not IsSameString(sheetIndex, answerSheetIndex, 6, "F") Then
            Return False
        End If
        If Not IsSameString(sheetIndex, answerSheetIndex, 65, "F") Then
            Return False
        End If

        If Not IsSameSparkLine(sheetIndex, answerSheetIndex, 6, "F") Then
            Return False
        End If
        If Not IsSameSparkLine(sheetIndex, answerSheetIndex, 65, "F") Then
            Return False
        End If

        Return True
    End Function
End Class
