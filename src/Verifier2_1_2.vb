Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Passes only when the sheet named by TargetSheetName reads, cell by cell, the same in the work
''' document as in the answer document.
''' </summary>
Public Class Verifier2_1_2
    Inherits AbstractSpreadsheetVerifier

#Region "定数"
    Const TargetSheetName As String = "売上記録"

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative work-sheet index fails verification before any cell is compared.
        If sheetIndex < 0 Then
            Return False
        End If

        ' Rows 3 to 92 across columns A to H, 720 cells in all, must read exactly as in the
        ' answer.
        For rowNumber As Integer = 3 To 92
            For columnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("H")
                ' Separate passes both sheet indexes; the first mismatching cell fails at once.
                If Not IsSameString(sheetIndex, answerSheetIndex, rowNumber, columnNumber, SheetIndexType.Separate) Then
                    Return False
                End If
            Next
        Next

        ' Reached only when every compared cell matched.
        Return True

    End Function

End Class
