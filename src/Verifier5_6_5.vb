' Passes only when the target sheet in the working workbook is visible. The answer workbook is not
' consulted, so the sheet's visibility state alone decides the result.
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 問題5-6-5の検証
''' </summary>
Public Class Verifier5_6_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "店舗コード"

    Protected Overrides Function VerifyInner() As Boolean
        ' 解答と作業中シート取得
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)

        ' シートが表示されている
        If WorkDocument.IsVisibleSheet(sheetIndex) = False Then Return False

        Return True
    End Function
End Class
