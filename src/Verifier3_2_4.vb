''' <summary>
''' 3_2_4 「分類別」シートを表す行が選択されたときにアウトライン記号が表示された第3レベル、第2レベルの詳細行を表示するよう変更してください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_4
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "分類別"
    Private Const TargetArea As String = "A4:I91"
    ''' <summary>
    ''' Fallback sort range, tried only when no sort state is found for TargetArea; a sort over
    ''' either range is accepted.
    ''' </summary>
    Private Const TargetAreaForProfessional As String = "A4:I88"

    Protected Overrides Function VerifyInner() As Boolean

        ' Only the work sheet's index is looked up; it is the one index passed to every helper
        ' below, together with SheetIndexType.Index.
        Dim index As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)

        '折りたたまれている行をチェック
        For i = 3 To 93
            ' Compares the outline state of each row from 3 to 93, 91 rows, so a group expanded or
            ' collapsed differently from the answer fails.
            If MyBase.IsSameOutlineLevel(index, i, False, SheetIndexType.Index) = False Then Return False
        Next


        '上記以外で集計しているセル
        Dim sumRows As New List(Of Integer)
        ' Subtotal and total rows; each is compared cell by cell in the loop below.
        sumRows.Add(31)
        sumRows.Add(65)
        sumRows.Add(69)
        sumRows.Add(92)
        sumRows.Add(93)

        Dim columnF As Integer = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F")
        Dim columnG As Integer = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G")

        For Each rowIndex In sumRows

            'セルチェック(最上位のみ書式以外でチェック)
            For colIndex = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("A") To Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("I")

                ' The Case values are variables, which VB evaluates at run time; column F takes
                ' the first branch and column G the second.
                Select Case colIndex
                    Case columnF
                        If MyBase.IsSameFormulaA1(index, rowIndex, columnF, Nothing, SheetIndexType.Index) = False Then Return False

                    Case columnG
                        If MyBase.IsSameFormulaA1(index, rowIndex, columnG, Nothing, SheetIndexType.Index) = False Then Return False

                    Case Else
                        If MyBase.IsSameString(index, rowIndex, colIndex, SheetIndexType.Index) = False Then Return False

                End Select

            Next

        Next

        '合計行のデータチェック。
        'No.31
        If MyBase.IsSameString(index, 31, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Index) = False Then Return False
        ' For each total row in turn (31, 65, 69, 92, 93), column D is compared as text, and F and
        ' G as A1 formulas.
        If MyBase.IsSameFormulaA1(index, 31, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 31, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G"), Nothing, SheetIndexType.Index) = False Then Return False

        'No.65
        If MyBase.IsSameString(index, 65, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 65, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 65, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G"), Nothing, SheetIndexType.Index) = False Then Return False

        'No.69
        If MyBase.IsSameString(index, 69, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 69, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 69, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G"), Nothing, SheetIndexType.Index) = False Then Return False

        'No.92
        If MyBase.IsSameString(index, 92, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 92, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 92, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G"), Nothing, SheetIndexType.Index) = False Then Return False

        'No.93
        If MyBase.IsSameString(index, 93, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 93, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.Index) = False Then Return False
        If MyBase.IsSameFormulaA1(index, 93, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G"), Nothing, SheetIndexType.Index) = False Then Return False

        '並べ替え条件チェック
        Dim sortState As DocumentFormat.OpenXml.Spreadsheet.SortState =
            MyBase.WorkDocument.GetSortState(index, TargetArea)
        ' The sort state is looked up for A4:I91 first and then for A4:I88; the check fails only
        ' when neither exists.
        If sortState Is Nothing Then
            sortState = MyBase.WorkDocument.GetSortState(index, TargetAreaForProfessional)
            If sortState Is Nothing Then Return False
        End If
        Dim sortConditions As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.SortCondition) = sortState.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SortCondition)()

        ' Exactly one sort key is required, so a multi-level sort fails even when its first key is
        ' right.
        If sortConditions.Count <> 1 Then Return False

        ' The key must have no Descending attribute, which the Open XML schema treats as
        ' ascending, and its reference must start with "D", e.g. "D5:D91".
        If sortConditions.FirstOrDefault(Function(s) s.Descending Is Nothing AndAlso s.Reference.InnerText.StartsWith("D")) Is Nothing Then Return False

        '改ページ条件チェック
        Dim workRowBreaks As DocumentFormat.OpenXml.Spreadsheet.RowBreaks = MyBase.WorkDocument.GetRowBreaks(index)
        Dim answerRowBreaks As DocumentFormat.OpenXml.Spreadsheet.RowBreaks = MyBase.AnswerDocument.GetRowBreaks(index)
        ' The work sheet must have a RowBreaks element; its count attribute is then compared with
        ' the answer's.
        If workRowBreaks Is Nothing Then Return False

        If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                workRowBreaks.Count, answerRowBreaks.Count, Nothing) = False Then Return False

        ' The loop runs k from 0 to Count − 1 using the count attribute, not the element list;
        ' e.g. a Count of 3 compares breaks 0, 1 and 2 in document order by their Id, the row
        ' position of the break.
        For k As Integer = 0 To CInt(workRowBreaks.Count.Value - 1)
            '改ページ位置をチェック
            Dim workBreak As DocumentFormat.OpenXml.Spreadsheet.Break =
                workRowBreaks.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Break).ElementAtOrDefault(k)
            Dim answerBreak As DocumentFormat.OpenXml.Spreadsheet.Break =
                answerRowBreaks.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Break).ElementAtOrDefault(k)
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workBreak.Id, answerBreak.Id, Nothing) = False Then Return False
        Next
        Return True
    End Function

End Class
