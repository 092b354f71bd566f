' Checks the table on the target sheet whose reference is A3:D23. The working table must exist and
' share the answer table's style. Then, for each column from A to D, the width must be within 0.5
' of the answer's, and every cell in rows 1 through 23 must match in value and formatting.
' VerifyInnerMistake compares only the value of F1. IsSameColumnWidthForPro handles columns that
' have no Column element in one or both sheets.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-7-3の検証
''' </summary>
Public Class Verifier5_7_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "成績下位者"
    Private Const TargetAddress As String = "A3:D23"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' テーブル
        Dim workTables As List(Of Table) = WorkDocument.GetTables(sheetIndex)
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If workTable Is Nothing Then Return False
        If Me.IsSameTableStyle(workTable, answerTable) = False Then Return False

        ' A:Dまでの列幅
        For col As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("D")

            ' 列幅
            If IsSameColumnWidthForPro(sheetIndex, answerSheetIndex, col, 0.5) = False Then Return False

            ' 値と表示形式
            For row As Integer = 1 To 23
                ' A1:D23
                If IsSameString(TargetSheetName, row, col) = False _
                    Then Return False

                ' 表示形式
                If IsSameCellFormat(sheetIndex, answerSheetIndex, row, col) = False _
                    Then Return False
            Next
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        If IsSameString(TargetSheetName, 1, "F") = False _
            Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Alignment, fill, style, font size and font color are compared in turn, and then the full
    ''' CellStyle objects are compared. The first mismatch returns False.
    ''' </summary>
    Private Function IsSameCellFormat(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Boolean
        Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

        If IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False
        If IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) = False Then Return False

        If IsSameCellStyleFull(workCellStyle, answerCellStyle) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Decides whether column col has the same width in both sheets, within allowRange. allowRange
    ''' defaults to 0.25, but this file calls the method with 0.5. The method fails early when the
    ''' answer hides the column but the working sheet shows it.
    ''' </summary>
    Private Function IsSameColumnWidthForPro(ByVal sheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal col As Integer, Optional ByVal allowRange As Double = 0.25) As Boolean
        ' 列
        Dim workColumn As Column = WorkDocument.GetColumn(sheetIndex, col)
        Dim answerColumn As Column = AnswerDocument.GetColumn(answerSheetIndex, col)

        ' 両方の列にも幅がない場合
        If workColumn Is Nothing AndAlso answerColumn Is Nothing Then Return True

        ' 列名→用意側で非表示、作成側で表示の場合、エラー
        Dim colLetter As String = SpreadsheetDocument.GetColumnLetterFromNumber(col)
        ' The column letter is needed here because visibility is queried by letter, while
        ' GetColumn takes the number.
        If AnswerDocument.IsVisibleColumn(answerSheetIndex, colLetter) = False AndAlso WorkDocument.IsVisibleColumn(sheetIndex, colLetter) = True Then Return False

        ' 片方の列に幅がある場合、用意側の標準幅と同じかどうか調べる
        If (answerColumn Is Nothing) Xor (workColumn Is Nothing) Then ' AとBの排他的論理和 : https://msdn.microsoft.com/ja-jp/library/35xe2t76(v=vs.71).aspx
            Dim currentWidth As Double = WorkOfficeDocument.Worksheet(sheetIndex + 1).Column(col).Width
            Dim answerWidth As Double = AnswerOfficeDocument.Worksheet(answerSheetIndex + 1).Column(col).Width
            ' Example: with an answer width of 10 and allowRange of 0.5, any working width from
            ' 9.5 to 10.5 inclusive is accepted.
            Return answerWidth - allowRange <= currentWidth AndAlso currentWidth <= answerWidth + allowRange
        End If

        ' どちらの列にも幅がある場合、その幅間の差が許容範囲内であればOK
        Return IsSameVal_OpenXmlSimpleType(workColumn.Width, answerColumn.Width, allowRange)
    End Function
End Class
