Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
''' <summary>
''' [1-5-50-3] 代替テキストを追加するを検証するクラス
''' </summary>
Public Class Verifier1_5_7
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Name of the sheet holding the chart whose graphic frame must carry alternative text; it is
    ''' looked up by name in both the worked and the answer workbook.
    ''' </summary>
    Private Const TargetSheetNameForGraph As String = "売上集計"
    ''' <summary>
    ''' Name of the sheet holding the table whose alternative text is compared.
    ''' </summary>
    Private Const TargetSheetNameForTable As String = "移動店舗売上集計"
    ''' <summary>
    ''' Only a table whose reference range equals this exact string is compared, so a table placed
    ''' over any other range is ignored.
    ''' </summary>
    Private Const TargetAddress As String = "A2:C14"

    ''' <summary>
    ''' Resolves all four sheet indexes first, then runs the chart check and the table check in
    ''' turn, so the result is True only when both pass.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndexForGraph As Integer = WorkDocument.GetSheetIndex(TargetSheetNameForGraph)
        Dim answerSheetIndexForGraph As Integer = AnswerDocument.GetSheetIndex(TargetSheetNameForGraph)
        Dim workSheetIndexForTable As Integer = WorkDocument.GetSheetIndex(TargetSheetNameForTable)
        Dim answerSheetIndexForTable As Integer = AnswerDocument.GetSheetIndex(TargetSheetNameForTable)

        ' The chart and the table must both carry matching alternative text. The chart is
        ' checked first, and a failure there skips the table.
        If Not IsSameAlternateTextForGraph(workSheetIndexForGraph, answerSheetIndexForGraph) Then
            Return False
        End If

        If Not IsSameAlternateTextForTable(workSheetIndexForTable, answerSheetIndexForTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' グラフに対する代替テキストの内容を設定しているかの検証
    ''' </summary>
    ''' <param name="workSheetIndex">SpreadsheetDocument上のTable用のSheetIndex</param>
    ''' <param name="answerSheetIndex">AnswerBook上のTable用のSheetIndex</param>
    ''' <returns>判定結果</returns>
    Private Function IsSameAlternateTextForGraph(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        'MOS 2013ファイルの場合も相対のパスを用いてGraphicFrameを指定しているため相対パスを用いる
        Dim workTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = WorkDocument.GetTwoCellAncor(workSheetIndex)
        ' The count comparison below requires both sheets to hold the same number of two-cell
        ' anchors, so an extra or missing drawing object on the chart sheet fails the check.
        Dim answerTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = AnswerDocument.GetTwoCellAncor(answerSheetIndex)
        'Twoアンカー要素の個数が一致しない場合
        If workTwoCellAnchors Is Nothing OrElse workTwoCellAnchors.Count <> answerTwoCellAnchors.Count Then
            Return False
        End If
        ' Only the first anchor on each sheet is compared, so the chart must be the first
        ' anchored object.
        Dim workTwoCellAnchor As TwoCellAnchor = workTwoCellAnchors.FirstOrDefault()
        Dim answerTwoCellAnchor As TwoCellAnchor = answerTwoCellAnchors.FirstOrDefault()

        'GraphicFrameを指定
        Dim workGraphicFrame As GraphicFrame = workTwoCellAnchor.Elements(Of GraphicFrame)().FirstOrDefault()
        ' Elements returns only direct children of the anchor, so a graphic frame nested inside a
        ' group shape is not found here.
        Dim answerGraphicFrame As GraphicFrame = answerTwoCellAnchor.Elements(Of GraphicFrame)().FirstOrDefault()

        'GraphicFrame要素が存在しない場合,判定をFalseへ
        If workGraphicFrame Is Nothing Then
            Return False
        End If
        ' The worked frame is known to exist at this point, and the title and description
        ' comparison is handed to the shared method.
        Return IsSameGraphAltTextTitleOrDescription(workGraphicFrame, answerGraphicFrame)
    End Function

    ''' <summary>
    ''' 代替テキストのタイトルまたは説明要素の内容が一致しているかの検証
    ''' </summary>
    ''' <param name="work">書き込みデータ上のGraphicFrame要素</param>
    ''' <param name="answer">解答データ上のGraphicFrame要素</param>
    ''' <returns>判定結果</returns>
    Protected Function IsSameGraphAltTextTitleOrDescription(work As GraphicFrame, answer As GraphicFrame) As Boolean
        'GraphicFrame要素が存在しない場合はFalse
        If work Is Nothing Then
            Return False
        End If

        'グラフに対する代替テキストは「title」又は「descr」属性（または両方）に値が設定されている事で判断
        Dim workNonVisualGraphicFrameProperties As NonVisualGraphicFrameProperties = work.NonVisualGraphicFrameProperties
        ' The title and descr attributes sit on the NonVisualDrawingProperties (cNvPr) child of
        ' these properties.
        Dim ansNonVisualGraphicFrameProperties As NonVisualGraphicFrameProperties = answer.NonVisualGraphicFrameProperties

        '「title」「descr」属性が書き込みデータと解答データ上でどちらも存在しない場合
        If IsExistEither(workNonVisualGraphicFrameProperties, ansNonVisualGraphicFrameProperties) Then
            Return False
        End If

        '「title」要素かつ内容が解答データと一致している場合
        Dim workTitle As OpenXmlAttribute = workNonVisualGraphicFrameProperties.NonVisualDrawingProperties.GetAttributes().FirstOrDefault(Function(a) a.LocalName.Equals("title"))
        ' OpenXmlAttribute is a structure, so when nothing matches, FirstOrDefault yields an empty
        ' one whose LocalName and Value are Nothing rather than Nothing itself; the checks below
        ' rely on this.
        Dim answerTitle As OpenXmlAttribute = ansNonVisualGraphicFrameProperties.NonVisualDrawingProperties.GetAttributes().FirstOrDefault(Function(a) a.LocalName.Equals("title"))
        Dim workDesc As OpenXmlAttribute = workNonVisualGraphicFrameProperties.NonVisualDrawingProperties.GetAttributes().FirstOrDefault(Function(a) a.LocalName.Equals("descr"))
        Dim answerDesc As OpenXmlAttribute = ansNonVisualGraphicFrameProperties.NonVisualDrawingProperties.GetAttributes().FirstOrDefault(Function(a) a.LocalName.Equals("descr"))

        ' A chart that has neither title nor descr set fails this check.
        If workTitle.Value Is Nothing AndAlso workDesc.Value Is Nothing Then
            ' For example, a worked chart with title "売上グラフ" and no descr passes this check,
            ' because workTitle.Value is not Nothing.
            Return False
        End If

        ' Titles are compared first; for example, a worked title "売上グラフ" matches an answer title
        ' "売上グラフ", while an answer title "売上" makes the check fail.
        If Not IsExistEither(workTitle.LocalName, answerTitle.LocalName) Then
            If Not workTitle.Value.Equals(answerTitle.Value) Then
                Return False
            End If
        ElseIf Not IsExistEither(workDesc.LocalName, answerTitle.LocalName) Then
            ' The description matches the answer's description, or its title when it has none.
            If Not workDesc.Value.Equals(If(answerDesc.Value, answerTitle.Value)) Then
                ' If takes answerDesc.Value unless it is Nothing and falls back to
                ' answerTitle.Value; for example, worked descr "月別売上" passes against an answer
                ' with no descr and title "月別売上".
                Return False
            End If
        Else
            ' Reached when IsExistEither returns True for both the title pair and the description
            ' pair, which fails the chart.
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Table用の代替テキストの内容を設定しているかの検証
    ''' </summary>
    ''' <param name="workSheetIndex">SpreadsheetDocument上のTable用のSheetIndex</param>
    ''' <param name="answerSheetIndex">AnswerBook上のTable用のSheetIndex</param>
    ''' <returns>判定結果</returns>
    Private Function IsSameAlternateTextForTable(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        ' Tableの取得
        Dim workTable As Table = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        ' Reference holds the table's range, such as "A2:C14", and String.Equals makes this an
        ' exact, case-sensitive match.
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        ' Either table may be Nothing when no table spans the target range; the result of
        ' IsSameTableAltText is returned unchanged.
        Return IsSameTableAltText(workTable, answerTable)
    End Function

End Class
