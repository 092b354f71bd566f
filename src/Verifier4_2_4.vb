' Compares only the sparkline at row 15, column O, of the 会員数増減 sheet with the answer workbook.
' This is the row just below the 3 to 14 range that Verifier4_2_3 checks.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_4
    Inherits AbstractSpreadsheetVerifier


    Private Const TargetSheetName As String = "会員数増減"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Only the work sheet's existence is tested. The answer index is passed on unchecked.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        ' [C16:N16]セル範囲へ「スパークラインの設定」が行われていること確認する
        ' 15行目なだけで
        If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, 15, "O") Then
            Return False
        End If

        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
