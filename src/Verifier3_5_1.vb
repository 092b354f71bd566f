' Checks that the formula copied down column K of the named sheet is RIGHT applied to the same
' row's A cell, for rows 6 to 49.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 3-1 数式をコピーする
''' </summary>
Public Class Verifier3_5_1
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "物件一覧"
    Private Const ExpectedFormula As String = "RIGHT(A{0})"

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetIndexWork < 0 Then
            Return False
        End If

        For rowNumWork = 6 To 49
            '' 行ごとに期待する数式を作成して比較する
            Dim formulaList As New List(Of String)({String.Format(ExpectedFormula, rowNumWork)})
            ' This overload takes the column as a letter.
            If Not IsSameFormulaA1(targetIndexWork, rowNumWork, "K", targetIndexAnswer, formulaList) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
