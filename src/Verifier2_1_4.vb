' Passes when the print options of the target sheet match the answer workbook's, as judged by
' IsSamePrintOptions with its flag argument set to False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_1_4
    Inherits AbstractSpreadsheetVerifier

#Region "定数"
    Const TargetSheetName As String = "売上記録"

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If Not IsSamePrintOptions(sheetIndex, answerSheetIndex, False) Then
            Return False
        End If

        Return True

    End Function

End Class
