' Checks the number format applied to column D, rows 3 to 15, of the target sheet, accepting any
' of a fixed set of two-decimal format codes. The mistake path checks D16 against the answer
' document alone. Both paths look up the sheet in both documents and fail if either sheet is
' missing, before handing each cell to the base class style comparison.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Public Class Verifier4_7_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"

    Private Shared _expectedNumberFormats As List(Of String)

    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            ' The accepted codes cover plain two-decimal display and variants that show negative
            ' values in red, in parentheses, with a minus sign or with a triangle marker. The list
            ' is built once and shared by every instance.
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                _expectedNumberFormats.Add("0.00_")
                _expectedNumberFormats.Add("0.00_")
                _expectedNumberFormats.Add("0.00_);[Red]\(0.00\)")
                _expectedNumberFormats.Add("0.00_);[Red]\(0.00\)")
                _expectedNumberFormats.Add("0.00_);\(0.00\)")
                _expectedNumberFormats.Add("0.00;[Red]0.00")
                _expectedNumberFormats.Add("0.00_ ;[Red]\-0.00\")
                _expectedNumberFormats.Add("0.00;""△ ""0.00")
                _expectedNumberFormats.Add("0.00;""▲ ""0.00")
            End If
            Return _expectedNumberFormats
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim columnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")

        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' Rows 3 through 15 inclusive are 13 cells, and the first mismatch ends the loop.
        For rowIndex As Integer = 3 To 15
            If Not IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex, ExpectedNumberFormats) Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim columnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")

        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' No accepted list is passed for row 16, so that cell is judged only against the answer
        ' cell.
        If Not IsSameCellStyle(workSheetIndex, 16, columnIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

End Class
