Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Checks that I3:I4 is merged and that I3 holds the same text as the answer.
''' </summary>
Public Class Verifier3_7_3
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "勤務管理"

    ' 確認対象セル範囲
    Private Const TargetMergeCell As String = "I3:I4"

    ' 確認対象シートインデックス
    Private Const TargetRealSheetindex As Integer = 0

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)

        '■■■[勤務管理] シートのセル I3 ～ I4 が結合されている。
        Dim wDocMerge As MergeCell = WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell)
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■[勤務管理] シートの [I3] セルの値が「年」である。
        If Not IsSameString(TargetSheetName, 3, "I") Then
            Return False
        End If

        ' for式を抜けた時点で正常
        Return True
    End Function

    ''' <summary>
    ''' 実機確認を行います
    ''' </summary>
    ''' <returns>実機確認の結果</returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        '■■■[勤務管理] シートのセル I3 ～ I4 が結合されている。
        Dim wDocMerge As MergeCell = WorkDocument.GetMergeCell(TargetRealSheetindex, TargetMergeCell)
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■[勤務管理] シートの [I3] セルの値が「年」である。
        If Not IsSameString(TargetSheetName, 3, "I") Then
            Return False
        End If

        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
