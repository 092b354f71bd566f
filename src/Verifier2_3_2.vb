' Compares the ShowLastColumn style flag of the participant table in the work workbook with that
' of the answer's table. VerifyInner uses the practice range A3:G23 to find both tables.
' VerifyRealInner looks for the work table at A3:G24 and falls back to A3:G23, but it always
' compares against the answer table at A3:G24. Sheets are found by name and tables by their exact
' Reference string.
Imports Zalrovan.Mos.Mos2016.Core
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Linq

Public Class Verifier2_3_2
   Inherits AbstractSpreadsheetVerifier
   Private Const TargetSheetName As String = "研修受講者"
   Private Const PracticeTargetAddress = "A3:G23"
   Private Const RealTargetAddress = "A3:G24"

   Protected Overrides Function VerifyInner() As Boolean
       Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
       Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
       ' Only the work sheet index is checked for a missing sheet; the answer sheet is taken as
       ' present.
       If sheetIndex < 0 Then
           Return False
       End If
       Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
       Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

       Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
       Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
       If workTable Is Nothing Then
           Return False
       End If
       ' Only ShowLastColumn is compared, so other TableStyleInfo options such as the style name
       ' or banding do not affect the result.
       If Not IsSameVal_OpenXmlSimpleType(workTable.TableStyleInfo.ShowLastColumn, answerTable.TableStyleInfo.ShowLastColumn, Nothing) Then
           Return False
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
       ' The New Table created above is replaced here, so only the result of FirstOrDefault
       ' matters from this point on.
       workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
       ' Fallback example: a work table that spans A3:G23 instead of A3:G24 is still picked up and
       ' compared with the answer's A3:G24 table.
       If workTable Is Nothing Then
           Dim workTables1 As List(Of Table) = WorkDocument.GetTables(sheetIndex)
           workTable = workTables1.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
       End If
       If workTable Is Nothing Then
           Return False
       End If

       Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
       ' The answer table is always looked up at the real range, whichever range produced the work
       ' table.
       Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
       If Not IsSameVal_OpenXmlSimpleType(workTable.TableStyleInfo.ShowLastColumn, answerTable.TableStyleInfo.ShowLastColumn, Nothing) Then
           Return False
       End If

       Return True
   End Function

End Class
