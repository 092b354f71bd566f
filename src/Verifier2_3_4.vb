' Checks the totals row of the table at A3:G24 on the participant sheet against the answer's
' table. IsSameTableTotalRow first compares TotalsRowShown and TotalsRowCount for the whole table.
' It then walks the answer's columns, pairs each one with a work column of the same name, and
' compares their totals label and totals function. Columns named BasicTraining or AppliedTraining
' are treated more loosely on the function: a mismatch is accepted if the work column uses
' CountNumbers. The first failed comparison returns False.
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier2_3_4
    Inherits AbstractSpreadsheetVerifier
  Private Const TargetSheetName As String = "研修受講者"
  Private Const TargetAddress As String = "A3:G24"
  Private Const BasicTraining As String = "基礎研修"
  Private Const AppliedTraining As String = "応用研修"

   Protected Overrides Function VerifyInner() As Boolean
       Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
       Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
       If workSheetIndex < 0 Then
           Return False
       End If
       Dim workTables As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
       Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

       Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
       Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
       If Not IsSameTableTotalRow(workTable, answerTable) Then
           Return False
       End If
       Return True
   End Function

   Protected Function IsSameTableTotalRow(ByVal workTable As Table, ByVal answerTable As Table) As Boolean

       ' A missing work table fails immediately, while the answer table is taken as present.
       If workTable Is Nothing Then
           Return False
       End If

       Dim workStyleInfo As TableStyleInfo = workTable.TableStyleInfo
       Dim answerStyleInfo As TableStyleInfo = answerTable.TableStyleInfo


       '２．解答と作成ファイルとを比較する
       If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowShown, workTable.TotalsRowShown, Nothing) Then
           Return False
       End If

       ' A table whose totals row count differs from the answer's fails here even when
       ' TotalsRowShown matched.
       If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowCount, workTable.TotalsRowCount, Nothing) Then
           Return False
       End If

       '列単位の総行セルの集計方法の一致
       For Each answerColumn As TableColumn In answerTable.TableColumns.Elements(Of TableColumn)()
           ' Columns are paired by name rather than position, so reordered columns still match.
           ' Work columns that do not appear in the answer are never examined.
           Dim workColumn As TableColumn = workTable.TableColumns.Elements(Of TableColumn)().FirstOrDefault(Function(c) c.Name.Value.Equals(CStr(answerColumn.Name)))
           ' An answer column with no work counterpart fails only if the answer gives it a totals
           ' label or function; otherwise it is skipped.
           If workColumn Is Nothing AndAlso answerColumn.TotalsRowLabel IsNot Nothing Then
               Return False
           End If
           If workColumn Is Nothing AndAlso answerColumn.TotalsRowFunction IsNot Nothing Then
               Return False
           End If
           If workColumn Is Nothing Then
               Continue For
           End If
           '列ごとの行集計表示の比較
           If Not IsSameVal_OpenXmlSimpleType(answerColumn.TotalsRowLabel, workColumn.TotalsRowLabel, Nothing) Then
               Return False
           End If
           '列ごとの行集計関数の比較
           If Not IsSameVal_OpenXmlSimpleType(answerColumn.TotalsRowFunction, workColumn.TotalsRowFunction, Nothing) Then
               ' For the two named training columns, the answer's function is not enforced.
               ' Whatever the answer holds, the column passes if the work function is
               ' CountNumbers, and it fails if the work function is missing or set to anything
               ' else.
               If workColumn.Name.Value.Equals(BasicTraining) OrElse workColumn.Name.Value.Equals(AppliedTraining) Then
                   If workColumn.TotalsRowFunction Is Nothing OrElse Not workColumn.TotalsRowFunction.Value = TotalsRowFunctionValues.CountNumbers Then
                       Return False
                   End If
               Else
                   ' Any other column whose totals function differs from the answer's fails
                   ' outright.
                   Return False
               End If
           End If
       Next
       ' True is reached only after every answer column has passed the label and function checks.
       Return True
   End Function

End Class
