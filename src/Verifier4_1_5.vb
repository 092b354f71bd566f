' Requires every work sheet to be set to fit its printout to one page, as read from each sheet's
' SheetProperties and PageSetupProperties. The answer workbook is not consulted.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_5
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        '■■■すべてのシートを１ページで印刷する設定が追加されていること
        Dim wSheets As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Sheet) = WorkDocument.GetSheets()
        ' Sheets are visited by position from 0 to the count minus one. A workbook with no sheets
        ' skips the loop and passes.
        For sheetIndex As Integer = 0 To wSheets.Count - 1 Step 1
            Dim worksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = WorkDocument.GetWorkSheet(sheetIndex)

            ' このシート内での SheetProperties を返す。
            Dim sheetProperties As DocumentFormat.OpenXml.Spreadsheet.SheetProperties = _
                worksheet.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetProperties)().FirstOrDefault()

            If sheetProperties Is Nothing Then
                ' 指定された要素が存在しない場合は失敗
                Return False
            End If

            ' 1ページずつに印刷されること
            If sheetProperties.PageSetupProperties Is Nothing Then Return False
            ' A missing FitToPage attribute counts as a failure, just like an explicit False.
            If sheetProperties.PageSetupProperties.FitToPage Is Nothing OrElse sheetProperties.PageSetupProperties.FitToPage.Value <> True Then Return False
        Next

        Return True

    End Function


End Class
