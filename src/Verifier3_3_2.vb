' Checks the row added at row 33 of the named sheet. Cells A33 to D33 must look the same as in the
' answer workbook, and then each of those four cells' formulas is compared with the answer's. The
' first failing cell returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 1-4 テーブルデータで行を追加する
''' </summary>
Public Class Verifier3_3_2
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "6月分集計"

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

        '' 見た目のチェック
        If Not IsSameString(targetIndexWork, targetIndexAnswer, 33, "A", 33, "D", AbstractSpreadsheetVerifier.SheetIndexType.Separate) Then
            Return False
        End If

        '' 関数チェック
        Dim startColNumWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endColNumWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")
        ' Loops over the four columns A, B, C and D of row 33; no list of alternative formulas is
        ' given to the comparison.
        For colNumWork = startColNumWork To endColNumWork
            If Not IsSameFormulaA1(targetIndexWork, 33, colNumWork, targetIndexAnswer, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
