' Passes when every column number from A's to J's on the 中央町注文数 sheet has a width matching the
' answer workbook's, with 0.25 passed to each comparison. The first column that differs returns
' False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_2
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

        '■■■ [A1]:[J1]・[A3]・[A4]:[J24]セルの幅が一致する
        ' 上記セルの範囲を有するかを確認
        For columnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("J")
            ' Only column widths are compared here. Row heights and cell contents play no part.
            If Not IsSameColumnWidth(workSheetIndex, answerSheetIndex, columnIndex, 0.25) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
