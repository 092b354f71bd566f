' Compares the tables on the target sheet of the work and answer documents. The table counts must
' match. The check then passes only when no work-sheet table has the reference A18:B29. A missing
' work sheet fails before any table is read.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010

Public Class Verifier4_7_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"
    Private Const TargetTableAddress As String = "A18:B29"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workSheetTables As IEnumerable(Of Table) = WorkDocument.GetTables(workSheetIndex)
        Dim answerSheetTables As IEnumerable(Of Table) = AnswerDocument.GetTables(answerSheetIndex)

        If Not workSheetTables.Count = answerSheetTables.Count Then
            Return False
        End If

        ' The reference is matched as an exact string, so a range written in different case or
        ' with a different extent does not count as the target range.
        Dim table As Table = workSheetTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetTableAddress))
        If Not table Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
