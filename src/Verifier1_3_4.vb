' Checks the total-row settings of the table at A3:G39 on the target sheet against the answer
' table at the same range. VerifyInner looks up both tables and passes them to
' IsSameTableTotalRow. That method compares the table-level total-row attributes first. Then, for
' each answer column, it compares the total-row label and function of the work column with the
' same name.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports ClosedXML.Excel
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_3_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>表名称</summary>
    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "A3:G39"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workIdx < 0 Then
            Return False
        End If

        ' 比较指定单元格的设置表名
        Dim workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable = AnswerDocument.GetTables(answerIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        ' 表格样式-列の集計を表示する
        If Not IsSameTableTotalRow(workTable, answerTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A missing work table fails. Both total-row attributes must match, including both being
    ''' unset.
    ''' </summary>
    Protected Function IsSameTableTotalRow(workTable As Table, answerTable As Table) As Boolean
        If workTable Is Nothing Then
            Return False
        End If

        Dim workTableStyle As TableStyleInfo = workTable.TableStyleInfo
        Dim answerTableStyle As TableStyleInfo = answerTable.TableStyleInfo
        If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowShown, workTable.TotalsRowShown) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowCount, workTable.TotalsRowCount) Then
            Return False
        End If

        ' Columns are matched by name, so their order does not matter. Work columns whose names
        ' are absent from the answer are never examined.
        For Each answerTableCol As TableColumn In answerTable.TableColumns.Elements(Of TableColumn)()
            ' CStr turns the answer column name into a plain string for an exact, case-sensitive
            ' comparison.
            Dim workTableCol As TableColumn = workTable.TableColumns.Elements(Of TableColumn)().FirstOrDefault(Function(c) c.Name.Value.Equals(CStr(answerTableCol.Name)))

            ' A work column missing by name fails only when the answer column carries a total-row
            ' label or function. Otherwise it is skipped by the Continue below.
            If workTableCol Is Nothing AndAlso Not answerTableCol.TotalsRowLabel Is Nothing Then
                Return False
            End If

            If workTableCol Is Nothing AndAlso Not answerTableCol.TotalsRowFunction Is Nothing Then
                Return False
            End If

            If workTableCol Is Nothing Then
                Continue For
            End If

            ' Unset on both sides counts as equal, so columns with no total entry in either table
            ' pass.
            If Not IsSameVal_OpenXmlSimpleType(answerTableCol.TotalsRowLabel, workTableCol.TotalsRowLabel) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(answerTableCol.TotalsRowFunction, workTableCol.TotalsRowFunction) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
