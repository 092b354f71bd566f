' Passes only when the work workbook's named sheet holds a table whose reference is exactly
' A4:G86, and that table's style and option flags match the answer workbook's table at the same
' address. The two tables are found by their reference strings and then compared by the base
' class's IsSameTableStyle.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 1-3 テーブルスタイルのオプション設定を変更する
''' </summary>
Public Class Verifier3_3_1
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "営業記録（7月）"
    '' セル範囲
    Const TargetAddress As String = "A4:G86"

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetIndexWork < 0 Then
            Return False
        End If

        '' テーブルを取得（指定したシート内、A4:G86）
        Dim tableWork As Table = WorkDocument.GetTables(targetIndexWork).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If tableWork Is Nothing Then
            Return False
        End If

        '' テーブルのスタイルとオプション指定を判定
        Dim tableAnswer As Table = AnswerDocument.GetTables(targetIndexAnswer).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If Not IsSameTableStyle(tableWork, tableAnswer) Then
            Return False
        End If

        Return True
    End Function
End Class
