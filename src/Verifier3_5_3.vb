' Compares the table at A5:J48 on the target sheet of the work and answer workbooks: the
' AutoFilter and then the sort state must match, and the first mismatch returns False.
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_3
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "女性向け物件"
    Const TargetAddress As String = "A5:J48"

    Protected Overrides Function VerifyInner() As Boolean
        Dim wSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim aSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If wSheetIndex < 0 Then
            Return False
        End If

        ' Tables are matched by their exact reference string, so a table covering any other range
        ' yields Nothing here.
        Dim workTable As Table = WorkDocument.GetTables(wSheetIndex).FirstOrDefault( _
            Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim ansTable As Table = AnswerDocument.GetTables(aSheetIndex).FirstOrDefault( _
            Function(t) t.Reference.Value.Equals(TargetAddress))

        If Not IsSameTableAutoFilter(workTable, ansTable, Nothing) Then
            Return False
        End If

        If Not IsSameTableSortState(workTable, ansTable) Then
            Return False
        End If

        Return True
    End Function
End Class
