' Verifies column G, rows 4 to 8, of the named sheet. Each cell's formula must match the answer
' workbook or one of four accepted SUMIF spellings that use that row's F cell as the criterion,
' and the cell border must match the answer. A shared list of templates is built once and
' formatted for each row.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 2-1 SUMIFS関数を挿入する
''' </summary>
Public Class Verifier3_4_1
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "営業成績"

    ''' <summary>
    ''' Shared cache, filled on first access and reused by every instance; each template holds {0}
    ''' for the row number.
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                ' The four entries cover every pairing of the [#All] and plain structured
                ' references for the two table columns.
                _expectedFormulaList.Add("SUMIF(テーブル1[[#All],[支店名]],F{0},テーブル1[[#All],[売上金額]])")
                _expectedFormulaList.Add("SUMIF(テーブル1[支店名],F{0},テーブル1[売上金額])")
                _expectedFormulaList.Add("SUMIF(テーブル1[支店名],F{0},テーブル1[[#All],[売上金額]])")
                _expectedFormulaList.Add("SUMIF(テーブル1[[#All],[支店名]],F{0},テーブル1[売上金額])")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        For rowNum = 4 To 8
            Dim formulaList As List(Of String) = New List(Of String)
            For Each f As String In ExpectedFormulaList
                ' For row 5, the second template becomes SUMIF(テーブル1[支店名],F5,テーブル1[売上金額]).
                formulaList.Add(String.Format(f, rowNum))
            Next

            '' 関数チェック
            If Not IsSameFormulaA1(targetIndexWork, rowNum, SpreadsheetDocument.GetColumnNumberFromLetter("G"), targetIndexAnswer, formulaList) Then
                Return False
            End If
            '' セル罫線チェック
            If Not IsSameCellBorder(targetIndexWork, rowNum, SpreadsheetDocument.GetColumnNumberFromLetter("G"), targetIndexAnswer) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
