' Checks outline grouping for column numbers 1 through 15 on the 会員数増減 sheet, stopping at the
' first column that fails.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_5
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

        ' [A1:O1]列がグループ化されていること確認する
        ' ※作成前に内部処理；20190304(横方向の展開が行われているか？)→
        For nowColIndex As Integer = 1 To 15 Step 1
            ' Only the work sheet index is passed, together with True and SheetIndexType.Index.
            ' The answer sheet index fetched above is not used in this loop.
            If Not IsSameOutlineLevel(workSheetIndex, nowColIndex, True, SheetIndexType.Index) Then
                Return False
            End If
        Next

        ' for式を抜けた時点で正常
        Return True
    End Function


End Class
