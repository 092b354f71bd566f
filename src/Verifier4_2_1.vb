' Passes when the 会員数増減 sheet exists in the work workbook and holds as many conditional-formatting
' elements as the answer sheet. Ranges and rules are not compared, so zero against zero also
' passes.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_1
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

        Dim wDocCondForm As IEnumerable(Of ConditionalFormatting) = WorkDocument.GetConditionalFormattings(workSheetIndex)
        ' Each ConditionalFormatting element counts once, however many rules it contains.
        Dim aDocCondForm As IEnumerable(Of ConditionalFormatting) = AnswerDocument.GetConditionalFormattings(answerSheetIndex)
        ' 完成品と作成物の条件付き書式が等しい(数のみ)場合所持していると判定
        If wDocCondForm.Count <> aDocCondForm.Count Then
            Return False
        End If


        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
