' Checks the formulas at row index 25 of the 修了テスト成績 sheet. Columns F and G must hold MAX over
' rows 4 to 23 of their own column. Column H must pass the same formula comparison with no
' accepted list given. The checks run in order, and the first failure returns False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_3
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Only the work sheet index is tested below. The answer index is passed on unchanged to
        ' each formula comparison, and the accepted formulas omit the leading equals sign, as
        ' SpreadsheetML stores them.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        '■■■[F24]セルに 「MAX(F4:F23)」 の数式が入力されていること
        If Not IsSameFormulaA1(workSheetIndex, 25, "F", answerSheetIndex, New List(Of String)({
                                                                               "MAX(F4:F23)"
                                                                           })) Then
            Return False
        End If

        '■■■[G24]セルに 「MAX(G4:G23)」 の数式が入力されていること
        If Not IsSameFormulaA1(workSheetIndex, 25, "G", answerSheetIndex, New List(Of String)({
                                                                               "MAX(G4:G23)"
                                                                           })) Then
            Return False
        End If

        ' '■■■[H24]セルの計算結果に意味が通ること
        ' '※完成品の比較において[H24]セルに数式が入力されていること→？ 数式の内容までは指定しないが、、、
        If Not IsSameFormulaA1(workSheetIndex, 25, "H", answerSheetIndex, Nothing) Then
            Return False
        End If


        Return True
    End Function

End Class
