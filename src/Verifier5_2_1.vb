' Checks the formulas in F4:F24 of the 研修受講者 sheet row by row against the answer document with
' IsSameFormulaA1, stopping at the first row that differs.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 「研修受講者」シートのセル F4:F24 に修了テストの総計を算出した数式が入力されているかを検証します。 
''' </summary>
Public Class Verifier5_2_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名</summary>
    Private Const TargetSheetName As String = "研修受講者"

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' シートが無かった場合、Falseを返す。
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim columnNumberOfF As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("F")
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' Rows 4 through 24 inclusive (21 cells) are checked. Nothing is passed in the place where
        ' Verifier5_2_3 passes its list of accepted formula texts.
        For rowIndex As Integer = 4 To 24
            If Not Me.IsSameFormulaA1(workSheetIndex, rowIndex, columnNumberOfF, answerSheetIndex, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
