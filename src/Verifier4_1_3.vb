' Checks that cell A3 of the analysis sheet holds the same text and hyperlink as in the answer
' workbook. VerifyInner uses the sheet named 注文数分析 in both workbooks. VerifyRealInner compares
' against the answer's 緑町注文数分析 sheet. In the work workbook it tries that name first, then 注文数分析,
' then the first sheet whose name is not in NotTargetSheetNameList. It fails only when no such
' sheet exists.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_3
    Inherits AbstractSpreadsheetVerifier

    '確認対象シート名
    Private Const TargetSheetName As String = "注文数分析"

    '実機では表の移動が行えないことを考慮して、同名シートを対象としたものは除外するための除外リスト
    Private Const TargetRealSheetName As String = "緑町注文数分析"
    ''' <summary>
    ''' Shared, filled on the first read of NotTargetSheetNameList, and reused by every instance
    ''' afterwards.
    ''' </summary>
    Private Shared _notTargetSheetNameList As List(Of String)

    '実機では表の移動が行えないことを考慮して、同名シートを対象としたものは除外するための例外シート名リスト
    Private ReadOnly Property NotTargetSheetNameList As List(Of String)
        Get
            If _notTargetSheetNameList Is Nothing Then
                _notTargetSheetNameList = New List(Of String)
                _notTargetSheetNameList.Add("緑町注文数")
                _notTargetSheetNameList.Add("中央町注文数")
                Return _notTargetSheetNameList
            End If

            Return _notTargetSheetNameList
        End Get
    End Property

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '■■■シートの存在確認
        If workSheetIndex < 0 Then
            Return False
        End If
        '■別紙2
        'A1. [33]セルに「緑町」と入力されている。
        If Not IsSameString(workSheetIndex, answerSheetIndex, 3, "A", SheetIndexType.Index) Then
            Return False
        End If

        'A2. [33]セルにハイパーリンクが設定されている。
        If Not IsSameCellHyperLink(workSheetIndex, 3, "A", answerSheetIndex) Then
            Return False
        End If

        '＜達成できなかったことを認める基準＞
        ' '（対象項目には含まれないが、置換え要素一覧には記載）
        ' '・[33]セルの文字列が一致すること
        ' '・[33]セルのハイパーリンクが一致すること
        ' ※実機では表の移動が行えないため、確認対象にならない

        ' for式を抜けた時点で正常
        Return True
    End Function

    ''' <summary>
    ''' 実機確認を行います
    ''' </summary>
    ''' <returns>実機確認の結果</returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        ' シートの取得
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetRealSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetRealSheetName)

        'シートの存在確認は不要となる
        If 0 > workSheetIndex Then
            ' First fallback: the sheet name that VerifyInner uses.
            workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)

            ' Second fallback: pick the first name, in GetSheetNames order, that is not excluded.
            ' For a workbook holding 緑町注文数, 中央町注文数 and one other sheet, the other sheet is chosen.
            ' FirstOrDefault returns Nothing when every name is excluded, and IsNullOrEmpty
            ' catches that.
            If 0 > workSheetIndex Then
                '別名での保存（複製を含む）が出来る実機の場合は「注文数分析」が存在する前提となるため、
                '「緑町注文数」と「中央町注文数」以外のシートが存在することを判定する

                'シート名の取得
                Dim orderSheetName As String = WorkDocument.GetSheetNames(). _
                                               FirstOrDefault(Function(s) Not NotTargetSheetNameList.Contains(s))

                '未存在なら不正解、存在なら存在したシートで判定を行わせる
                If String.IsNullOrEmpty(orderSheetName) = True Then
                    Return False
                End If

                workSheetIndex = WorkDocument.GetSheetIndex(orderSheetName)
            End If
        End If

        '■■■[緑町注文数分析] シートの [A3] セルの値が「緑町」である。
        If Not IsSameString(workSheetIndex, answerSheetIndex, 3, "A", SheetIndexType.Index) Then
            Return False
        End If

        ' Whichever work sheet was chosen, the answer index still comes from 緑町注文数分析.
        If Not IsSameCellHyperLink(workSheetIndex, 3, "A", answerSheetIndex) Then
            Return False
        End If


        ' for式を抜けた時点で正常
        Return True
    End Function

End Class
