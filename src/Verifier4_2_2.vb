' Checks two conditional-formatting ranges on the 会員数増減 sheet, C8:N8 and C4:N14, against the
' answer sheet, with Nothing as the last argument of each call. Both must pass.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_2
    Inherits AbstractSpreadsheetVerifier


    Private Const TargetSheetName As String = "会員数増減"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        ' [C9:N9]セル範囲への「データバーの青のグラデーション塗りつぶしのデータバー条件付き書式」が適応されていることを確認する
        If Not IsSameConditionalFormatting(workSheetIndex, "C8:N8", answerSheetIndex, Nothing) Then
            Return False
        End If

        ' Runs only after the C8:N8 check succeeds. A failure here still returns False even when
        ' the first range matched.
        If Not IsSameConditionalFormatting(workSheetIndex, "C4:N14", answerSheetIndex, Nothing) Then
            Return False
        End If

        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
