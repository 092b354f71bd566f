' Checks that columns I, J and K of the target sheet have the same visibility in the work workbook
' as in the answer workbook. Each column is either hidden in both or shown in both, and the first
' difference fails.
Option Strict On
Option Explicit On

Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"

    Private Shared _checkColumnList As List(Of String)
    ''' <summary>
    ''' Filled on first access and shared afterwards. These three letters are the only columns
    ''' checked.
    ''' </summary>
    Private Shared ReadOnly Property checkColumnList() As List(Of String)
        Get
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)()
                _checkColumnList.Add("I")
                _checkColumnList.Add("J")
                _checkColumnList.Add("K")
            End If

            Return _checkColumnList
        End Get
    End Property


    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then Return False

        For Each columnLetter As String In checkColumnList

            Dim isVisible As Boolean = WorkDocument.IsVisibleColumn(sheetIndex, columnLetter)
            Dim isAnswerVisible As Boolean = AnswerDocument.IsVisibleColumn(answerSheetIndex, columnLetter)

            If Not isVisible = isAnswerVisible Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
