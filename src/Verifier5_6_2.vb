' Checks cell F1 on the target sheet in two separate ways. VerifyInner compares the formula in F1
' with the answer, then compares its cell style, passing the list from ExpectedNumberFormats.
' VerifyInnerMistake compares the cell styles of E1, F2 and G1 with the answer and passes no list
' of formats. Both methods look up the sheet in each workbook by the same constant name.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-6-2の検証
''' </summary>
Public Class Verifier5_6_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"

    ''' <summary>
    ''' The field is Shared, so the list is built on first access and then reused by every instance
    ''' of the class.
    ''' </summary>
    Private Shared _expectedNumberFormats As List(Of String)
    Private ReadOnly Property ExpectedNumberFormats() As List(Of String)
        Get
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                ' These seven strings are Excel number format codes given as alternatives. In them
                ' ";" separates the positive and negative sections, "[Red]" colors a section, and
                ' "_)" pads by the width of a parenthesis.
                _expectedNumberFormats.Add("0_);[Red]\(0\)")
                _expectedNumberFormats.Add("0_);\(0\)")
                _expectedNumberFormats.Add("0;[Red]0")
                _expectedNumberFormats.Add("0_")
                _expectedNumberFormats.Add("0_ ;[Red]\-0\")
                _expectedNumberFormats.Add("0;""△ ""0")
                _expectedNumberFormats.Add("0;""▲ ""0")
            End If
            Return _expectedNumberFormats
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 数式の検証
        If IsSameFormulaA1(sheetIndex, 1, "F", answerSheetIndex, Nothing) = False _
            Then Return False

        ' 表示形式の検証
        If Me.IsSameCellStyle(sheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, ExpectedNumberFormats, False) = False Then Return False

        Return True
    End Function


    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Checks the three cells next to F1 (left, below and right) against the answer's styles,
        ' and returns False at the first mismatch.
        If Me.IsSameCellStyle(sheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("E"), answerSheetIndex) = False Then Return False
        If Me.IsSameCellStyle(sheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex) = False Then Return False
        If Me.IsSameCellStyle(sheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("G"), answerSheetIndex) = False Then Return False

        Return True
    End Function
End Class
