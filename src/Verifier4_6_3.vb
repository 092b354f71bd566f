' Checks that one cell on the target sheet holds a COUNTIF formula over the named price range. It
' looks up the sheet in both the work and answer documents, then hands the comparison, with a list
' of accepted formulas, to the base class.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "物件分析"

    Private Shared _expectedFormulaList As List(Of String)

    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            ' The list is built on first access and kept in a Shared field, so every instance of
            ' this verifier reuses the same list.
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("COUNTIF(価格_万円,""<=3000"")")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If Not IsSameFormulaA1(workSheetIndex, 6, "A", answerSheetIndex,
                             ExpectedFormulaList) Then
            Return False
        End If

        Return True
    End Function

End Class
