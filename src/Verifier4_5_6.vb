Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_6
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "支店一覧"

    Protected Overrides Function VerifyInner() As Boolean
        ' Sheet indices are looked up by name in both documents and passed to the comparison
        ' helper without a range check, with the corners given as row 1 column A and row 9 column
        ' D.
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' シートのA1～D9のセルに入力されているデータの内容を確認
        If Not IsSameString(workIndex, answerIndex, 1, "A", 9, "D", SheetIndexType.Index) Then
            Return False
        End If

        Return True
    End Function
End Class
