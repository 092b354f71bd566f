' Checks that the sheet named by TargetSheetName sits at the same tab position in the work and
' answer workbooks, has the same gridline visibility, and passes the shared sheet-view comparison.
' VerifyInner runs these checks in order and stops at the first mismatch. IsSameShowGridLines
' reads the OpenXML sheet views of both documents directly.
Imports Zalrovan.Mos.Mos2016.Core
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Linq

Public Class Verifier2_2_6
   Inherits AbstractSpreadsheetVerifier
   Private Const TargetSheetName As String = "案内"

   Protected Overrides Function VerifyInner() As Boolean
       Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
       Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
       ' The positions themselves must match, so the same sheet placed at a different tab fails
       ' here before any content is compared.
       If workSheetIndex <> answerSheetIndex Then
           Return False
       End If

       If Not IsSameShowGridLines(workSheetIndex, answerSheetIndex) Then
           Return False
       End If

       ' Only the work index is passed, and the check above has already shown it equals the answer
       ' index.
       If Not IsSameSheetViewValues(workSheetIndex, SheetIndexType.Index) Then
           Return False
       End If
       Return True
   End Function

   Private Function IsSameShowGridLines(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
       Dim workSheet As Worksheet = WorkDocument.GetWorkSheetPart(workSheetIndex).Worksheet
       Dim answerSheet As Worksheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet

       Dim workSheetViews As SheetViews = workSheet.SheetViews
       Dim answerSheetViews As SheetViews = answerSheet.SheetViews
       ' Sheet views are first compared by count. After that, only the first SheetView of each
       ' sheet is used for the ShowGridLines comparison.
       If workSheetViews.Count <> answerSheetViews.Count Then
           Return False
       End If
       Dim workSheetView As SheetView = workSheetViews.Elements(Of SheetView)().FirstOrDefault()
       Dim answerSheetView As SheetView = answerSheetViews.Elements(Of SheetView)().FirstOrDefault()
       If Not IsSameVal_OpenXmlSimpleType(workSheetView.ShowGridLines, answerSheetView.ShowGridLines, Nothing) Then
           Return False
       End If
       Return True
   End Function
End Class
