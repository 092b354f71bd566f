' Checks both the formula and the formatting of cells E3:E24 on the 修了テスト成績 sheet. For each row,
' the code fills the row number into a shared list of ten formula templates and passes the result
' to IsSameFormulaA1. It then compares the cell's alignment, style, font size, fill and font color
' with the answer cell. The first row that fails any of these ends the check with False.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 「修了テスト成績」シートのセル E3:E24 にピボットテーブルで求められた「復習要否」を算出した数式が入力されているかを検証します。
''' </summary>
Public Class Verifier5_2_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名</summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>トレース数式リスト</summary>
    Private Shared _expectedFormulaList As List(Of String)
    ''' <summary>
    ''' The templates use {0} for the row number. They cover both operand orders, with and without
    ''' parentheses around the sum, and both the &gt;=140 test with 合格 first and the &lt;140 test
    ''' with the results swapped. The last two are the SUM(B:C) form of each test, giving 2×2×2 plus
    ''' 2 entries.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList() As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("IF((B{0}+C{0})>=140,""合格"",""再試"")")
                _expectedFormulaList.Add("IF((C{0}+B{0})>=140,""合格"",""再試"")")
                _expectedFormulaList.Add("IF((B{0}+C{0})<140,""再試"",""合格"")")
                _expectedFormulaList.Add("IF((C{0}+B{0})<140,""再試"",""合格"")")
                _expectedFormulaList.Add("IF(B{0}+C{0}>=140,""合格"",""再試"")")
                _expectedFormulaList.Add("IF(C{0}+B{0}>=140,""合格"",""再試"")")
                _expectedFormulaList.Add("IF(B{0}+C{0}<140,""再試"",""合格"")")
                _expectedFormulaList.Add("IF(C{0}+B{0}<140,""再試"",""合格"")")
                _expectedFormulaList.Add("IF(SUM(B{0}:C{0})>=140,""合格"",""再試"")")
                _expectedFormulaList.Add("IF(SUM(B{0}:C{0})<140,""再試"",""合格"")")
            End If

            Return _expectedFormulaList
        End Get
    End Property

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' シートが無かった場合、Falseを返す。
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim columnNumberOfE As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' SUM関数を用いず四則演算で記述された解答のいずれか、またはSUM関数で記述された解答のいずれかに合致していればOK
        ' 不正解の例
        '  =IF(AND(B3>70,C3>70),"合格","再試")
        For rowIndex As Integer = 3 To 24
            ' A fresh list is built for every row. For example, in row 5 the first template
            ' becomes IF((B5+C5)>=140,"合格","再試"), because String.Format fills every {0} and each
            ' doubled quote in the VB literal stands for a single quote.
            Dim formulaList As New List(Of String)
            For Each expectedFormula As String In Me.ExpectedFormulaList
                formulaList.Add(String.Format(expectedFormula, rowIndex))
            Next
            If rowIndex = 3 AndAlso rowIndex = 24 Then
                If Not Me.IsSameFormulaA1(workSheetIndex, rowIndex, columnNumberOfE, answerSheetIndex, Nothing) Then
                    Return False
                End If
            Else
                If Not Me.IsSameFormulaA1(workSheetIndex, rowIndex, columnNumberOfE, answerSheetIndex, formulaList) Then
                    Return False
                End If
            End If

            ' 配置・方向
            If Not Me.IsSameCellAlignment(workSheetIndex, rowIndex, columnNumberOfE, answerSheetIndex) Then
                Return False
            End If
            ' セルのスタイル
            If Not Me.IsSameCellStyle(workSheetIndex, rowIndex, columnNumberOfE, answerSheetIndex) Then
                Return False
            End If

            ' フォントの種類／サイズ
            If Not Me.IsSameCellFontSize(workSheetIndex, rowIndex, columnNumberOfE, answerSheetIndex) Then
                Return False
            End If

            'セルの色／塗りつぶしの比較
            If Not Me.IsSameCellFill(workSheetIndex, rowIndex, "E", answerSheetIndex) Then
                Return False
            End If
            'フォントの色の比較
            If Not Me.IsSameCellFontColor(workSheetIndex, rowIndex, "E", answerSheetIndex) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
