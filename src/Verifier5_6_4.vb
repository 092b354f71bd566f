' Checks the window split on the target sheet by reading the worksheet XML directly. The first
' sheet view of the working sheet must have a pane in which VerticalSplit is set and
' HorizontalSplit is not. That pane's TopLeftCell must also equal the one in the answer sheet's
' first view.
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-6-4の検証
''' </summary>
Public Class Verifier5_6_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"
    Private Const AllowSplitRange As Integer = 100

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' ワークシート取得
        Dim workWorksheet As Worksheet = WorkDocument.GetWorkSheetPart(sheetIndex).Worksheet
        Dim answerWorksheet As Worksheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet

        ' 解答と作業中シートビュー取得
        Dim workSheetViews As SheetViews = workWorksheet.SheetViews
        Dim answerSheetViews As SheetViews = answerWorksheet.SheetViews

        ' 解答と作業中シートビュー取得
        Dim workSheetView As SheetView = workSheetViews.Elements(Of SheetView)().FirstOrDefault()
        Dim answerSheetView As SheetView = answerSheetViews.Elements(Of SheetView)().FirstOrDefault()

        ' シートビュー確認
        If workSheetView Is Nothing Then Return False

        ' ペインの有無チェック
        If workSheetView.Pane Is Nothing Then Return False

        ' 縦分割枠の有無チェック
        If workSheetView.Pane.VerticalSplit Is Nothing Then Return False
        ' 水平分割枠がない
        If Not workSheetView.Pane.HorizontalSplit Is Nothing Then Return False

        ' 左上セルの位置の検証
        If Me.IsSameVal_OpenXmlSimpleType(workSheetView.Pane.TopLeftCell, answerSheetView.Pane.TopLeftCell, Nothing) = False Then Return False

        Return True
    End Function
End Class
