' In each workbook, finds the table on the target sheet whose reference is exactly "F3:G7". The
' check passes when the working table exists and its style matches the answer table's. The match
' is plain string equality on the range, so a table that covers any other range is not found and
' the check fails.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-7-2の検証
''' </summary>
Public Class Verifier5_7_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "営業成績"
    Private Const TargetAddress As String = "F3:G7"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' テーブル
        Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
        ' FirstOrDefault yields Nothing when no table has that reference. Only the working side is
        ' tested for Nothing before the styles are compared.
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If workTable Is Nothing Then Return False
        If Me.IsSameTableStyle(workTable, answerTable) = False Then Return False

        Return True
    End Function
End Class
