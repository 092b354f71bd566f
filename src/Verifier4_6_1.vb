Imports Zalrovan.Mos.Mos2016.Core


Public Class Verifier4_6_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "物件一覧"

    Protected Overrides Function VerifyInner() As Boolean
        ' The indices go unchecked to IsSameString, whose arguments mark the block as start row 5
        ' column A through end row 48 column K, so rows 1 to 4 are not compared by this call.
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' チェック
        ' A5～A48のセルには物件ID、
        ' B5～B48のセルには状態、
        ' C5～C48のセルには地域、
        ' D5～D48のセルには最寄駅、
        ' E5～E48のセルには分類、
        ' F5～F48のセルには番地、
        ' G5～G48のセルには築年数、
        ' H5～H48のセルには間取り、
        ' I5～I48のセルには広さ㎡、
        ' J5～J48のセルには価格万円、
        ' K5～K48のセルには備考が入力されていることを確認
        If Not IsSameString(workIndex, answerIndex, 5, "A", 48, "K", SheetIndexType.Index) Then
            Return False
        End If

        ' True only when that single comparison passes.
        Return True
    End Function
End Class
