''' <summary>
''' 3_2_6 「年代別」「分類別」「集計病棟用」シートは前のシートです。「売上報告」シート内の、参照しない値を削除してください。項目のタイトルは削除しないでください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_6
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上報告"

    ''' <summary>
    ''' Shared list built once on first access; its three names are the sheets whose positions
    ''' VerifyInner compares.
    ''' </summary>
    Private Shared _workSheetNameList As List(Of String)
    Private ReadOnly Property WorkSheetNameList As List(Of String)
        Get
            If _workSheetNameList Is Nothing Then
                _workSheetNameList = New List(Of String)
                _workSheetNameList.Add("年代別")
                _workSheetNameList.Add("分類別")
                _workSheetNameList.Add(TargetSheetName)
            End If
            Return _workSheetNameList
        End Get
    End Property

    ''' <summary>
    ''' Passes when both workbooks have the same number of sheets and each listed sheet sits at the
    ''' same index in both; the positions of other sheets are not compared.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        'シート数をチェック
        If MyBase.WorkDocument.GetSheets.Count <> MyBase.AnswerDocument.GetSheets.Count Then Return False

        'シート順をチェック
        For Each sheetName As String In WorkSheetNameList

            Dim workIndex As Integer = MyBase.WorkDocument.GetSheetIndex(sheetName)
            Dim answerIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(sheetName)

            ' A name found in neither workbook gives -1 on both sides, and so passes this
            ' comparison.
            If workIndex <> answerIndex Then Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Fails when the target sheet's SheetData still has any child rows.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim workSheetData As DocumentFormat.OpenXml.Spreadsheet.SheetData =
            MyBase.WorkDocument.GetWorkSheet(index).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetData).FirstOrDefault

        '値が含まれていないことをチェック

        If workSheetData?.HasChildren Then Return False

        ' Reached when SheetData has no children or is absent; with ?., a missing SheetData gives
        ' a Nothing Boolean?, which the If treats as false.
        Return True

    End Function

End Class
