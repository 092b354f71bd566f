' Checks the six cells J4:K6 on the target sheet against the answer workbook, requiring both the
' same text and the same full cell style in each.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_7_2
    Inherits AbstractSpreadsheetVerifier

#Region "定数"
    Const TargetSheetName As String = "セール商品リスト"

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        Dim startColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("J")
        Dim endColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("K")

        ' Walks column J and then column K, rows 4 to 6 in each. The text check runs first, so a
        ' cell with the wrong text fails before its style is read.
        For columnNumber As Integer = startColumnNumber To endColumnNumber

            For rowNumber As Integer = 4 To 6

                If Not IsSameString(sheetIndex, answerSheetIndex, rowNumber, columnNumber, SheetIndexType.Separate) Then
                    Return False
                End If

                Dim cellStyle = WorkDocument.GetCellStyle(sheetIndex, rowNumber, columnNumber)
                Dim answerCellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowNumber, columnNumber)

                If Not IsSameCellStyleFull(cellStyle, answerCellStyle) Then
                    Return False
                End If
            Next

        Next

        Return True
    End Function

End Class
