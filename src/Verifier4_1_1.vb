' Compares cell strings of the 中央町注文数 sheet between the work and answer workbooks over A1:I2, A3,
' I3 and A4:I24. Together these blocks cover A1:I24 except B3 through H3, which are left out. The
' first block that differs returns False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_1
    Inherits AbstractSpreadsheetVerifier

    '確認対象シート名
    Private Const TargetSheetName As String = "中央町注文数"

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

        '■■■ [A1]:[I2]・[A3]・[I3]・[A4]:[I24]セルの値が一致する
        ' 上記セルの範囲を有するかを確認
        '[A1]:[I2]
        If Not IsSameString(workSheetIndex, answerSheetIndex, 1, "A", 2, "I", SheetIndexType.Index) Then
            Return False
        End If

        '[A3]
        If Not IsSameString(workSheetIndex, answerSheetIndex, 3, "A", SheetIndexType.Index) Then
            Return False
        End If

        '[I3]
        If Not IsSameString(workSheetIndex, answerSheetIndex, 3, "I", SheetIndexType.Index) Then
            Return False
        End If

        '[A4]:[I24]
        If Not IsSameString(workSheetIndex, answerSheetIndex, 4, "A", 24, "I", SheetIndexType.Index) Then
            Return False
        End If

        ' for式を抜けた時点で正常
        Return True
    End Function
End Class
