' Checks that the table at A3:I23 on the 修了テスト成績 sheet carries the expected calculated column in
' its ninth column. VerifyInner finds the table in both workbooks and reads the calculated-column
' formula of each listed column. The answer workbook decides whether such a formula is required at
' all. When the work table has none, or has one whose text is not the accepted structured
' reference, IsSameCellFormulaA1 checks every row's cell formula against COUNTBLANK forms written
' in A1 notation instead. Both lookup lists are Shared and built on first read, so every instance
' reuses them.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_2
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "修了テスト成績"
    Private Const TargetAddress As String = "A3:I23"

    ''' <summary>
    ''' These are A1 forms of the same count, with the row filled in by String.Format. Both column
    ''' orders are accepted, so for row 5 they give COUNTBLANK(F5:G5) and COUNTBLANK(G5:F5).
    ''' </summary>
    Private Const CountBlankFG As String = "COUNTBLANK(F{0}:G{0})"
    Private Const CountBlankGF As String = "COUNTBLANK(G{0}:F{0})"

    ' 想定する計算列の数式
    Private Shared _expectedFormulaList As List(Of String)

    ' 想定する計算列の数式
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            ' Built once, on first read. The text is matched exactly against
            ' CalculatedColumnFormula.InnerText, which holds the formula without a leading equals
            ' sign. Any other spelling of a work column's formula therefore goes to the
            ' cell-by-cell check.
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("COUNTBLANK(テーブル1[[#This Row],[基礎研修]:[応用研修]])")
                Return _expectedFormulaList
            End If

            Return _expectedFormulaList
        End Get
    End Property

    Private Shared _tableColumnLetterList As Dictionary(Of Integer, String)

    ' 計算列が存在する必要がある列
    Private ReadOnly Property TableColumnLetterList As Dictionary(Of Integer, String)
        Get
            ' The key is the zero-based position of the column among the table's TableColumn
            ' elements, and the value is its sheet letter. Because the table starts at column A,
            ' position 8 is the ninth column, I.
            If _tableColumnLetterList Is Nothing Then
                _tableColumnLetterList = New Dictionary(Of Integer, String)
                ' key:テーブル列のインデックス
                ' value:テーブル列のアルファベット
                _tableColumnLetterList.Add(8, "I")
                Return _tableColumnLetterList
            End If

            Return _tableColumnLetterList
        End Get
    End Property

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        '■■■テーブルのセル範囲及び、列数確認
        Dim wDocTable As DocumentFormat.OpenXml.Spreadsheet.Table =
            WorkDocument.GetTables(workSheetIndex).
                FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim aDocTable As DocumentFormat.OpenXml.Spreadsheet.Table =
            AnswerDocument.GetTables(answerSheetIndex).
                FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        ' A work sheet fails here if it has no table whose reference text is exactly A3:I23, so a
        ' table moved or resized to another range is not found.
        If wDocTable Is Nothing Then
            Return False
        End If

        ' Columns are taken in document order so that the dictionary keys can pick the same
        ' position in both tables.
        Dim workTableColumns = wDocTable.TableColumns.Elements(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn)()
        Dim answerTableColumns = aDocTable.TableColumns.Elements(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn)()

        '■■■テーブル下部に集計行が非表示であること
        ' ※2016年4月の改定で未検証項目へ移行

        '■■■計算列が追加されていること
        ' 計算列が移設されていること(と思われるテーブル列が空欄であること)
        For Each kvp As KeyValuePair(Of Integer, String) In TableColumnLetterList
            Dim tableColumnIndex As Integer = kvp.Key

            Dim workCalculatedColumnFormula As CalculatedColumnFormula = workTableColumns(tableColumnIndex).CalculatedColumnFormula
            Dim answerCalculatedColumnFormula As CalculatedColumnFormula = answerTableColumns(tableColumnIndex).CalculatedColumnFormula

            ' The answer table sets the rule. If its column has no calculated formula, neither may
            ' the work column. If it has one, the work column passes with the accepted structured
            ' formula or with A1 formulas that match in every row.
            If answerTableColumns(tableColumnIndex).CalculatedColumnFormula Is Nothing Then
                ' ▲▲▲計算列のカラムであることが求められていない▲▲▲
                If Not workCalculatedColumnFormula Is Nothing Then
                    Return False
                End If
            Else
                ' ▼▼▼計算列のカラムであることが求められている▼▼▼
                If workCalculatedColumnFormula Is Nothing Then
                    ' 想定外の指定事項が設定された
                    If Not IsSameCellFormulaA1(workSheetIndex, tableColumnIndex) Then
                        Return False
                    End If
                Else
                    ' Any other formula text, such as one written with plain cell addresses, still
                    ' passes when every cell of the column holds one of the accepted forms.
                    Dim workFormula As String = workCalculatedColumnFormula.InnerText()
                    ' A1形式での登録が許容されているケースの判定
                    If Not ExpectedFormulaList.Contains(workFormula) Then
                        If Not IsSameCellFormulaA1(workSheetIndex, tableColumnIndex) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Next

        ' for式を抜けた時点で正常
        Return True
    End Function

    ' 想定する数式情報と、A1形式での数式情報が一致するかを返却
    Private Function IsSameCellFormulaA1(workSheetIndex As Integer, tableColumnIndex As Integer) As Boolean
        ' 計算列のアルファベットを取得
        ' ★★★列アルファベットからテーブル列の数値への変換メソッドは存在せんのか★★★
        Dim columnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(TableColumnLetterList(tableColumnIndex))

        ' A1形式で検討すべき数式へ書き換え

        ' テーブル移行後の行-3行目の表記を許容
        For rowIndex As Integer = 3 To 23
            ' The list is rebuilt for each row because the A1 forms contain the row number. It
            ' always starts with the structured reference, so a cell holding that text also
            ' passes.
            Dim expectedFmlaList As List(Of String) = New List(Of String)

            ' テーブル自体が正常に移行したものであると仮定し、A1形式の表記を追加する。
            For Each countblank As String In ExpectedFormulaList
                expectedFmlaList.Add(countblank)
            Next

            expectedFmlaList.Add(String.Format(CountBlankFG, rowIndex))
            expectedFmlaList.Add(String.Format(CountBlankGF, rowIndex))

            ' Only the work sheet, the row, column I's number and the accepted list are passed.
            ' The first row from 3 to 23 whose formula is not in the list ends the loop with
            ' False.
            If Not IsSameFormulaA1(
                    workSheetIndex,
                    rowIndex,
                    columnIndex,
                    expectedFmlaList,
                    SheetIndexType.Index) Then
                ' A1形式とセル番地形式のどちらでも一致していない
                Return False
            End If
        Next rowIndex

        Return True
    End Function

End Class
