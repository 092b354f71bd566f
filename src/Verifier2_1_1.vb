' Checks column widths on the target sheet. Columns C, D and H pass when they are flagged as best
' fit, or when their width agrees with the answer's. Columns A, B, E, F and G must not carry the
' flag and must agree with the answer's width. Both column lists are built lazily in shared fields
' and read by the two verification methods.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_1_1
    Inherits AbstractSpreadsheetVerifier

#Region "定数"
    Const TargetSheetName As String = "売上記録"

    Private Shared _bestFitColumns As List(Of String)
    Private Shared ReadOnly Property BestFitColumns As List(Of String)
        Get

            If _bestFitColumns Is Nothing Then
                _bestFitColumns = New List(Of String)

                _bestFitColumns.Add("C")
                _bestFitColumns.Add("D")
                _bestFitColumns.Add("H")
            End If

            Return _bestFitColumns
        End Get
    End Property

    Private Shared _mistakeColumns As List(Of String)
    Private Shared ReadOnly Property MistakeColumns As List(Of String)
        Get

            If _mistakeColumns Is Nothing Then
                _mistakeColumns = New List(Of String)

                _mistakeColumns.Add("A")
                _mistakeColumns.Add("B")
                _mistakeColumns.Add("E")
                _mistakeColumns.Add("F")
                _mistakeColumns.Add("G")
            End If

            Return _mistakeColumns
        End Get
    End Property
#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A column not flagged best fit still passes if IsSameColumnWidth, called with 0.25,
        ' accepts its width against the answer's. So a column sized like the answer's without the
        ' flag is accepted.
        For Each column In BestFitColumns
            If Not WorkDocument.IsBestFitColumn(sheetIndex, column) Then
                If Not IsSameColumnWidth(sheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter(column), 0.25) Then
                    Return False
                End If
            End If
        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Each of these columns fails if it carries the best-fit flag, even when its width would
        ' otherwise match the answer's.
        For Each column In MistakeColumns
            If WorkDocument.IsBestFitColumn(sheetIndex, column) Then
                Return False
            End If

            If Not IsSameColumnWidth(sheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter(column), 0.25) Then
                Return False
            End If
        Next

        Return True

    End Function
End Class
