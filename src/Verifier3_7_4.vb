' Checks the merged block J3:K4 on the 勤務管理 sheet and the formatting and formula of its top-left
' cell J3 against the answer workbook. Once the merge is found, J3 goes through alignment, cell
' style with an accepted currency format, font size, fill and font color. Last, its formula must
' be $K$40, and the first mismatch returns False. VerifyInner finds the work sheet by name.
' VerifyRealInner uses the work sheet at index 0 and looks up only the answer sheet by name, then
' runs the same sequence.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_4
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "勤務管理"

    ' 確認対象セル範囲
    Private Const TargetMergeCell As String = "J3:K4"

    ' 確認対象シートインデックス
    Private Const TargetRealSheetindex As Integer = 0

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Below, row 3 is paired with column J either as a column number or as the letter J,
        ' depending on which overload each check takes. Both forms address cell J3.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' F3セルと異なりセルの書式のみで知ったほうが良い
        Dim wDocMerge As DocumentFormat.OpenXml.Spreadsheet.MergeCell = WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell)
        ' Without the J3:K4 merge the method stops before any of J3's formatting is examined.
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■[勤務管理] シートの [J3] セルの内容が他のシートのセルにリンクされている。
        ' ※「リンク」の解釈方法


        Dim wDocStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = WorkDocument.GetCellStyle(workSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"))
        Dim aDocStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = WorkDocument.GetCellStyle(answerSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"))

        '■■■１．セルに書式を設定する ※[完成品]の書式を用いて検証する
        '   ・押下互換のため [J3] セル
        '・（要注意）
        '       ・完成品との比較
        '           ・「¥」付きカンマスタイル
        '           ・「13」ポイント
        '           ・「黄色」
        '           ・「白、背景1」
        '           ・「$K$40」を参照
        '           ・「=$K$40」
        '           ・すべて参照しているならば、マーク
        '       ・[書式]の一致(情報割り当て後に内部処理)
        '           ・ユーザー定義と組み込みの一致をそれぞれ行う

        If Not IsSameCellAlignment(workSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), answerSheetIndex) Then
            Return False
        End If

        ' 23ポイント　通貨
        '            「¥～」
        '            ユーザーが指定した書式と完成品の書式が一致すること
        ' ○2.5ポイント　表示形式
        '          ・ユーザーの指定した書式が組込(通貨)と等しいものを含むこと：IsSameCellStyleの条件を割り当てる
        If Not IsSameCellStyle(workSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), answerSheetIndex,
                               New List(Of String)({"""¥""#,##0_);[Red]\(""¥""#,##0\)"}), False) Then
            ' The accepted format in this call is written with doubled quotes, which VB reads as
            ' single quote characters. So the format text is "¥"#,##0_);[Red]\("¥"#,##0\): yen
            ' with thousands separators, and negatives in red parentheses.
            Return False
        End If

        ' 26.5ポイント　文字列
        '            13ポイント
        If Not IsSameCellFontSize(workSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), answerSheetIndex) Then
            Return False
        End If
        ' 11ポイント　色
        '            ・黄
        '完成品に対しての比較
        If Not IsSameCellFill(workSheetIndex, 3, "J", answerSheetIndex) Then
            Return False
        End If
        ' 12ポイント　色
        '            ・白、背景1
        '完成品に対しての比較
        If Not IsSameCellFontColor(workSheetIndex, 3, "J", answerSheetIndex) Then
            Return False
        End If
        ' 17ポイント　数式
        '            $K$40を参照していること
        If Not IsSameFormulaA1(workSheetIndex, 3, "J", answerSheetIndex,
                               New List(Of String)({"$K$40"})) Then
            ' The accepted formula in this call is the bare text $K$40, because SpreadsheetML
            ' stores cell formulas without the leading equals sign. A formula such as K40 without
            ' the dollar signs is not in the list.
            Return False
        End If


        ' Reached only after the merge and all six J3 checks succeed.
        Return True

    End Function

    ''' <summary>
    ''' 実機確認を行います
    ''' </summary>
    ''' <returns>実機確認の結果</returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        ' シートの取得
        Dim aSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' F3セルと異なりセルの書式のみで知ったほうが良い
        Dim wDocMerge As DocumentFormat.OpenXml.Spreadsheet.MergeCell = WorkDocument.GetMergeCell(TargetRealSheetindex, TargetMergeCell)
        ' Here the merge is read from the work sheet at TargetRealSheetindex, index 0, whatever it
        ' is named, while the answer sheet is still found by name.
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■[勤務管理] シートの [J3] セルの内容が他のシートのセルにリンクされている。
        ' ※「リンク」の解釈方法


        Dim wDocStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = WorkDocument.GetCellStyle(TargetRealSheetindex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"))
        Dim aDocStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = WorkDocument.GetCellStyle(aSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"))

        '■■■１．セルに書式を設定する ※[完成品]の書式を用いて検証する
        '   ・押下互換のため [J3] セル
        '・（要注意）
        '       ・完成品との比較
        '           ・「¥」付きカンマスタイル
        '           ・「13」ポイント
        '           ・「黄色」
        '           ・「白、背景1」
        '           ・「$K$40」を参照
        '           ・「=$K$40」
        '           ・すべて参照しているならば、マーク
        '       ・[書式]の一致(情報割り当て後に内部処理)
        '           ・ユーザー定義と組み込みの一致をそれぞれ行う

        If Not IsSameCellAlignment(TargetRealSheetindex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), aSheetIndex) Then
            Return False
        End If

        ' 23ポイント　通貨
        '            「¥～」
        '            ユーザーが指定した書式と完成品の書式が一致すること
        ' ○2.5ポイント　表示形式
        '          ・ユーザーの指定した書式が組込(通貨)と等しいものを含むこと：IsSameCellStyleの条件を割り当てる
        If Not IsSameCellStyle(TargetRealSheetindex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), aSheetIndex,
                               New List(Of String)({"""¥""#,##0_);[Red]\(""¥""#,##0\)"}), False) Then
            Return False
        End If

        ' 26.5ポイント　文字列
        '            13ポイント
        If Not IsSameCellFontSize(TargetRealSheetindex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("J"), aSheetIndex) Then
            Return False
        End If
        ' 11ポイント　色
        '            ・黄
        '完成品に対しての比較
        If Not IsSameCellFill(TargetRealSheetindex, 3, "J", aSheetIndex) Then
            Return False
        End If
        ' 12ポイント　色
        '            ・白、背景1
        '完成品に対しての比較
        If Not IsSameCellFontColor(TargetRealSheetindex, 3, "J", aSheetIndex) Then
            Return False
        End If
        ' 17ポイント　数式
        '            $K$40を参照していること
        If Not IsSameFormulaA1(TargetRealSheetindex, 3, "J", aSheetIndex,
                               New List(Of String)({"$K$40"})) Then
            Return False
        End If


        Return True

    End Function
End Class
