' Checks that the text of every cell in A1:J26 on the target sheet matches the same cell in the
' answer workbook, returning False at the first mismatch.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_7_1
    Inherits AbstractSpreadsheetVerifier

#Region "定数"
    Const TargetSheetName As String = "セール商品リスト"

    Const TargetWord As String = "モカ"

    Const ChangedWord As String = "ブラウン"

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        Dim startColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("J")

        ' Ten columns by 26 rows gives 260 comparisons. Each column number is turned back into its
        ' letter, which is the form passed to IsSameString here.
        For rowNumber As Integer = 1 To 26
            For columnNumber As Integer = startColumnNumber To endColumnNumber

                Dim columnLetter = SpreadsheetDocument.GetColumnLetterFromNumber(columnNumber)
                If Not IsSameString(sheetIndex, answerSheetIndex, rowNumber, columnLetter, SheetIndexType.Separate) Then
                    Return False
                End If
            Next
        Next

        Return True

    End Function

End Class
