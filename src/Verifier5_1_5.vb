' Checks the formula in cell B2 of the 銀座売上 sheet by passing row 2, the column number of B and a
' list of accepted formula texts to the inherited IsSameFormulaA1.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 「銀座売上」シートのセル B2 に数式 =申込状況!I2 を入力しているかを検証します。
''' </summary>
Public Class Verifier5_1_5
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名</summary>
    Private Const TargetSheetName As String = "銀座売上"

    ''' <summary>トレース数式リスト</summary>
    Private Shared _expectedFormulaList As List(Of String)
    Private ReadOnly Property ExpectedFormulaList() As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("申込状況!I2")
                _expectedFormulaList.Add("申込状況!$I2")
                _expectedFormulaList.Add("申込状況!I$2")
                _expectedFormulaList.Add("申込状況!$I$2")
            End If

            Return _expectedFormulaList
        End Get
    End Property

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 数式が異なっていた場合、falseを返す。
        If Not Me.IsSameFormulaA1(workSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex, Me.ExpectedFormulaList) Then
            Return False
        End If

        Return True
    End Function
End Class
