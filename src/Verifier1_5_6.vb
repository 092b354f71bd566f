' Checks the 売上集計 sheet by comparing page orientation between the work and answer documents, then
' requiring fit-to-page in the work document.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1-5-49-2] グラフシートの印刷の向きと用紙サイズを検証するクラス
''' </summary>
Public Class Verifier1_5_6
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If Not IsSamePageOrientation(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        ' Fit-to-page is required of the work sheet alone; the answer sheet's setting is not
        ' consulted here.
        If Not WorkDocument.IsFitToPage(workSheetIndex) Then
            Return False
        End If

        Return True
    End Function

End Class
