' Checks the title area of the 勤務管理 sheet: A1:D1 must be merged, and cells A1, A2 and E1 must
' match the answer workbook's formatting. VerifyInner looks up the work sheet by name.
' VerifyRealInner always uses the work sheet at index 0 and looks up only the answer sheet by
' name. Both run the same three IsSameCellFormat calls. Each call chains alignment, fill, cell
' style, font size, font color and a full style comparison, and stops at the first mismatch.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_2
    Inherits AbstractSpreadsheetVerifier

    ' 確認対象シート名
    Private Const TargetSheetName As String = "勤務管理"

    ' 確認対象セル範囲
    Private Const TargetMergeCell As String = "A1:D1"

    ' 実機時に使用する、確認対象シートインデックス
    Private Const RealWorkSheetindex As Integer = 0

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' The three IsSameCellFormat calls below pass row 1 with A, row 2 with A, and row 1 with
        ' E, meaning cells A1, A2 and E1. All three use the same answer sheet index.
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■[勤務管理] シートのセル A1 ～ D1 が結合されている。
        Dim wDocMerge As MergeCell = WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell)
        ' Without the A1:D1 merge the method returns before any cell formatting is read.
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■書式の一致
        ' カンマスタイルであること
        ' 13ポイントであること
        If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
            Return False
        End If

        ' 太字であること (※文字の状態)
        ' 日付に「年」と「月」が含まれていること (※ユーザー定義形式)
        ' ☆これで構わない、というか、そこまで判定できん☆
        If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
            Return False
        End If

        ' ※↑同行に統合
        ' A1とE1は比較対象文字情報の完成版の内容のみを条件とする
        ' ただし列のみ指定されていると仮定
        ' テーマ　：テーマの色
        ' ドキュメントの既定のテキスト色を使用してください
        ' ドキュメントの既定のテキスト色が使用されているならば、正となる
        If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("E")) Then
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' 実機確認を行います
    ''' </summary>
    ''' <returns>実機確認の結果</returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        ' シートの取得
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■[勤務管理] シートのセル A1 が結合されている。
        Dim wDocMerge As MergeCell = WorkDocument.GetMergeCell(RealWorkSheetindex, TargetMergeCell)
        ' In this mode the merge is looked up on the work sheet at RealWorkSheetindex, so the
        ' first sheet is judged whatever its name.
        If wDocMerge Is Nothing Then
            Return False
        End If

        '■■■書式の一致
        ' カンマスタイルであること
        ' 13ポイントであること
        If Not IsSameCellFormat(RealWorkSheetindex, answerSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
            Return False
        End If

        ' 太字であること (※文字の状態)
        ' 日付に「年」と「月」が含まれていること (※ユーザー定義形式)
        ' ☆これで構わない、というか、そこまで判定できん☆
        If Not IsSameCellFormat(RealWorkSheetindex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
            Return False
        End If

        ' ※↑同行に統合
        ' A1とE1は比較対象文字情報の完成版の内容のみを条件とする
        ' ただし列のみ指定されていると仮定
        ' テーマ　：テーマの色
        ' ドキュメントの既定のテキスト色を使用してください
        ' ドキュメントの既定のテキスト色が使用されているならば、正となる
        If Not IsSameCellFormat(RealWorkSheetindex, answerSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("E")) Then
            Return False
        End If


        Return True
    End Function

    ' 一致するセルの書式情報かを返却
    Private Function IsSameCellFormat(
        workSheetIndex As Integer,
        answerSheetIndex As Integer,
        rowIndex As Integer,
        columnIndex As Integer) As Boolean

        ' Both styles are read first but used only by the last step, IsSameCellStyleFull. The
        ' checks before it are given indexes instead.
        Dim wDocStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim aDocStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

        '■■■６．セルの配置を設定する
        ' A1, E1
        '   ・対象列の指定 (機能：列名、列記号(英大文字)指定 ※入力=>答=)
        '   ・行・列が不一致　解析対象外の場合、処理を終了
        If Not IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        '■■■７．セルに色を付ける
        ' A1
        '   ・塗りつぶしの色を集計 (機能：単色塗りつぶし集計)
        '   ・不一致の場合　０点（処理終了）
        If Not IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        '■■■８．選択したセルにスタイルを適用する
        ' A1, E1
        '   ・組み込みスタイル(現在使用中のテーマの組み込みスタイルのみを記録)を集計 (機能：組み込みスタイル集計)
        '   ・組のスタイルに対してセル単位で設定(現在使用中のテーマの組み込みスタイルのみを記録)
        '   ・不一致の場合　０点（処理終了）
        ' ※（※要注意）
        ' ユーザー指定のカンマスタイルも検証が可能であること
        ' →要素としてセルスタイルの集計に変更
        ' A1, E1
        '   ・スタイルのスタイル種類の一致を集計(セル単位での設定に対して)
        '   ・OpenXML『スタイルの集計』関数にて実施
        If Not IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        '■■■９．文字列のフォントサイズを変更する
        ' A1
        '   ・１）不一致の場合　０点（処理終了）
        If Not IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        '■■■１１．文字列に色を適用する
        ' A1
        '   ・テーマ カラー (機能：色-単色塗りつぶし集計)
        '   ・テーマの色に存在する色であること (機能：色-テーマの色　集計)
        If Not IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        '■■■「セルの書式設定」ダイアログの全要素比較(テーブル以降評価対象)
        If Not IsSameCellStyleFull(wDocStyle, aDocStyle) Then
            Return False
        End If

        ' Reached only when all six checks agree. Any mismatch returns False earlier, and the
        ' later checks are skipped.
        Return True
    End Function

End Class
