' Compares the sparkline in column O for each row from 3 through 14 on the 会員数増減 sheet, twelve
' cells in all, against the answer workbook.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_3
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

        ' 「スパークラインの設定」が行われていること確認する
        For rowIndex As Integer = 3 To 14 Step 1
            ' The loop ends at the first row whose sparkline differs, so later rows are not
            ' examined.
            If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, rowIndex, "O") Then

                Return False
            End If
        Next

        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
