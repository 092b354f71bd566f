' On the sheet "1月履歴", checks that A1:B2 is merged in the work file and that cells A1, A2, B1 and
' B2 match the answer in cell style and text alignment. VerifyInner walks the columns in
' TargetColumnLetterList. For rows 1 and 2 it calls the inherited IsSameCellStyle and then the
' local IsSameCellAlign. IsSameCellAlign accepts a cell format present on one side only when that
' format does not apply alignment.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "1月履歴"
    Private Const TargetMergeCell As String = "A1:B2"

    ' 設定の検証対象となる列
    Private Shared _targetColumnLetterList As List(Of String)
    ''' <summary>
    ''' The list is built on first read and kept in a Shared field, so every instance reuses the
    ''' same list of A and B.
    ''' </summary>
    Private ReadOnly Property TargetColumnLetterList() As List(Of String)
        Get
            If _targetColumnLetterList Is Nothing Then
                _targetColumnLetterList = New List(Of String)
                _targetColumnLetterList.Add("A")
                _targetColumnLetterList.Add("B")
            End If
            Return _targetColumnLetterList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetSheetIndex < 0 Then
            Return False
        End If

        ' セルの結合
        If WorkDocument.GetMergeCell(targetSheetIndex, TargetMergeCell) Is Nothing Then
            Return False
        End If

        ' 書式設定
        For Each curColLetter As String In TargetColumnLetterList
            ' 列文字列を数値に変換する
            Dim curColIdx As Integer
            curColIdx = SpreadsheetDocument.GetColumnNumberFromLetter(curColLetter)

            ' ある列の行番号1:書式設定の検証
            If Not IsSameCellStyle(targetSheetIndex, 1, curColIdx, answerSheetIndex) Then
                Return False
            End If

            ' ある列の行番号2:書式設定の検証
            If Not IsSameCellStyle(targetSheetIndex, 2, curColIdx, answerSheetIndex) Then
                Return False
            End If

            ' ある列の行番号1:「文字の配置」の検証
            If Not IsSameCellAlign(targetSheetIndex, 1, curColLetter, answerSheetIndex) Then
                Return False
            End If

            ' ある列の行番号2:「文字の配置」の検証
            If Not IsSameCellAlign(targetSheetIndex, 2, curColLetter, answerSheetIndex) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 指定されたシートとセルの文字列のアライメントの設定が解答と一致するか検証します.
    ''' </summary>
    ''' <returns>一致する場合は True</returns>
    Private Function IsSameCellAlign(sheetIndex As Integer, row As Integer, ColumnLetter As String,
                                     answerSheetIndex As Integer) As Boolean
        Dim col As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(ColumnLetter)
        ' -1 marks a sheet that was not found, and either one missing fails.
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then

            ' シートが存在しない場合
            Return False
        Else
            Dim cellFormat As DocumentFormat.OpenXml.Spreadsheet.CellFormat = WorkDocument.GetCellFormat(sheetIndex, row, col, False)
            Dim cellFormat_Answer As DocumentFormat.OpenXml.Spreadsheet.CellFormat = AnswerDocument.GetCellFormat(answerSheetIndex, row, col, False)

            If (cellFormat Is Nothing) AndAlso
               (cellFormat_Answer Is Nothing) Then
                ' 該当セルの設定が標準状態のときのみ、trueを返す
                Return True
            ElseIf IsExistEither(cellFormat, cellFormat_Answer) Then
                ' タスク実行結果ファイル・解答ファイルのいずれか一方にセル書式の設定が無い場合

                If cellFormat Is Nothing AndAlso
                   (cellFormat_Answer.ApplyAlignment Is Nothing OrElse
                    Not cellFormat_Answer.ApplyAlignment.Value) Then
                    ' 解答ファイルにのみセル書式が設定されていて
                    '（かつ、文字の配置が設定されていない）場合は、正しい回答とする
                    Return True
                ElseIf cellFormat_Answer Is Nothing AndAlso
                       (cellFormat.ApplyAlignment Is Nothing OrElse
                        Not cellFormat.ApplyAlignment.Value) Then
                    ' タスク実行結果ファイルにのみセル書式が設定されていて
                    '（かつ、文字の配置が設定されていない）場合は、正しい回答とする
                    Return True
                Else
                    Return False
                End If
            Else
                ' タスク実行結果ファイルと解答ファイルのセル書式設定を検証する

                ' 配置設定の検証
                If (cellFormat.Alignment Is Nothing) Xor (cellFormat_Answer.Alignment Is Nothing) Then
                    Return False
                End If

                If cellFormat.Alignment IsNot Nothing AndAlso cellFormat_Answer.Alignment IsNot Nothing Then
                    If Not IsSameAlignment(cellFormat.Alignment, cellFormat_Answer.Alignment) Then
                        Return False
                    End If
                End If

            End If

            Return True
        End If
    End Function

End Class
