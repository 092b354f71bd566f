' Checks the first table on the target sheet. The working table must exist, and its auto filter
' must match the answer's. If the table's sort state differs from the answer's, the check still
' passes when the values in A3:D23 equal the answer's. In that case the result depends on the row
' contents rather than on the recorded sort settings.
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-7-4の検証
''' </summary>
Public Class Verifier5_7_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "成績上位者"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' テーブル
        Dim workTable As Table = WorkDocument.GetTables(sheetIndex).FirstOrDefault()
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault()
        If workTable Is Nothing Then Return False

        ' オートフィルタ
        If Me.IsSameTableAutoFilter(workTable, answerTable, Nothing) = False Then Return False

        ' 並べ替え後の確認
        If IsSameTableSortState(workTable, answerTable) = False Then
            ' 値が同じかどうか
            If IsSameString(sheetIndex, answerSheetIndex, 3, "A", 23, "D", SheetIndexType.Index) = False Then Return False
        End If

        Return True
    End Function
End Class
