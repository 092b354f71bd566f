Option Strict On
Option Explicit On

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Compares the conditional formatting on G7:G64 with the answer sheet's.
''' </summary>
Public Class Verifier1_2_6
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"
    ''' <summary>
    ''' The range is passed whole as an address string, so one call compares the formatting of the
    ''' entire G7:G64 block.
    ''' </summary>
    Private Const TargetAddress As String = "G7:G64"
    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet index is tested here, and the answer index goes to the comparison as
        ' the lookup returned it.
        If sheetIndex < 0 Then
            Return False
        End If

        ' Any difference in the conditional formatting on this range fails the check.
        If Not IsSameConditionalFormatting(sheetIndex, TargetAddress, answerSheetIndex) Then
            Return False
        End If

        ' This is reached only when the work sheet exists and its formatting matches the answer's.
        Return True
    End Function
End Class
