' Compares the block F1:G24 of the test-score sheet with the answer file. It checks the cell
' strings, the widths of columns F and G, and each cell's alignment, style, font size, fill and
' font colour, in that order. The first failing check ends with False.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "修了テスト成績"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetNo As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetNo As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetNo < 0 Then
            Return False
        End If

        ' The answer file's sheet must exist too; -1 marks a sheet that was not found.
        If workSheetNo = -1 OrElse answerSheetNo = -1 Then
            ' シートの存在確認
            Return False
        End If

        ' The arguments 1, "F", 24, "G" span F1:G24, the same block the loop below walks.
        If Not IsSameString(workSheetNo, answerSheetNo,
                            1, "F", 24, "G",
                            SheetIndexType.Answer) Then
            Return False
        End If

        ' 列の幅が解答と異なっていたら失敗
        If Not IsSameColumnWidth(workSheetNo, answerSheetNo, SpreadsheetDocument.GetColumnNumberFromLetter("F"), 0.25) Then
            Return False
        End If
        If Not IsSameColumnWidth(workSheetNo, answerSheetNo, SpreadsheetDocument.GetColumnNumberFromLetter("G"), 0.25) Then
            Return False
        End If

        ' F1～G24の書式を１つずつ検証
        For curColIdx As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("F") To SpreadsheetDocument.GetColumnNumberFromLetter("G")
            For curRowIdx As Integer = 1 To 24
                If Not IsSameCellAlignment(workSheetNo, curRowIdx, curColIdx, answerSheetNo) Then
                    Return False
                End If

                If Not IsSameCellStyle(workSheetNo, curRowIdx, curColIdx, answerSheetNo) Then
                    Return False
                End If

                If Not IsSameCellFontSize(workSheetNo, curRowIdx, curColIdx, answerSheetNo) Then
                    Return False
                End If

                ' The fill and font colour helpers take a column letter, so the loop's number is
                ' converted back.
                If Not IsSameCellFill(workSheetNo, curRowIdx, SpreadsheetDocument.GetColumnLetterFromNumber(curColIdx), answerSheetNo) Then
                    Return False
                End If

                If Not IsSameCellFontColor(workSheetNo, curRowIdx, SpreadsheetDocument.GetColumnLetterFromNumber(curColIdx), answerSheetNo) Then
                    Return False
                End If
            Next curRowIdx
        Next curColIdx

        Return True
    End Function

End Class
