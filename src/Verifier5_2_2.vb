' Checks the sparkline in each of the 22 cells D3:D24 on the 修了テスト成績 sheet through the inherited
' IsSameSparkLine, and fails at the first cell that differs.
Imports Zalrovan.Mos.Mos2016.Core
''' <summary>
''' 「修了テスト成績」シートのセル D3:D24 にスパークライン（積み上げ縦棒）が設定されているかを検証します。
''' </summary>
Public Class Verifier5_2_2
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名</summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        ' シートが無かった場合、Falseを返す。
        If workSheetIndex < 0 Then
            Return False
        End If

        For i As Integer = 3 To 24
            ' Unlike the formula checks, IsSameSparkLine takes the column as the letter D rather
            ' than as a number.
            If Not Me.IsSameSparkLine(workSheetIndex, answerSheetIndex, i, "D") Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
