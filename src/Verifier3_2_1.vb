''' <summary>
''' 3_2_1 「年代別」シートのセル【A1】にセル参照の誤りを示すエラー値が表示されていますが、基本的な知識を使用して原因を見つけて修正し、「1980年代の売上」が表示されるようにしてください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_1
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "年代別"

    Protected Overrides Function VerifyInner() As Boolean

        'シートのインデックスを取得
        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        If index < 0 Then Return False

        'フォントチェック
        Dim startRow = 1
        ' Start and end column are both A, so the inner loop runs once per row and the style check
        ' covers A1:A6, six cells.
        Const Value As String = "A"
        Dim endRow = 6
        For row = startRow To endRow
            Dim column = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(Value)
            Dim endColumn = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(Value)
            For col = column To endColumn

                Dim cellStyle = MyBase.WorkDocument.GetCellStyle(index, row, col)
                Dim answerCellStyle = MyBase.AnswerDocument.GetCellStyle(answerIndex, row, col)

                If IsSameCellStyleFull(cellStyle, answerCellStyle) = False Then Return False
            Next

        Next

        ' After the styles, the text of A1:A6 must also match the answer, so a corrected reference
        ' that produces a different label still fails.
        If MyBase.IsSameString(index, answerIndex, 1, "A", 6, "A", SheetIndexType.Index) = False Then Return False

        Return True

    End Function

End Class
