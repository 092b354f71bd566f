' Checks that the workbook's sheets are named and ordered as in the answer workbook. VerifyInner
' first requires both workbooks to have the same sheet count. It then walks a fixed list of eight
' sheet names and requires each name to resolve to the same index in both documents, followed by
' an IsSameString call for that name. The first failure ends the check with False.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' ブックに挿入されている「申込状況」「銀座」「秋葉原」「池袋」「申込人数集計」「銀座売上」「池袋売上」「秋葉原売上」シートが指定の名前、及び順序で整理されているかを検証します。
''' </summary>
Public Class Verifier5_1_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>対象のシート名リスト</summary>
    Private Shared _workSheetNameList As List(Of String)
    ''' <summary>
    ''' The list is built on first access and kept in a Shared field, so every instance reuses one
    ''' list. Each name is checked on its own index, so the list order does not affect the result.
    ''' </summary>
    Private ReadOnly Property WorkSheetNameList() As List(Of String)
        Get
            If _workSheetNameList Is Nothing Then
                _workSheetNameList = New List(Of String)()
                _workSheetNameList.Add("申込状況")
                _workSheetNameList.Add("銀座")
                _workSheetNameList.Add("秋葉原")
                _workSheetNameList.Add("池袋")
                _workSheetNameList.Add("申込人数集計")
                _workSheetNameList.Add("銀座売上")
                _workSheetNameList.Add("池袋売上")
                _workSheetNameList.Add("秋葉原売上")
            End If
            Return _workSheetNameList
        End Get
    End Property

    ' <inheritdoc />
    Protected Overrides Function VerifyInner() As Boolean
        ' 作業シートの数が解答シートの数と異なっていた場合、falseを返す
        If Not WorkDocument.GetSheets().Count = AnswerDocument.GetSheets().Count Then
            Return False
        End If

        For Each sheetName As String In Me.WorkSheetNameList
            Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
            Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(sheetName)

            ' シート順が異なっていた場合、falseを返す
            If Not workSheetIndex = answerSheetIndex Then
                Return False
            End If

            ' シート名が異なっていた場合、falseを返す
            If Not Me.IsSameString(sheetName, 1, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
