' Passes when the first table on the work workbook's named sheet has the same style and option
' settings as the first table on the answer workbook's sheet, compared by the base class's
' IsSameTableStyle.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 1-5 テーブルスタイルのオプション設定を変更する
''' </summary>
Public Class Verifier3_3_3
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "6月分集計"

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

        '' テーブルを取得
        Dim tableWork As Table = WorkDocument.GetTables(targetIndexWork).FirstOrDefault
        If tableWork Is Nothing Then
            Return False
        End If

        '' テーブルのスタイルとオプション指定を判定
        Dim tableAnswer As Table = AnswerDocument.GetTables(targetIndexAnswer).FirstOrDefault()
        If Not IsSameTableStyle(tableWork, tableAnswer) Then
            Return False
        End If

        Return True
    End Function
End Class
