''' <summary>
''' 3_1_5 別ブックにある「2017年エントリー_bp.xlsx」ファイルのシート「2017年秋大会エントリー」をワークブック「2017年秋大会エントリー」のシート「2017年秋大会エントリー」の後にコピーしてください。エントリーの件数は16件です。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_1_5
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "2017年秋大会エントリー"

    Protected Overrides Function VerifyInner() As Boolean


        'シートのインデックスを取得
        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        '再チェック
        If index < 0 Then Return False
        ' The copied sheet must sit at the same index as in the answer, so a copy placed elsewhere
        ' in the tab order fails even with correct content.
        If index <> answerIndex Then Return False
        '各値チェック
        If MyBase.IsSameString(index, answerIndex, 1, "A", 16, "F", SheetIndexType.Index) = False Then Return False
        ' Walks rows 1 to 16 across columns A to F, 96 cells, comparing each cell's full style;
        ' the first mismatch ends the method.
        Dim row As Integer = 1
        Do While row <= 16
            Dim column = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("A")
            Dim endColumn = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F")
            Do While column <= endColumn
                'フォントチェック
                Dim cellStyle = MyBase.WorkDocument.GetCellStyle(index, row, column)
                Dim answerCellStyle = MyBase.AnswerDocument.GetCellStyle(answerIndex, row, column)
                If IsSameCellStyleFull(cellStyle, answerCellStyle) = False Then Return False
                column += 1
            Loop
            row += 1
        Loop


        ' The sub-document key's Name must equal the source file name exactly, compared with
        ' String.Equals, so it is case-sensitive.
        Dim sourceWorkbook As Mos2016.Core.SpreadsheetDocument =
            MyBase.WorkSubDocuments.FirstOrDefault(Function(s) "2017年エントリー_bp.xlsx".Equals(s.Key.Name)).Value
        If sourceWorkbook Is Nothing Then Return False

        'とりあえずシートの存在のみチェック
        If sourceWorkbook.GetSheetNames.Contains(TargetSheetName) = False Then Return False

        ' Besides a match on name, the source workbook only has to still contain a sheet with the
        ' target name; its cells are not compared.
        Return True

    End Function

End Class
