' Checks column L of the 修了テスト成績 sheet in two modes. VerifyInner compares the strings of column L
' from row 1 to row 26 between the work and answer workbooks. VerifyInnerMistake instead passes
' when column L's width matches and the column definitions for L and M are shaped alike. Where
' both workbooks define a column, their BestFit flags must also be equal.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_5
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' The range string check takes a start row and column, then an end row and column, as
        ' Verifier4_1_1 does for A1:I2. So 1, L, 26, L covers L1 through L26.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        '■■■[L25]セルの値が [L26] セルにコピーされている。
        If Not IsSameString(workSheetIndex, answerSheetIndex, 1, "L", 26, "L", SheetIndexType.Index) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' ミスへの配慮有りの判定を行います
    ''' </summary>
    ''' <returns>ミスへの配慮有りの判定結果</returns>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If

        '■別紙2
        '＜達成できなかったことを認める基準＞
        'B1. [35][L:M]の何れかの列の幅が変更されていること
        If Not IsSameColumnWidth(workSheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("L"), 0.25) Then
            Return False
        End If

        'B1-１．[35][L:M]列の幅が自動調整又は既定の幅に一致すること
        Dim wDocCol As Column =
            WorkDocument.GetColumn(workSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("L"))
        Dim aDocCol As Column =
            AnswerDocument.GetColumn(answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("L"))
        ' Xor is True only when exactly one workbook defines the column. If both lack it, the
        ' check moves on. If both have it, the BestFit values are compared next.
        If (wDocCol Is Nothing) Xor (aDocCol Is Nothing) Then
            ' 想定外の列幅構造を検出したため、不一致と判断
            Return False
        End If

        If wDocCol IsNot Nothing AndAlso
           aDocCol IsNot Nothing AndAlso
           Not IsSameVal_OpenXmlSimpleType(wDocCol.BestFit, aDocCol.BestFit, Nothing) Then
            Return False
        End If

        ' Column M gets the same structure and BestFit checks as L. Its width is never passed to
        ' IsSameColumnWidth.
        wDocCol = WorkDocument.GetColumn(workSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("M"))
        aDocCol = AnswerDocument.GetColumn(answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("M"))
        If (wDocCol Is Nothing) Xor (aDocCol Is Nothing) Then
            ' 想定外の列幅構造を検出したため、不一致と判断
            Return False
        End If

        If wDocCol IsNot Nothing AndAlso
           aDocCol IsNot Nothing AndAlso
           Not IsSameVal_OpenXmlSimpleType(wDocCol.BestFit, aDocCol.BestFit, Nothing) Then
            Return False
        End If


        Return True
    End Function

End Class
