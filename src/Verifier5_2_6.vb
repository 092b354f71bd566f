' Passes when the test-score sheet has the same position in both workbooks and the page margins
' match the answer's.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_6
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "修了テスト成績"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetNo As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetNo As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A sheet found at a different position in the work file fails even when its name matches.
        If workSheetNo <> answerSheetNo Then
            Return False
        End If

        ' 解答ファイル・タスク実行結果ファイルのページマージンの値が一致すること
        If Not IsSamePageMargins(workSheetNo, SheetIndexType.Answer) Then
            Return False
        End If

        Return True
    End Function

End Class
