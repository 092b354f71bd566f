' Compares the formulas in I3 through I61 of the target sheet with the answer workbook, one row at
' a time. It returns False at the first row whose formula differs, and True only when all 59 rows
' match.
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-6-3の検証
''' </summary>
Public Class Verifier5_6_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' I3:I61の数式確認
        For row As Integer = 3 To 61
            If IsSameFormulaA1(sheetIndex, row, "I", answerSheetIndex, Nothing) = False _
                Then Return False
        Next row

        Return True
    End Function
End Class
