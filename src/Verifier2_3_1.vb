' Checks the tables on the TargetSheetName sheet by their exact cell range. VerifyInner passes
' only when no table on the work sheet has the range AnswerTargetAddress. VerifyInnerMistake
' chooses its lookup by Mode and passes only if a table exists at an expected range. In Real mode
' that range is A3:G24, with A3:G23 also accepted; in Practice mode only A3:G23 is accepted.
' Tables are matched on their Reference string, so a range written in any other form does not
' match.
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier2_3_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "研修受講者"
    Private Const AnswerTargetAddress As String = "I3:J8"
    Private Const MistakeTargetAddress As String = "A3:G23"
    Private Const MistakeRealTargetAddress As String = "A3:G24"

    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' A negative index means the sheet name was not found in the work workbook.
        If sheetIndex < 0 Then
            Return False
        End If
        Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(AnswerTargetAddress))
        ' Passing depends on the range being absent. For example, a remaining table with Reference
        ' I3:J8 makes the result False.
        If workTable IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Select Case Mode
            Case TestMode.Real
                Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
                Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(MistakeRealTargetAddress))
                ' In Real mode, a table one row shorter is accepted as a fallback: A3:G24 is tried
                ' first, then A3:G23.
                If workTable Is Nothing Then
                    Dim workTables1 As List(Of Table) = WorkDocument.GetTables(sheetIndex)
                    Dim workTable1 As Table = workTables1.FirstOrDefault(Function(t) t.Reference.Value.Equals(MistakeTargetAddress))
                    If workTable1 Is Nothing Then
                        Return False
                    End If
                End If
            Case TestMode.Practice
                Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
                Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(MistakeTargetAddress))
                If workTable Is Nothing Then
                    Return False
                End If
        End Select

        ' A Mode value other than Real or Practice matches no Case and reaches this True.
        Return True
    End Function


End Class
