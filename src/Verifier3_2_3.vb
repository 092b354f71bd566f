''' <summary>
''' 3_2_3 「年代別」シートの列【G】の値が「-10000」より小さい場合に行全体に適用される条件付き書式を範囲【G9:G93】にも適用してください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_3
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "年代別"
    ''' <summary>
    ''' The range the conditional formatting must cover, given as an A1 reference string to the
    ''' comparison helper.
    ''' </summary>
    Private Const TargetAddress As String = "G9:G93"

    Protected Overrides Function VerifyInner() As Boolean

        '対象シート
        Dim index As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work index is guarded; a missing sheet fails before the conditional formatting
        ' is read.
        If index < 0 Then Return False

        '条件付き書式判定
        If MyBase.IsSameConditionalFormatting(index, TargetAddress, answerIndex, Nothing) = False Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Checks the four cells just outside G9:G93: G8 above, F9 to the left, H9 to the right and G94
    ''' below. Each must match the answer's conditional formatting, so a rule stretched past any
    ''' edge shows up as a difference.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        '誤ってクリックしたセルの書式
        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        If index < 0 Then Return False
        '誤ってクリックしたセルの書式
        If Me.IsSameConditionalFormatting(index, "G8", answerIndex, Nothing) = False Then Return False
        If Me.IsSameConditionalFormatting(index, "F9", answerIndex, Nothing) = False Then Return False
        If Me.IsSameConditionalFormatting(index, "H9", answerIndex, Nothing) = False Then Return False
        If Me.IsSameConditionalFormatting(index, "G94", answerIndex, Nothing) = False Then Return False

        Return True

    End Function

End Class
