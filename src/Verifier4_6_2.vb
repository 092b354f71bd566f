' Checks the formula in cell A3 of one sheet against the answer document. A shared list of
' expected formula texts is passed to the comparison.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "物件分析"

    ''' <summary>
    ''' The list is shared by all instances and created on first access to the property. Both
    ''' entries refer to the same named range, one using COUNT and the other COUNTA.
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)

    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("COUNT(価格_万円)")
                _expectedFormulaList.Add("COUNTA(価格_万円)")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' COUNT関数が使用されており、範囲として「価格_万円」が入力されていることを確認
        ' COUNTA関数が使用されており、範囲として「価格_万円」が入力されていることを確認
        If Not IsSameFormulaA1(workIndex, 3, "A", answerIndex, ExpectedFormulaList) Then Return False

        Return True
    End Function
End Class
