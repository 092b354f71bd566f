''' <summary>
''' 3_1_4 商品分類「トレーナー」の一覧において数式が連動していることを確認してください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_1_4
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    ''' <summary>
    ''' The sheet is found by name in both workbooks, so where it sits in the tab order does not
    ''' matter to this check.
    ''' </summary>
    Private Const TargetSheetName As String = "優勝集計"

    Protected Overrides Function VerifyInner() As Boolean

        '対象のシート
        Dim index As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the submitted workbook has no sheet of this name, so the task
        ' fails before any sheet part is read; only the work side is guarded here.
        If index < 0 Then Return False

        Dim workSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet =
            MyBase.WorkDocument.GetWorkSheetPart(index).Worksheet
        Dim answerSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet =
            MyBase.AnswerDocument.GetWorkSheetPart(answerIndex).Worksheet

        Dim workSheetViews As DocumentFormat.OpenXml.Spreadsheet.SheetViews = workSheet.SheetViews
        Dim answerSheetViews As DocumentFormat.OpenXml.Spreadsheet.SheetViews = answerSheet.SheetViews

        ' VB parses this as (A = B) = False, so it returns False when the two sheets hold a
        ' different number of SheetViews children, e.g. 1 against 2.
        If workSheetViews.Count = answerSheetViews.Count = False Then Return False

        ' Only the first SheetView of each sheet is compared; FirstOrDefault gives Nothing when
        ' the SheetViews element has no view child.
        Dim workSheetView As DocumentFormat.OpenXml.Spreadsheet.SheetView =
            workSheetViews.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetView).FirstOrDefault
        Dim answerSheetView As DocumentFormat.OpenXml.Spreadsheet.SheetView =
            answerSheetViews.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetView).FirstOrDefault

        '2.数式タブ
        '新しい値がセルに表示されているかどうかを確認
        If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.BooleanValue)(
                                               workSheetView.ShowFormulas,
                                               answerSheetView.ShowFormulas, Nothing) = False Then
            ' Reached when the ShowFormulas flag of the first view differs from the answer's, i.e.
            ' formula display is on in one workbook and off in the other.
            Return False
        End If
        ' Passing needs only a matching view count and ShowFormulas flag; no cell values or
        ' formulas are compared.
        Return True
    End Function

End Class
