' Checks the calculated column formulas of the table whose range is exactly A4:H26 on the target
' sheet. The table is located in both workbooks by its reference, and its columns are paired by
' position. Each pair must agree on whether a calculated formula exists. Where the answer has one,
' the work formula text must equal it or appear in a shared list of accepted variants.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_3
    Inherits AbstractSpreadsheetVerifier

#Region "定数"

    Const TargetSheetName As String = "セール商品リスト"

    Const TargetAddress As String = "A4:H26"

    Private Shared _expectedFormulaList As List(Of String)

    ''' <summary>
    ''' Six algebraically equal orderings of one expression, written with structured references to
    ''' the current row and built once into a shared list. They are matched as exact text, so added
    ''' spaces or other bracketing fail.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get

            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)

                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]*(1-セール商品一覧[[#This Row],[割引率]])")
                _expectedFormulaList.Add("(1-セール商品一覧[[#This Row],[割引率]])*セール商品一覧[[#This Row],[定価]]")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-(セール商品一覧[[#This Row],[割引率]]*セール商品一覧[[#This Row],[定価]])")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-(セール商品一覧[[#This Row],[定価]]*セール商品一覧[[#This Row],[割引率]])")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-セール商品一覧[[#This Row],[割引率]]*セール商品一覧[[#This Row],[定価]]")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-セール商品一覧[[#This Row],[定価]]*セール商品一覧[[#This Row],[割引率]]")
            End If

            Return _expectedFormulaList
        End Get
    End Property

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        Dim workTableList = WorkDocument.GetTables(sheetIndex)
        ' The reference must be the literal string A4:H26; a table of any other size or position
        ' counts as absent.
        Dim work = workTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If work Is Nothing Then
            Return False
        End If

        Dim answerTableList = AnswerDocument.GetTables(answerSheetIndex)
        Dim answer = answerTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        Dim workTableColumnsList As IEnumerable(Of TableColumn) = work.TableColumns.Elements(Of TableColumn)()
        Dim answerTableColumnsList As IEnumerable(Of TableColumn) = answer.TableColumns.Elements(Of TableColumn)()

        ' Columns are matched by position, so differing column counts cannot be paired and fail
        ' outright.
        If workTableColumnsList.Count <> answerTableColumnsList.Count Then
            Return False
        End If

        For i As Integer = 0 To workTableColumnsList.Count - 1

            Dim workColumn As CalculatedColumnFormula = workTableColumnsList(i).CalculatedColumnFormula
            Dim answerColumn As CalculatedColumnFormula = answerTableColumnsList(i).CalculatedColumnFormula

            ' A column with no formula in the answer must have none in the work either; a formula
            ' present on only one side fails.
            If answerTableColumnsList(i).CalculatedColumnFormula Is Nothing Then
                If Not workTableColumnsList(i).CalculatedColumnFormula Is Nothing Then
                    Return False
                End If
            Else
                If workTableColumnsList(i).CalculatedColumnFormula Is Nothing Then
                    Return False
                End If

                Dim workStr = workColumn.InnerText
                Dim answerStr = answerColumn.InnerText

                If workStr = answerStr Then
                    Continue For
                ElseIf ExpectedFormulaList.Contains(workStr) Then
                    Continue For
                Else
                    Return False
                End If
            End If
        Next

        Return True
    End Function

End Class
