' Compares text, wrap-text setting and alignment on the target sheet with the answer workbook in
' two blocks. The first block covers rows 5 to 7 in columns C to G. The second covers row 6 in
' columns A, B and H. Within each column the checks run in a fixed order, and the first difference
' returns False.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Filled on first access and then shared by every instance. The lists are never changed
    ''' afterwards.
    ''' </summary>
    Private Shared _checkColumnList As List(Of String)
    Private Shared _ngCheckColumnList As List(Of String)

    Private Const TargetSheetName As String = "クーポンコード発行用"

    ''' <summary>
    ''' Columns C to G are checked on all three rows, 5, 6 and 7.
    ''' </summary>
    Private Shared ReadOnly Property CheckColumnList() As List(Of String)
        Get
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)()
                _checkColumnList.Add("C")
                _checkColumnList.Add("D")
                _checkColumnList.Add("E")
                _checkColumnList.Add("F")
                _checkColumnList.Add("G")
            End If
            Return _checkColumnList
        End Get
    End Property

    ''' <summary>
    ''' Columns A, B and H are checked only on row 6, in the second loop.
    ''' </summary>
    Private Shared ReadOnly Property NgCheckColumnList() As List(Of String)
        Get
            If _ngCheckColumnList Is Nothing Then
                _ngCheckColumnList = New List(Of String)()
                _ngCheckColumnList.Add("A")
                _ngCheckColumnList.Add("B")
                _ngCheckColumnList.Add("H")
            End If
            Return _ngCheckColumnList
        End Get
    End Property

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        ' For each column, the text of all three rows is compared first, then wrap text, then
        ' alignment. That is at most 5 columns × 3 rows × 3 checks = 45 comparisons.
        Const vRow1 = 5
        Const vRow2 = 6
        Const vRow3 = 7

        For Each vCol As String In CheckColumnList
            If Not IsSameString(sheetIndex, answerSheetIndex, vRow1, vCol) Then
                Return False
            End If

            If Not IsSameString(sheetIndex, answerSheetIndex, vRow2, vCol) Then
                Return False
            End If

            If Not IsSameString(sheetIndex, answerSheetIndex, vRow3, vCol) Then
                Return False
            End If

            If Not IsSameCellWrapText(sheetIndex, vRow1, vCol, answerSheetIndex) Then
                Return False
            End If

            If Not IsSameCellWrapText(sheetIndex, vRow2, vCol, answerSheetIndex) Then
                Return False
            End If

            If Not IsSameCellWrapText(sheetIndex, vRow3, vCol, answerSheetIndex) Then
                Return False
            End If

            If Not IsSameCellAlignment(sheetIndex, vRow1, vCol, answerSheetIndex) Then
                Return False
            End If

            If Not IsSameCellAlignment(sheetIndex, vRow2, vCol, answerSheetIndex) Then
                Return False
            End If

            If Not IsSameCellAlignment(sheetIndex, vRow3, vCol, answerSheetIndex) Then
                Return False
            End If

        Next

        ' Together with the first loop this covers the whole of A6:H6: 5 + 3 = 8 cells of row 6.
        For Each ngCheckColumn As String In NgCheckColumnList

            '6行目
            If Not IsSameString(sheetIndex, answerSheetIndex, 6, ngCheckColumn) Then
                Return False
            End If
            If Not IsSameCellWrapText(sheetIndex, 6, ngCheckColumn, answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellAlignment(sheetIndex, 6, ngCheckColumn, answerSheetIndex) Then
                Return False
            End If

        Next

        Return True

    End Function
End Class
