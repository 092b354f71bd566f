' Checks the formulas at row index 26 of the 修了テスト成績 sheet. Columns F and G must hold MIN over
' rows 4 to 23 of their own column. Column H is compared with Nothing in place of an accepted
' list. Each check must pass in turn, and the first failure returns False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_4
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
        ' Only the work index is checked for a missing sheet. The answer index goes straight into
        ' the three comparisons.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        '■■■[F25]セルに 「MIN(F4:F23)」 の数式が入力されていること
        If Not IsSameFormulaA1(workSheetIndex, 26, "F", answerSheetIndex, New List(Of String)({
                                                                               "MIN(F4:F23)"
                                                                           })) Then
            Return False
        End If

        '■■■[G25]セルに 「MIN(G4:G23)」 の数式が入力されていること
        If Not IsSameFormulaA1(workSheetIndex, 26, "G", answerSheetIndex, New List(Of String)({
                                                                               "MIN(G4:G23)"
                                                                           })) Then
            Return False
        End If

        '■■■[H25]セルの計算結果に意味が通ること
        If Not IsSameFormulaA1(workSheetIndex, 26, "H", answerSheetIndex, Nothing) Then
            Return False
        End If


        Return True
    End Function

End Class
