' Passes when the work workbook has as many sheets as the answer workbook and contains a sheet
' named 勤務管理. Other sheet names and the order of sheets are not compared.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_1
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "勤務管理"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シート数の確認は個数で良い
        If WorkDocument.GetSheets().Count() <> AnswerDocument.GetSheets().Count() Then
            Return False
        End If

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)

        If 0 > workSheetIndex Then
            Return False
        End If

        Return True
    End Function
End Class
