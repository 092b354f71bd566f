' Checks the sort applied to the table on "1月履歴". VerifyInner pairs the tables whose reference is
' A4:H79 on both sides. VerifyRealInner first looks for a work table at A4:G79, falls back to
' A4:H79, and always takes the answer's A4:H79 table. In both methods a sort state that differs
' from the answer's is still accepted when the cell strings over the table block match the
' answer's.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "1月履歴"

    ' 試験実施時点での対象範囲
    Private Const PracticeTargetAddress As String = "A4:H79"
    ''' <summary>
    ''' One column narrower than the practice range, ending at G instead of H.
    ''' </summary>
    Private Const RealTargetAddress As String = "A4:G79"

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetSheetIndex < 0 Then
            Return False
        End If

        ' 範囲が指定と一致する表があるか（なければnull）
        Dim tables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(targetSheetIndex)
        Dim table As DocumentFormat.OpenXml.Spreadsheet.Table =
            tables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        Dim tables_Answer As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim table_Answer As DocumentFormat.OpenXml.Spreadsheet.Table =
            tables_Answer.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        ' When the sort states differ, the sorted data is compared instead, so a result sorted by
        ' other means passes when every string in A4:H79 matches.
        If Not IsSameTableSortState(table, table_Answer) Then
            If Not IsSameString(targetSheetIndex, answerSheetIndex, 4, "A", 79, "H", SheetIndexType.Answer) Then
                Return False
            End If
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetSheetIndex < 0 Then
            Return False
        End If

        ' 範囲が指定と一致する表があるか（なければnull）
        Dim table As New DocumentFormat.OpenXml.Spreadsheet.Table
        Dim tables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(targetSheetIndex)
        table = tables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
        ' No A4:G79 table was found, so the work file falls back to the practice range A4:H79.
        If table Is Nothing Then
            Dim tables_ As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(targetSheetIndex)
            table = tables_.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        End If
        Dim tables_Answer As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = AnswerDocument.GetTables(answerSheetIndex)
        ' パターン＝解答時点でも追加されてた場合は解答から除外される
        Dim table_Answer As DocumentFormat.OpenXml.Spreadsheet.Table =
            tables_Answer.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        If Not IsSameTableSortState(table, table_Answer) Then
            ' This fallback compares strings only up to column G, matching the narrower range.
            If Not IsSameString(targetSheetIndex, answerSheetIndex, 4, "A", 79, "G", SheetIndexType.Answer) Then
                Return False
            End If
        End If

        Return True
    End Function

End Class
