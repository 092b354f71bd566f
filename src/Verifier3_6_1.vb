' Checks the calculated column in column H of the table at A3:I23 on the target sheet. An accepted
' table formula is a SUM over the 基礎研修 and 応用研修 columns in one of three structured-reference
' forms. When the table column lacks such a formula, IsSameCellFormulaA1 checks each cell in rows
' 3 to 23 against those forms and the A1-style forms built from the format constants. Both lookup
' lists are built lazily into shared fields and reused by every instance.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_1
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "修了テスト成績"
    Const TargetAddress As String = "A3:I23"
    ''' <summary>
    ''' Each format takes the row number as {0}; for row 5 they give SUM(F5,G5), SUM(G5,F5),
    ''' SUM(F5:G5) and SUM(G5:F5).
    ''' </summary>
    Private Const SumFG = "SUM(F{0},G{0})"
    Private Const SumGF = "SUM(G{0},F{0})"
    Private Const SumFColonG = "SUM(F{0}:G{0})"
    Private Const SumGColonF = "SUM(G{0}:F{0})"

    Private Shared _expectedFormulaList As List(Of String)
    Private Shared _tableColumnLetterList As Dictionary(Of Integer, String)

    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)

                _expectedFormulaList.Add("SUM(テーブル1[[#This Row],[基礎研修]:[応用研修]])")
                _expectedFormulaList.Add("SUM(テーブル1[[#This Row],[応用研修]],テーブル1[[#This Row],[基礎研修]])")
                _expectedFormulaList.Add("SUM(テーブル1[[#This Row],[基礎研修]],テーブル1[[#This Row],[応用研修]])")

            End If
            Return _expectedFormulaList
        End Get
    End Property

    Private ReadOnly Property TableColumnLetterList As Dictionary(Of Integer, String)
        Get
            If _tableColumnLetterList Is Nothing Then
                _tableColumnLetterList = New Dictionary(Of Integer, String)

                ' Key 7 is the zero-based position of the table column, and indexing the
                ' TableColumn sequence with it picks the eighth column, which for a table starting
                ' at A is H. The value is the sheet column letter used for the per-cell check.
                _tableColumnLetterList.Add(7, "H")

            End If
            Return _tableColumnLetterList
        End Get
    End Property


    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workTable As Table = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If workTable Is Nothing Then
            Return False
        End If

        Dim workTablecolumn As IEnumerable(Of TableColumn) = workTable.TableColumns.Elements(Of TableColumn)
        Dim answerTablecolumn As IEnumerable(Of TableColumn) = answerTable.TableColumns.Elements(Of TableColumn)

        'Column:H
        For Each kvp In TableColumnLetterList
            Dim key = kvp.Key
            Dim workCalculatedColumnFormula As CalculatedColumnFormula = workTablecolumn(key).CalculatedColumnFormula
            Dim answerCalculatedColumnFormula As CalculatedColumnFormula = answerTablecolumn(key).CalculatedColumnFormula

            ' When the answer has no column formula, the work must have none either. When only the
            ' answer has one, every cell must hold an accepted formula. When both have one, the
            ' work column formula passes if it is one of the three structured forms, and otherwise
            ' falls back to the cell check.
            If answerTablecolumn(key).CalculatedColumnFormula Is Nothing Then
                If workCalculatedColumnFormula IsNot Nothing Then
                    Return False
                End If
            ElseIf workCalculatedColumnFormula Is Nothing Then
                If Not IsSameCellFormulaA1(workSheetIndex, key) Then
                    Return False
                End If
            Else
                Dim workFormula As String = workCalculatedColumnFormula.InnerText
                If Not ExpectedFormulaList.Contains(workFormula) AndAlso Not IsSameCellFormulaA1(workSheetIndex, key) Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    Private Function IsSameCellFormulaA1(workSheetIndex As Integer, tableColumnIndex As Integer) As Boolean
        Dim columnIndex = SpreadsheetDocument.GetColumnNumberFromLetter(TableColumnLetterList(tableColumnIndex))
        'Row :[3:23]
        For rowIndex = 3 To 23
            ' The list is rebuilt for each row because the A1 forms embed that row's number; the
            ' three structured forms, which do not depend on the row, are added first.
            Dim expectedFormula As New List(Of String)
            For Each item In ExpectedFormulaList
                expectedFormula.Add(item)
            Next
            expectedFormula.Add(String.Format(SumFG, rowIndex))
            expectedFormula.Add(String.Format(SumGF, rowIndex))
            expectedFormula.Add(String.Format(SumFColonG, rowIndex))
            expectedFormula.Add(String.Format(SumGColonF, rowIndex))
            If Not IsSameFormulaA1(workSheetIndex, rowIndex, columnIndex, expectedFormula, SheetIndexType.Work) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
