Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_5_5
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Both the work and answer documents are looked up by this sheet name.
    ''' </summary>
    Private Const TargetSheetName As String = "最高売上分析"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work index is tested, and a negative value fails the check before any worksheet
        ' part is fetched.
        If workIndex < 0 Then Return False

        Dim ws As Worksheet = WorkDocument.GetWorkSheetPart(workIndex).Worksheet
        Dim answerWs As Worksheet = AnswerDocument.GetWorkSheetPart(answerIndex).Worksheet
        Dim workSheetViews As SheetViews = ws.SheetViews
        Dim answerSheetViews As SheetViews = answerWs.SheetViews

        ' Count is the number of child sheet views. A different count fails before only the first
        ' view of each sheet is compared.
        If workSheetViews.Count <> answerSheetViews.Count Then
            Return False
        End If

        ' FirstOrDefault takes the first SheetView child in document order, so any further views
        ' are covered only by the count test above.
        Dim workSheetView As SheetView = workSheetViews.Elements(Of SheetView).FirstOrDefault
        Dim answerSheetView As SheetView = answerSheetViews.Elements(Of SheetView).FirstOrDefault

        ' シートの数式表示の設定を確認
        If Not IsSameVal_OpenXmlSimpleType(workSheetView.ShowFormulas, answerSheetView.ShowFormulas) Then
            Return False
        End If

        ' Reaching here means the view counts and the first views' formula display settings agree.
        Return True
    End Function
End Class
