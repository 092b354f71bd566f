' Decides whether the sort of the participant table matches the answer. It first compares the
' recorded table sort state, and if that differs it accepts matching cell text in A3:G23 instead.
' VerifyInner uses the practice range A3:G23 for both tables. VerifyRealInner looks for the work
' table at A3:G24 with a fallback to A3:G23, and uses the answer table at A3:G24. In both paths
' the value comparison covers rows 3 to 23 and columns A to G.
Imports Zalrovan.Mos.Mos2016.Core
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Linq

Public Class Verifier2_3_3
   Inherits AbstractSpreadsheetVerifier
   Private Const TargetSheetName As String = "研修受講者"
   Private Const PracticeTargetAddress = "A3:G23"
   Private Const RealTargetAddress = "A3:G24"

   Protected Overrides Function VerifyInner() As Boolean
       Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
       Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
       If sheetIndex < 0 Then
           Return False
       End If

       Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
       Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
       Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
       Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
       ' The sort-state comparison comes first. If it fails, identical cell text across rows 3–23
       ' and columns A–G still passes, so the resulting row order can satisfy the check even when
       ' the stored sort state differs.
       If Not IsSameTableSortState(workTable, answerTable) Then
           If Not IsSameString(sheetIndex, answerSheetIndex, 3, "A", 23, "G", SheetIndexType.Index) Then
               Return False
           End If
       End If
       Return True
   End Function

   Protected Overrides Function VerifyRealInner() As Boolean
       Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
       Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
       If sheetIndex < 0 Then
           Return False
       End If
       Dim workTable As New Table
       Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
       workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
       ' If neither range matches, workTable stays Nothing and is passed on to
       ' IsSameTableSortState in that state.
       If workTable Is Nothing Then
           Dim workTables1 As List(Of Table) = WorkDocument.GetTables(sheetIndex)
           workTable = workTables1.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
       End If
       Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
       Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
       If Not IsSameTableSortState(workTable, answerTable) Then
           ' Even on the real path the value comparison stops at row 23, so row 24 is not part of
           ' this fallback.
           If Not IsSameString(sheetIndex, answerSheetIndex, 3, "A", 23, "G", SheetIndexType.Index) Then
               Return False
           End If
       End If
       Return True
   End Function

End Class
