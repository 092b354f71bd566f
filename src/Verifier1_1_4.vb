' Requires the work workbook to have exactly the answer's sheet names in the same order, and
' checks cell A1 of each sheet by name with IsSameString.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_4
    Inherits AbstractSpreadsheetVerifier

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetNames As List(Of String) = WorkDocument.GetSheetNames()
        Dim answerSheetNames As List(Of String) = AnswerDocument.GetSheetNames()

        '数チェック
        If sheetNames.Count <> answerSheetNames.Count Then
            Return False
        End If

        ' Names are compared position by position, so the same sheets in another order fail. For
        ' example, work [X, Y] against answer [Y, X] fails at index 0.
        For count As Integer = 0 To sheetNames.Count - 1

            'シート名（順序）チェック
            If sheetNames(count) <> answerSheetNames(count) Then
                Return False
            End If

            If Not IsSameString(sheetNames(count), 1, "A") Then
                Return False
            End If
        Next

        Return True


    End Function
End Class
