' Checks that the target sheet of the work workbook holds a table at the expected range, and that
' its name and style options match the table at the same range in the answer workbook. VerifyInner
' and VerifyRealInner both delegate to CommonVerify and differ only in which range is looked up.
' CommonVerify finds both tables and compares their names. It then hands them to
' IsSameTableStyleWithoutTotalRow, and the first mismatch returns False.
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

Public Class Verifier1_3_2
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>表名称</summary>
    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "A3:G38"
    ''' <summary>
    ''' One row longer than TargetAddress. The real check looks up the answer table only at this
    ''' range, while the work table may sit at either range.
    ''' </summary>
    Private Const TargetRealAddress As String = "A3:G39"

    Protected Overrides Function VerifyInner() As Boolean
        Return CommonVerify(False)
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Return CommonVerify(True)
    End Function

    Private Function CommonVerify(isVerifyRealInner As Boolean) As Boolean
        Dim workIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index is treated as the sheet being absent from the work workbook, which
        ' fails the check at once.
        If workIdx < 0 Then
            Return False
        End If

        ' 比较指定单元格的设置表名
        Dim workTable = New Table()
        ' In the real check a work table ending at row 38 or at row 39 both pass this lookup. The
        ' plain check accepts only the row 38 range.
        If isVerifyRealInner Then
            ' References are matched by exact, case-sensitive string equality, so a table covering
            ' any other range is not found.
            workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
            If workTable Is Nothing Then
                workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
            End If
        Else
            workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If

        ' No work table at an accepted range means the task was not done, so there is nothing
        ' further to compare.
        If workTable Is Nothing Then
            Return False
        End If

        Dim answerTable = New Table()
        If isVerifyRealInner Then
            answerTable = AnswerDocument.GetTables(answerIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
        Else
            answerTable = AnswerDocument.GetTables(answerIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If

        ' The table names are compared before any style setting, so a renamed table fails even
        ' when its style matches.
        If Not IsSameVal_OpenXmlSimpleType(workTable.Name, answerTable.Name) Then
            Return False
        End If

        If Not IsSameTableStyleWithoutTotalRow(workTable, answerTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the style name, the four stripe and first/last column flags, and the header row
    ''' count. Total-row attributes are deliberately left out here.
    ''' </summary>
    Protected Function IsSameTableStyleWithoutTotalRow(workTable As Table, answerTable As Table) As Boolean
        If workTable Is Nothing Then
            Return False
        End If

        Dim workTableStyle As TableStyleInfo = workTable.TableStyleInfo
        Dim answerTableStyle As TableStyleInfo = answerTable.TableStyleInfo
        ' Both tables lacking style info counts as a match. If exactly one lacks it, the next
        ' check rejects the pair.
        If workTableStyle Is Nothing AndAlso answerTableStyle Is Nothing Then
            Return True
        End If

        If workTableStyle Is Nothing OrElse answerTableStyle Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTableStyle.Name, workTableStyle.Name) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTableStyle.ShowColumnStripes, workTableStyle.ShowColumnStripes) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTableStyle.ShowFirstColumn, workTableStyle.ShowFirstColumn) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTableStyle.ShowLastColumn, workTableStyle.ShowLastColumn) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(answerTableStyle.ShowRowStripes, workTableStyle.ShowRowStripes) Then
            Return False
        End If

        ' HeaderRowCount is an attribute of the table rather than of its style info, but it is
        ' compared here alongside the style flags.
        If Not IsSameVal_OpenXmlSimpleType(answerTable.HeaderRowCount, workTable.HeaderRowCount) Then
            Return False
        End If

        Return True
    End Function

End Class
