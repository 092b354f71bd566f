Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-6-1の検証
''' </summary>
Public Class Verifier5_6_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' The sheet name must match exactly in both workbooks, since both indexes are looked up by
    ''' it.
    ''' </summary>
    Private Const TargetSheetName As String = "セール商品リスト"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A～Iの列幅がすべて同じならばOK
        For col As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("I")
            ' A tolerance of 0.25 applies to each width in columns A through I, and the first
            ' column outside it fails the whole check.
            If IsSameColumnWidth(sheetIndex, answerSheetIndex, col, 0.25) = False Then
                Return False
            End If
        Next

        ' B2セルの値が等しければOK
        If IsSameString(TargetSheetName, 2, "B") = False _
            Then Return False

        ' A3:G25の値がすべて等しければOK
        If IsSameString(sheetIndex, answerSheetIndex, 3, "A", 25, "G", SheetIndexType.Index) = False _
            Then Return False

        ' Reached only when the widths, B2 and every cell in A3:G25 match the answer.
        Return True
    End Function
End Class
