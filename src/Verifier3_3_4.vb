' Checks that the first table on the named sheet has the same autofilter and slicer item settings
' as the answer workbook's first table on that sheet, handing the comparison to
' IsSameTableAutoFilter.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 1-6 オートフィルター/スライサーを設定する
''' </summary>
Public Class Verifier3_3_4
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "6月分集計"

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A negative index from GetSheetIndex fails the check; only the work side is tested.
        If targetIndexWork < 0 Then
            Return False
        End If

        '' テーブルを取得
        Dim tableWork As Table = WorkDocument.GetTables(targetIndexWork).FirstOrDefault
        If tableWork Is Nothing Then
            Return False
        End If

        '' オートフィルター、スライサーの項目を設定が指定値と同じであることを確認
        Dim tableAnswer As Table = AnswerDocument.GetTables(targetIndexAnswer).FirstOrDefault()
        If Not IsSameTableAutoFilter(tableWork, tableAnswer, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
