' Checks the number format of the two cells M6 and M7 on the target sheet. Each cell goes to the
' shared style comparison together with the answer workbook's same cell and a list of accepted
' format codes. Every accepted code shows two decimal places and differs only in how negative
' numbers are displayed.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_6_5
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "利用記録"

    Private Shared _expectedNumberFormats As List(Of String)

    ''' <summary>
    ''' Built lazily on first read and held in a shared field, so every instance reuses one list.
    ''' </summary>
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get

            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)

                _expectedNumberFormats.Add("0.00_);\(0.00\)")
                _expectedNumberFormats.Add("0.00_);[Red]\(0.00\)")
                _expectedNumberFormats.Add("0.00_);\(0.00\)")
                _expectedNumberFormats.Add("0.00;[Red]0.00")
                _expectedNumberFormats.Add("0.00_ ;[Red]\-0.00\ ")
                _expectedNumberFormats.Add("0.00;""△ ""0.00")
                _expectedNumberFormats.Add("0.00;""▲ ""0.00")
            End If

            Return _expectedNumberFormats
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If
        Const column = "M"
        Dim columnNumber = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(column)

        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' Only rows 6 and 7 are checked; the first cell that fails the style comparison ends the
        ' check with False.
        For rowNumber As Integer = 6 To 7
            If Not IsSameCellStyle(sheetIndex, rowNumber, columnNumber, answerSheetIndex, ExpectedNumberFormats, False) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
