' Checks the calculated column formulas of the table at the expected range on the target sheet,
' pairing each work column with the answer column at the same position. A column passes if neither
' table gives it a formula, or if its table-level formula is one of the accepted
' structured-reference products. Otherwise it passes only if every cell in rows 4 to 38 of that
' column holds an accepted formula. VerifyInner and VerifyRealInner share CommonVerify, which
' picks the range as the table-style check does. IsSameCellFormulaA1 turns a column position into
' a sheet column and checks each cell through IsSameFormulaA1.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports ClosedXML.Excel
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_3_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>表名称</summary>
    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "A3:G38"
    Private Const TargetRealAddress As String = "A3:G39"

    ''' <summary>
    ''' {0} is a row number. For row 5 this yields F5*E5 and ETimesF yields E5*F5, so either operand
    ''' order is accepted in A1 form.
    ''' </summary>
    Private Const FTimesE As String = "F{0}*E{0}"
    Private Const ETimesF As String = "E{0}*F{0}"

    ''' <summary>
    ''' Shared across instances and filled on first read. Its two entries are the same product with
    ''' the operands swapped.
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)()
                _expectedFormulaList.Add("テーブル1[[#This Row],[数量]]*テーブル1[[#This Row],[単価]]")
                _expectedFormulaList.Add("テーブル1[[#This Row],[単価]]*テーブル1[[#This Row],[数量]]")
            End If

            Return _expectedFormulaList
        End Get
    End Property

    ''' <summary>
    ''' Maps a zero-based table column position to a sheet column letter, which is valid because the
    ''' table starts in column A. Position 4 maps to E, and only positions 0 to 6 exist, covering
    ''' columns A to G.
    ''' </summary>
    Private Shared _tableColumnLetterList As Dictionary(Of Integer, String)
    Private ReadOnly Property TableColumnLetterList As Dictionary(Of Integer, String)
        Get
            If _tableColumnLetterList Is Nothing Then
                _tableColumnLetterList = New Dictionary(Of Integer, String)()
                _tableColumnLetterList.Add(0, "A")
                _tableColumnLetterList.Add(1, "B")
                _tableColumnLetterList.Add(2, "C")
                _tableColumnLetterList.Add(3, "D")
                _tableColumnLetterList.Add(4, "E")
                _tableColumnLetterList.Add(5, "F")
                _tableColumnLetterList.Add(6, "G")
            End If

            Return _tableColumnLetterList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Return CommonVerify(False)
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Return CommonVerify(True)
    End Function

    Private Function CommonVerify(isVerifyRealInner As Boolean) As Boolean
        Dim workIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workIdx < 0 Then
            Return False
        End If

        ' 比较指定单元格的设置表名
        Dim workTable = New Table()
        If isVerifyRealInner Then
            workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
            If workTable Is Nothing Then
                workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
            End If
        Else
            workTable = WorkDocument.GetTables(workIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If

        If workTable Is Nothing Then
            Return False
        End If

        Dim answerTable = New Table()
        If isVerifyRealInner Then
            answerTable = AnswerDocument.GetTables(answerIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
        Else
            answerTable = AnswerDocument.GetTables(answerIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If

        ' 比较数式
        Dim workColList = workTable.TableColumns.Elements(Of TableColumn)()
        Dim answerColList = answerTable.TableColumns.Elements(Of TableColumn)()

        ' Columns are paired by position, not by name, and the loop count comes from the work
        ' table. The two tables must therefore list their columns in the same order.
        For i As Integer = 0 To workColList.Count() - 1 Step 1
            Dim workColFormula As CalculatedColumnFormula = workColList(i).CalculatedColumnFormula
            Dim answerColFormula As CalculatedColumnFormula = answerColList(i).CalculatedColumnFormula

            ' When the answer column has no calculated formula, the work column must not have one
            ' either.
            If answerColList(i).CalculatedColumnFormula Is Nothing Then
                If Not workColList(i).CalculatedColumnFormula Is Nothing Then
                    Return False
                End If
            Else
                ' The answer expects a formula but the work table records none. The column still
                ' passes if each of its cells holds an accepted formula.
                If workColList(i).CalculatedColumnFormula Is Nothing Then
                    If Not IsSameCellFormulaA1(workIdx, i) Then
                        Return False
                    End If
                Else
                    Dim workFormula As String = workColFormula.InnerText
                    ' This is an exact text match against the two structured references. Any other
                    ' spelling, such as a different table name or extra spaces, falls through to
                    ' the cell-by-cell check.
                    If Not ExpectedFormulaList.Contains(workFormula) Then
                        If Not IsSameCellFormulaA1(workIdx, i) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Next
        Return True
    End Function

    Private Function IsSameCellFormulaA1(workSheetIndex As Integer, tableColumnIndex As Integer) As Boolean
        ' For example, tableColumnIndex 5 gives "F", which is then turned into that column's
        ' number for the cell lookup.
        Dim tableColumnNum As Integer = Zalrovan.Mos.Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(TableColumnLetterList(tableColumnIndex))

        ' Rows 4 to 38 are the data rows below the header in row 3. Row 39 is never checked, even
        ' when the table spans A3:G39.
        For idx As Integer = 4 To 38
            ' The list is rebuilt for every row because the A1 forms embed the row number. For row
            ' 10 it holds both structured references plus F10*E10 and E10*F10.
            Dim formulaList As New List(Of String)
            For Each f In ExpectedFormulaList
                formulaList.Add(f)
            Next
            formulaList.Add(String.Format(FTimesE, idx))
            formulaList.Add(String.Format(ETimesF, idx))
            If Not IsSameFormulaA1(workSheetIndex, idx, tableColumnNum, formulaList, SheetIndexType.Excel) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
