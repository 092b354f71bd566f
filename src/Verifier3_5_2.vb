' Checks that formatting was copied across rows 5 to 49 of the named sheet. VerifyInner compares
' the fill of every cell in columns A to L with the answer workbook. VerifyInnerMistake instead
' compares the style set on each row itself, resolving it in each workbook.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 3-2 セルの書式をコピーする
''' </summary>
Public Class Verifier3_5_2
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "物件一覧"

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

        ' Covers 45 rows by 12 columns, or 540 cells; the first differing fill returns False.
        For rowNumWork = 5 To 49
            Dim startColNumWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
            Dim endColNumWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("L")
            For colNumWork = startColNumWork To endColNumWork
                '' 見た目特に色のチェック
                If Not IsSameCellFill(targetIndexWork, rowNumWork, colNumWork, targetIndexAnswer) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' 間違いパターン用検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetIndexWork < 0 Then
            Return False
        End If

        '' 問題ファイルの行を順にみていき、正解ファイルと同じ書式設定になっているかを確認する。
        For rowNumWork = 5 To 49
            ' Only row-level formatting is examined here; styles on individual cells are not read.
            Dim rowWork As Row = WorkDocument.GetRow(targetIndexWork, rowNumWork)
            Dim rowAnswer As Row = AnswerDocument.GetRow(targetIndexAnswer, rowNumWork)
            '' どちらかだけが書式設定なしならNG
            If rowWork Is Nothing Xor rowAnswer Is Nothing Then
                Return False
            End If
            '' 両方書式設定なしならok
            If rowWork Is Nothing AndAlso rowAnswer Is Nothing Then
                Continue For
            End If
            '' どちらかだけが書式設定なしならNG
            If rowWork.StyleIndex Is Nothing Xor rowAnswer.StyleIndex Is Nothing Then
                Return False
            End If
            '' 両方書式設定なしならok
            If rowWork.StyleIndex Is Nothing And rowAnswer.StyleIndex Is Nothing Then
                Continue For
            End If

            ' Each index is resolved in its own workbook, because the same number can point to
            ' different styles in two files; the resolved styles are then compared in full.
            Dim styleWork As CellStyle = WorkDocument.GetCellStyle(rowWork.StyleIndex)
            Dim styleAnswer As CellStyle = AnswerDocument.GetCellStyle(rowAnswer.StyleIndex)
            If Not IsSameCellStyleFull(styleWork, styleAnswer) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
