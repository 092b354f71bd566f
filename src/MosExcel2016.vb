' Each class compares a learner's work workbook (WorkDocument) with an answer workbook
' (AnswerDocument) for one exercise and returns False at the first difference it finds. Most
' checks locate the same sheet by name in both workbooks and then compare one feature: a ChartEx
' chart's series, data ranges, labels and title; a described picture's rotation and placement; row
' heights; print options; a 3-D bar chart's ranges; chart-sheet headers and footers; comments and
' a workbook privacy flag. Verifier5_5_4 checks for an exported PDF in the user's documents folder
' instead, judging it by file size. The base class AbstractSpreadsheetVerifier supplies the
' documents and the shared comparison helpers.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

'------------------------------------------------------
' ●小テスト / 5-4(ヘッダー・フッターの印刷) / クリエイティブなグラフ
'------------------------------------------------------
Public Class Verifier5_4_4
    Inherits AbstractSpreadsheetVerifier

    ' シート名
    Private Const TargetSheetName As String = "返品理由"

    ' ChartEX XMLのタグ
    Private Const TagCxStrDim As String = "cx:strDim"
    Private Const TagCxNumDim As String = "cx:numDim"

    ''' <summary>
    ''' XmlDocument.GetElementsByTagName matches the qualified name, so these tags only match when
    ''' the part uses the cx and a prefixes exactly as written here.
    ''' </summary>
    Private Const TagCxChartdata As String = "cx:data"
    Private Const TagCxTxData As String = "cx:txData"
    Private Const TagCxFormula As String = "cx:f"

    Private Const TagCxSeries As String = "cx:series"

    Private Const TagAParagraph As String = "a:p"
    Private Const TagARun As String = "a:r"

    ''' <summary>
    ''' The chart-type check in VerifyInner reads this attribute on each cx:series.
    ''' </summary>
    Private Const LayoutId As String = "layoutId"

    ' コンストラクタ
    Sub New()
    End Sub

    ''' <summary>
    ''' Runs the sub-checks in the order of the exercise steps and stops at the first failure. Every
    ''' later step reads the ChartEx parts picked just below, so that choice decides what all of
    ''' them compare.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' Excel作業結果ファイルのシートインデックス
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Excel解答ファイルのシートインデックス
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' グラフが作成されているシートの DrawingsPart を取得する
        Dim drawingsPartOnWork As DocumentFormat.OpenXml.Packaging.DrawingsPart = WorkDocument.GetWorkSheetPart(targetSheetIndexOnWork).DrawingsPart ' 5-4-1
        ' DrawingsPart is Nothing when the sheet holds no drawing, which the next check turns into
        ' a failure for the work file.
        Dim drawingsPartOnAnswer As DocumentFormat.OpenXml.Packaging.DrawingsPart = AnswerDocument.GetWorkSheetPart(targetSheetIndexOnAnswer).DrawingsPart ' 5-4-1

        ' グラフとして作成されている ChartEx.xml ファイルを取得する
        If drawingsPartOnWork Is Nothing Then
            Return False
        End If

        ' The drawing's first related part is treated as the ChartEx part. When the sheet's
        ' drawing has several related parts, their relationship order decides which one is read.
        Dim chartExOnWork As OpenXmlPart = drawingsPartOnWork.Parts.FirstOrDefault().OpenXmlPart ' 5-4-1
        Dim chartExOnAnswer As OpenXmlPart = drawingsPartOnAnswer.Parts.FirstOrDefault().OpenXmlPart ' 5-4-1

        ' グラフの数が同じであることを確認する 5-4-1
        Dim seriesListOnWork As XmlNodeList = Me.GetXmlNodeListByTagName(chartExOnWork, TagCxSeries)
        ' Counting series first ensures that the loop below, which indexes both lists with the
        ' same i, stays in range on the answer list.
        Dim seriesListOnAnswer As XmlNodeList = Me.GetXmlNodeListByTagName(chartExOnAnswer, TagCxSeries)
        If Not seriesListOnWork.Count = seriesListOnAnswer.Count Then
            Return False
        End If

        ' グラフの種類を確認する 5-4-2
        For i As Integer = 0 To seriesListOnWork.Count - 1
            ' Series are paired by document order. A work series with no layoutId fails, and
            ' otherwise the two values must be equal as ordinal strings.
            Dim seriesOnWork = seriesListOnWork(i)
            Dim seriesOnAnswer = seriesListOnAnswer(i)

            If seriesOnWork.Attributes(LayoutId) Is Nothing OrElse Not seriesOnWork.Attributes(LayoutId).Value.Equals(seriesOnAnswer.Attributes(LayoutId).Value) Then
                Return False
            End If
        Next

        ' グラフのデータ範囲が正しく設定されていることを確認する 5-4-3
        Dim workDictionary = Me.GetDefinedNameDictionary(chartExOnWork)
        ' Each dictionary maps a tag name to the text found under that tag. IsSameDefinedname then
        ' resolves those texts as defined names and compares the formulas behind them.
        Dim answerDictionary = Me.GetDefinedNameDictionary(chartExOnAnswer)
        If Not IsSameDefinedname(workDictionary, answerDictionary) Then
            Return False
        End If

        ' グラフのデータラベルが表示されており、教材どおりの書式設定になっていることを確認する 5-4-4
        Dim paragraphsOnWork As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(chartExOnWork, TagAParagraph)
        ' Paragraphs are rebuilt as Drawing.Paragraph objects, but only their number is compared.
        ' Two parts with three paragraphs each pass here even if the paragraph texts or formatting
        ' differ.
        If paragraphsOnWork.Count = 0 Then
            Return False
        End If
        Dim paragraphsOnAnswer As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(chartExOnAnswer, TagAParagraph)
        If Not paragraphsOnWork.Count = paragraphsOnAnswer.Count Then
            Return False
        End If

        ' グラフのタイトルが表示されていることを確認する 5-4-5
        ' 書式に関しては自分で判断
        Dim runsOnWork As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(chartExOnWork, TagARun)
        ' All a:r runs in the part are collected, not only those in the title, so data-label runs
        ' also feed GetGraphTitle. A work part with no runs at all fails before any comparison.
        If runsOnWork.Count = 0 Then
            Return False
        End If

        Dim runsOnAnswer As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(chartExOnAnswer, TagARun)

        ' Graph Title
        Dim workGraphTitle = GetGraphTitle(runsOnWork)
        ' Both strings are every run's text joined without separators in document order. For
        ' example, runs "A" and "B" give "AB", and the titles must then match exactly and
        ' case-sensitively.
        Dim answerGraphTitle = GetGraphTitle(runsOnAnswer)
        If Not workGraphTitle.Equals(answerGraphTitle) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 指定された「タグ名(tagName)」の要素のリストを取得する
    ''' </summary>
    ''' <param name="openXmlPart">ドキュメントパート</param>
    ''' <param name="tagName">タグ名</param>
    ''' <returns>要素のリスト</returns>
    ''' <remarks></remarks>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)

        ' A missing part and a null or empty tag both raise ArgumentNullException, with no
        ' parameter name.
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        ' The part's stream is parsed fresh on every call, so each list reflects the part as
        ' currently saved. The XML is only read, never written back.
        Dim xml As New XmlDocument()
        Using stream = openXmlPart.GetStream()
            xml.Load(stream)
        End Using

        Dim elements As New List(Of T)
        Dim lstNodes As XmlNodeList = xml.GetElementsByTagName(tagName)

        ' コンストラクタに渡す引数の型を指定する
        Dim cInfo As ConstructorInfo = GetType(T).GetConstructor(New Type() {GetType(String)})
        ' T must have a public constructor that takes one String; OpenXML element types accept
        ' their outer XML there. If no such constructor exists, cInfo is Nothing and the first
        ' Invoke throws. With no matching nodes the loop never runs and an empty list is returned.
        For i As Integer = 0 To lstNodes.Count - 1
            Dim node As XmlNode = lstNodes(i)
            ' Each element is a detached copy built from the node's OuterXml, so changing it does
            ' not alter the package.
            elements.Add(CType(cInfo.Invoke(New Object() {node.OuterXml}), T))
        Next

        Return elements

    End Function

    ''' <summary>
    ''' 指定された「タグ名(tagName)」の XmlNodeList を取得する
    ''' </summary>
    ''' <param name="openXmlPart">ドキュメントパート</param>
    ''' <param name="tagName">タグ名</param>
    ''' <returns>XmlNodeList</returns>
    ''' <remarks></remarks>
    Private Function GetXmlNodeListByTagName(openXmlPart As OpenXmlPart, tagName As String) As XmlNodeList

        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        ' Set ChartEx.xml to XmlDocument
        Dim xml As New XmlDocument()
        ' The XmlDocument is fully loaded before the stream closes, so the returned node list can
        ' still be indexed after this method returns.
        Using stream = openXmlPart.GetStream()
            xml.Load(stream)
        End Using

        ' Create XmlNodeList from the 'xml' object
        Dim xmlNodeList As XmlNodeList = xml.GetElementsByTagName(tagName)

        ' Return 
        Return xmlNodeList

    End Function

    ''' <summary>
    ''' Returns a sorted map keyed by tag name: cx:strDim and cx:numDim from the first cx:data, plus
    ''' cx:f from the first cx:txData when one exists.
    ''' </summary>
    Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)
        ' Create a dictionary
        Dim chartExDictionary As New SortedDictionary(Of String, String)

        ' Fill data in dictionary from XmlNodeList
        Dim chartdataList As XmlNodeList
        chartdataList = GetXmlNodeListByTagName(ChartEx, TagCxChartdata)

        ' Only the first cx:data element is read, so the ranges of any later data blocks are never
        ' compared.
        Dim chartdata As XmlNode = chartdataList.Item(0)
        Dim list As XmlNodeList
        ' ChildNodes holds only direct children. InnerText joins all text beneath a dimension
        ' element, so the stored value is whatever text that element holds, not only one formula.
        list = chartdata.ChildNodes

        ' cx:strDim, cx:numDim を Dictionary に追加
        For Each node As XmlNode In list
            Dim val As String = node.Name
            Select Case val
                Case TagCxStrDim
                    ' Dictionary.Add throws ArgumentException on a duplicate key, so a second
                    ' cx:strDim or cx:numDim under the same cx:data stops verification with an
                    ' exception.
                    chartExDictionary.Add(TagCxStrDim, node.InnerText)
                Case TagCxNumDim
                    chartExDictionary.Add(TagCxNumDim, node.InnerText)
            End Select
        Next

        Dim txDataList As XmlNodeList
        txDataList = GetXmlNodeListByTagName(ChartEx, TagCxTxData)
        ' cx:txData may be absent. In that case no cx:f key is added and only the dimension keys
        ' take part in the comparison.
        If txDataList.Count > 0 Then
            Dim txData As XmlNode = txDataList.Item(0)
            Dim list2 As XmlNodeList
            list2 = txData.ChildNodes

            ' cx:f を Dictionary に追加
            For Each node As XmlNode In list2
                Dim val As String = node.Name
                Select Case val
                    Case TagCxFormula
                        chartExDictionary.Add(TagCxFormula, node.InnerText)
                End Select
            Next
        End If

        Return chartExDictionary
    End Function

    ''' <summary>
    ''' 引数として渡された Run のリストから、演算した結果のグラフタイトルを返す
    ''' </summary>
    ''' <param name="runs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGraphTitle(runs As List(Of DocumentFormat.OpenXml.Drawing.Run)) As String

        Dim sb As New StringBuilder()

        ' Runs without a Text child are skipped. An empty list, or runs that all lack text, yields
        ' an empty string.
        For Each run In runs
            If run.Text Is Nothing Then
                Continue For
            End If

            sb.Append(run.Text.InnerText)
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' デファインド名称が同一であることを検証する
    ''' </summary>
    ''' <param name="workDictionary"></param>
    ''' <param name="answerDictionary"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameDefinedname(workDictionary As SortedDictionary(Of String, String), answerDictionary As SortedDictionary(Of String, String)) As Boolean

        ' The sheet indexes are looked up again here because GetDefinedNames is scoped by sheet
        ' index.
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' The loop walks only the work dictionary's keys. A key present only in the answer is
        ' never looked at, so the work side decides which ranges get compared.
        For Each kvpWorkDictionary As KeyValuePair(Of String, String) In workDictionary
            Dim workKeyValue As KeyValuePair(Of String, String) = kvpWorkDictionary
            ' A key that the answer lacks gives Nothing, which the check below stops as it does an
            ' empty value.
            Dim answerVal As String = If(answerDictionary.ContainsKey(workKeyValue.Key), answerDictionary(workKeyValue.Key), Nothing)

            If String.IsNullOrEmpty(answerVal) Then
                Return False
            End If

            Dim workDefinedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName
            Dim answerDefinedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName
            ' Each side's value is used as a defined-name Name, and the defined names are looked
            ' up separately in each workbook. The comparison below is on the names' formula text,
            ' so the names themselves may differ as long as their formulas match.
            workDefinedName = Me.WorkDocument.GetDefinedNames(targetSheetIndexOnWork).FirstOrDefault(Function(d) d.Name.Value.Equals(workKeyValue.Value))
            ' The formula text must match exactly, including $ signs. For example, Sheet!$A$2:$A$7
            ' and Sheet!A2:A7 refer to the same range but fail.
            answerDefinedName = Me.AnswerDocument.GetDefinedNames(targetSheetIndexOnAnswer).FirstOrDefault(Function(d) d.Name.Value.Equals(answerVal))

            ' 数式(※ $ 含む)が一致しているか
            If Not answerDefinedName.Text.Equals(workDefinedName.Text) Then
                Return False
            End If

        Next

        Return True

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / ピクチャの配置
'------------------------------------------------------
Public Class Verifier5_5_1
    Inherits AbstractSpreadsheetVerifier

    ' シート名
    Private Const TargetSheetName As String = "来客数集計"
    '画像の説明
    Private Const TargetDescription As String = "はさみ"

    ' コンストラクタ
    Sub New()
    End Sub

    ''' <summary>
    ''' Finds the picture carrying the expected description in each workbook. The check fails if the
    ''' work workbook has none, and otherwise the two pictures' transforms must agree.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' シートのインデックスを取得する
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 説明が設定されているものを取得する
        Dim twoCellAnchorOnWork As TwoCellAnchor = GetTwoCellAnchorForDescription(WorkDocument, targetSheetIndexOnWork, TargetDescription)
        Dim twoCellAnchorOnAnswer As TwoCellAnchor = GetTwoCellAnchorForDescription(AnswerDocument, targetSheetIndexOnAnswer, TargetDescription)

        ' 画像が存在することを確認する
        If twoCellAnchorOnWork Is Nothing Then
            Return False
        End If

        ' 画像が同じ角度に回転されていることを確認する
        If Not IsSameRotation(twoCellAnchorOnWork, twoCellAnchorOnAnswer) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 説明(画像を選択しプロパティを開くと表示される)が一致するオブジェクトを返す
    ''' </summary>
    ''' <param name="document">SpreadsheetDocument</param>
    ''' <param name="sheetIndex">シートのインデックス</param>
    ''' <param name="description">説明に設定されているテキスト</param>
    ''' <returns>該当のオブジェクト</returns>
    ''' <remarks></remarks>
    Private Function GetTwoCellAnchorForDescription(document As Zalrovan.Mos.Mos2016.Core.SpreadsheetDocument, sheetIndex As Integer, description As String) As TwoCellAnchor

        Dim twoCellAnchors As IEnumerable(Of TwoCellAnchor)
        twoCellAnchors = document.GetTwoCellAncor(sheetIndex, False)

        ' Returns the first anchor that has any NonVisualDrawingProperties descendant whose
        ' Description equals the expected text. Anchors without a description are passed over.
        Return twoCellAnchors.FirstOrDefault(Function(t)
                                                 Dim nonVisualDrawingPropertiesList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualDrawingProperties)
                                                 nonVisualDrawingPropertiesList = t.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualDrawingProperties)()

                                                 Return nonVisualDrawingPropertiesList.FirstOrDefault(Function(n) n.Description IsNot Nothing AndAlso n.Description.Value.Equals(TargetDescription)) IsNot Nothing
                                             End Function)

    End Function

    ''' <summary>
    ''' 同じ角度に回転されていることを検証する
    ''' </summary>
    ''' <param name="workTwoCellAnchor"></param>
    ''' <param name="answerTwoCellAnchor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameRotation(workTwoCellAnchor As TwoCellAnchor, answerTwoCellAnchor As TwoCellAnchor) As Boolean

        ' Elements looks only at a Picture that is a direct child of the anchor, so a picture
        ' nested inside a group is not found here.
        Dim workPicture = workTwoCellAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).FirstOrDefault()
        Dim answerPicture = answerTwoCellAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).FirstOrDefault()

        If workPicture Is Nothing Then
            Return False
        End If

        ' Xor fails exactly when one picture has shape properties and the other does not. When
        ' neither has them, the rotations count as the same.
        If (workPicture.ShapeProperties Is Nothing) Xor (answerPicture.ShapeProperties Is Nothing) Then
            Return False
        End If

        If workPicture.ShapeProperties Is Nothing AndAlso answerPicture.ShapeProperties Is Nothing Then
            Return True
        End If

        ' 2D変換 offsetプロパティとextentプロパティ
        Dim workTransform2D As DocumentFormat.OpenXml.Drawing.Transform2D = workPicture.ShapeProperties.Transform2D
        Dim answerTransform2D As DocumentFormat.OpenXml.Drawing.Transform2D = answerPicture.ShapeProperties.Transform2D

        ' Rotation is compared first, then the offset and the extents. Moving or resizing the
        ' picture therefore fails even when its angle matches. DrawingML stores rot in 60000ths of
        ' a degree, so 45 degrees is 2700000, and offsets and sizes are in EMUs.
        If workTransform2D Is Nothing Then
            ' case-1 Drawing.Transform2D要素が存在しない
            Return False
        End If

        ' rot属性
        If Not IsSameVal_OpenXmlSimpleType(workTransform2D.Rotation, answerTransform2D.Rotation, Nothing) Then
            Return False
        End If

        ' offest x y プロパティ
        If Not IsSameVal_OpenXmlSimpleType(workTransform2D.Offset.X, answerTransform2D.Offset.X, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTransform2D.Offset.Y, answerTransform2D.Offset.Y, Nothing) Then
            Return False
        End If

        ' extents cx cy プロパティ
        If Not IsSameVal_OpenXmlSimpleType(workTransform2D.Extents.Cx, answerTransform2D.Extents.Cx, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTransform2D.Extents.Cy, answerTransform2D.Extents.Cy, Nothing) Then
            Return False
        End If

        ' 3-D回転
        Dim workScene3dTypes = workPicture.ShapeProperties.Elements(Of DocumentFormat.OpenXml.Drawing.Scene3DType)()
        ' Any Scene3DType directly under the work picture's shape properties fails, whatever the
        ' answer holds, so a 3-D rotation is never accepted.
        If workScene3dTypes.Count() > 0 Then
            ' case-4
            Return False
        End If

        Return True

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / 行の高さ
'------------------------------------------------------
Public Class Verifier5_5_2
    Inherits AbstractSpreadsheetVerifier

    ' シート名
    Private Const TargetSheetName As String = "来客数集計"

    ' コンストラクタ
    Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        ' シートのインデックスを取得する
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Rows 2 through 14 inclusive are compared, 13 rows in all. A row missing from both files
        ' counts as equal, and a row present in only one fails.
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 2 行目から 14 行目までを対象にする
        For rowIndex As Integer = 2 To 14

            ' Work行情報
            Dim rowOnWork As DocumentFormat.OpenXml.Spreadsheet.Row
            rowOnWork = WorkDocument.GetRow(targetSheetIndexOnWork, rowIndex)
            ' Answer行情報
            Dim rowOnAnswer As DocumentFormat.OpenXml.Spreadsheet.Row
            rowOnAnswer = AnswerDocument.GetRow(targetSheetIndexOnAnswer, rowIndex)

            ' 高さの設定を確認する (Height属性)
            If (rowOnWork Is Nothing) Xor (rowOnAnswer Is Nothing) Then
                Return False ' どちらかにしか行情報が存在しない
            End If

            If rowOnWork Is Nothing AndAlso rowOnAnswer Is Nothing Then
                ' どちらにも行情報が存在しない
            Else
                ' Only the Height attribute is compared, and one differing row is enough to fail.
                If Not IsSameVal_OpenXmlSimpleType(rowOnWork.Height, rowOnAnswer.Height, Nothing) Then
                    '1行でも一致していなければ、フォルスを返します
                    Return False
                End If

            End If

        Next rowIndex

        Return True

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / 印刷オプション
'------------------------------------------------------
Public Class Verifier5_5_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "来客数集計"

    ' コンストラクタ
    Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        ' シートのインデックスを取得する
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' The whole check is delegated to the base class's IsSamePrintOptions.
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 印刷オプションの印刷の設定が同じであることを確認する(シートを印刷の設定を検証)
        Return IsSamePrintOptions(targetSheetIndexOnWork, targetSheetIndexOnAnswer, False)

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / ブックの作成
'------------------------------------------------------
Public Class Verifier5_5_4
    Inherits AbstractSpreadsheetVerifier

    ' ファイル名
    Private Const RealFileName As String = "e5-5_来客数集計_bp"
    Private Const PracticeFileName As String = "e5-5-4"

    ' ファイルの拡張子
    Private Const PdfExtension As String = ".pdf"

    ' ファイルサイズ
    Private Const MaxSize As Long = 645120 '630*1024
    Private Const MinSize As Long = 465920 '455*1024
    Private Const office365Size As Long = 237568 '232*1024

    ' コンストラクタ
    Sub New()
    End Sub

    ''' <summary>
    ''' V&V チェックの処理を行う。
    ''' </summary>
    ''' <returns>チェック OK なら True、NG なら False を返す。</returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' VerifyInner checks the practice file name and VerifyRealInner checks the other name;
        ' both use the same VerifyFile logic. VerifyFile looks for name plus ".pdf" in the folder
        ' given by Environment.SpecialFolder.Personal.
        If Not VerifyFile(PracticeFileName) Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' 過去問用　V&V チェックの処理を行う。
    ''' </summary>
    ''' <returns>チェック OK なら True、NG なら False を返す。</returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        If Not VerifyFile(RealFileName) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' ファイル検証
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function VerifyFile(fileName As String) As Boolean

        ' ドキュメントフォルダのパスを取得する
        Dim di As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))

        ' PDFファイル名(ファイル名+拡張子
        Dim pdfFile As String = fileName + PdfExtension

        ' ファイル
        Dim fileInfo As New FileInfo(System.IO.Path.Combine(di.FullName, pdfFile))

        ' ファイルが存在するか
        If fileInfo.Exists Then

            ' ファイルサイズ
            Dim fileInfoLength = fileInfo.Length

            ' ファイルサイズチェック
            If ((fileInfoLength < MinSize) OrElse (fileInfoLength > MaxSize)) Then
                ' A file passes if its size falls in the main band from MinSize to MaxSize (465920
                ' to 645120 bytes). Otherwise it must lie within 10% of office365Size, that is
                ' 213811.2 to 261324.8 bytes. For example, 250000 bytes passes through the second
                ' band, while 300000 fails both. A missing file fails.
                If ((fileInfoLength < office365Size * 0.9) OrElse (fileInfoLength > office365Size * 1.1)) Then
                    Return False
                End If
            End If
            Return True
        Else

            ' PDFがないため有効ではない 
            Return False
        End If

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / 形状(図形)の配置
'------------------------------------------------------
Public Class Verifier5_5_5
    Inherits AbstractSpreadsheetVerifier

    ' シート名
    Private Const TargetSheetName As String = "店舗別集計グラフ"

    ''' <summary>
    ''' These lists are shared by all instances and filled on first read through the properties
    ''' below. They hold formulas that are accepted even when they differ from the answer chart's.
    ''' </summary>
    Private Shared _expectedCatFormulaList As List(Of String)
    Private Shared _expectedValFormulaList As List(Of String)

    ' コンストラクタ
    Sub New()
    End Sub

    Private ReadOnly Property ExpectedCatFormulaList() As List(Of String)
        Get
            If _expectedCatFormulaList Is Nothing Then
                _expectedCatFormulaList = New List(Of String)()
                _expectedCatFormulaList.Add("(来客数集計!$A$4:$A$7,来客数集計!$A$9:$A$11)")
            End If
            Return _expectedCatFormulaList
        End Get
    End Property

    Private ReadOnly Property ExpectedValFormulaList() As List(Of String)
        Get
            If _expectedValFormulaList Is Nothing Then
                _expectedValFormulaList = New List(Of String)()
                _expectedValFormulaList.Add("(来客数集計!$C$4:$C$7,来客数集計!$C$9:$C$11)")
            End If
            Return _expectedValFormulaList
        End Get
    End Property

    ''' <summary>
    ''' Picks the first chart in each workbook that contains a 3-D bar chart and compares the
    ''' category and value ranges of the two charts.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' SheetのIndexを取得する
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' DrawingML グラフオブジェクトのリストを取得する
        Dim chartsOnWork As List(Of DocumentFormat.OpenXml.Drawing.Charts.Chart) = Me.WorkDocument.GetCharts(targetSheetIndexOnWork)
        ' Charts without a Bar3DChart descendant are ignored, so other charts on the sheet do not
        ' affect the result.
        Dim workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = chartsOnWork.FirstOrDefault(Function(c)
                                                                                                       Return c.Descendants(Of Bar3DChart)().FirstOrDefault() IsNot Nothing
                                                                                                   End Function)
        Dim chartsOnAnswer As List(Of DocumentFormat.OpenXml.Drawing.Charts.Chart) = Me.AnswerDocument.GetCharts(targetSheetIndexOnAnswer)
        Dim answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = chartsOnAnswer.FirstOrDefault(Function(c)
                                                                                                           Return c.Descendants(Of Bar3DChart)().FirstOrDefault() IsNot Nothing
                                                                                                       End Function)

        If workChart Is Nothing Then
            ' case-1 指定されたグラフ(必須条件)をチャートの中の最初の1つに含む
            ' グラフが存在しない
            Return False
        End If

        If workChart.Descendants(Of Bar3DChart)().FirstOrDefault() Is Nothing Then
            ' 3-D 集合縦棒グラフではない
            Return False
        End If

        ' formula
        If Not IsSameGraphFormula(workChart, answerChart) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Each range passes if it equals the answer's formula exactly or appears in the matching
    ''' expected list. A work category formula equal to the listed one is accepted even when the
    ''' answer chart's formula differs.
    ''' </summary>
    Private Function IsSameGraphFormula(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean

        ' Only the first CategoryAxisData in the chart is read, which is the first series'
        ' categories. A work chart whose categories are not a string reference fails.
        Dim workAxisData = workChart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData)().FirstOrDefault()
        Dim answerAxisData = answerChart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData)().FirstOrDefault()
        If workAxisData Is Nothing OrElse workAxisData.StringReference Is Nothing Then
            Return False
        End If
        Dim workFormulaText As String = workAxisData.StringReference.Formula.Text
        Dim answerFormulaText As String = answerAxisData.StringReference.Formula.Text

        If workFormulaText.Equals(answerFormulaText) Then
            ' Nothing
        ElseIf Not ExpectedCatFormulaList.Contains(workFormulaText) Then
            ' case-4 分類軸ラベルの範囲(必須条件)を教材と同じ範囲にしている
            ' 分類軸ラベルの範囲が異なる
            Return False
        End If

        ' Values要素には値のデータ範囲が入ります
        Dim workYValue = workChart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values)().FirstOrDefault()
        ' The first Values element holds the first series' value range. Its NumberReference
        ' formula is compared the same way as the categories.
        Dim answerYValue = answerChart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values)().FirstOrDefault()
        Dim workYValueFormula As String = workYValue.NumberReference.Formula.Text
        Dim answerYValueFormula As String = answerYValue.NumberReference.Formula.Text

        If workYValueFormula.Equals(answerYValueFormula) Then
            ' Nothing
        ElseIf Not ExpectedValFormulaList.Contains(workYValueFormula) Then
            ' case-5 集合縦棒グラフの値指定の軸データの範囲は教材と同じ
            ' 数値指定の軸の範囲が異なる
            Return False
        End If

        Return True

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / ヘッダーとフッターの追加
'------------------------------------------------------
Public Class Verifier5_5_6
    Inherits AbstractSpreadsheetVerifier

    ' コンストラクタ
    Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        ' Only the first chartsheet part of each workbook is used. The null-conditional operator
        ' makes the work side Nothing when the workbook has no chart sheet, and that case fails
        ' below.
        Dim workChartSheet As Chartsheet = WorkDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault()?.Chartsheet
        Dim answerChartSheet As Chartsheet = AnswerDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault().Chartsheet

        ' 作業結果にシートが存在する
        If workChartSheet Is Nothing Then
            Return False
        End If

        Return IsSameHeaderFooterForChartSheet(workChartSheet, answerChartSheet)

    End Function

    ''' <summary>
    ''' 両方に含まれている HeaderFooter オブジェクトを検証する
    ''' </summary>
    ''' <param name="workChartSheet">受講生が作成したワークブック</param>
    ''' <param name="answerChartSheet">教材</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsSameHeaderFooterForChartSheet(workChartSheet As Chartsheet, answerChartSheet As Chartsheet) As Boolean

        Dim workHeaderFooters = workChartSheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.HeaderFooter)().FirstOrDefault()
        Dim answerHeaderFooters = answerChartSheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.HeaderFooter)().FirstOrDefault()

        ' Only the first HeaderFooter and its odd-page header and footer are compared. Each must
        ' be present in both or absent in both, and when present the texts must match exactly,
        ' including formatting codes. Even-page and first-page headers are not examined.
        If workHeaderFooters Is Nothing Then
            Return False
        End If

        ' ヘッダー
        If answerHeaderFooters.OddHeader IsNot Nothing AndAlso workHeaderFooters.OddHeader Is Nothing Then
            Return False
        ElseIf answerHeaderFooters.OddHeader Is Nothing AndAlso workHeaderFooters.OddHeader IsNot Nothing Then
            Return False
        ElseIf answerHeaderFooters.OddHeader IsNot Nothing AndAlso workHeaderFooters.OddHeader IsNot Nothing Then
            If Not answerHeaderFooters.OddHeader.Text.Equals(workHeaderFooters.OddHeader.Text) Then
                Return False
            End If
        End If

        ' フッター
        If answerHeaderFooters.OddFooter IsNot Nothing AndAlso workHeaderFooters.OddFooter Is Nothing Then
            Return False
        ElseIf answerHeaderFooters.OddFooter Is Nothing AndAlso workHeaderFooters.OddFooter IsNot Nothing Then
            Return False
        ElseIf answerHeaderFooters.OddFooter IsNot Nothing AndAlso workHeaderFooters.OddFooter IsNot Nothing Then
            If Not answerHeaderFooters.OddFooter.Text.Equals(workHeaderFooters.OddFooter.Text) Then
                Return False
            End If
        End If

        Return True

    End Function

End Class

'------------------------------------------------------
' ●小テスト / 5-5(ヘッダー・フッターの印刷) / 閲覧注意コメントの追加
'------------------------------------------------------
Public Class Verifier5_5_7
    Inherits AbstractSpreadsheetVerifier

    ' シート名
    Private Const TargetSheetName As String = "来客数集計"

    ' コンストラクタ
    Sub New()
    End Sub

    ''' <summary>
    ''' Passes only when the work workbook's properties carry FilterPrivacy set to True. The answer
    ''' workbook is not consulted.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.GetWorkbookProperties().FilterPrivacy Is Nothing Then
            Return False
        End If

        If Not WorkDocument.GetWorkbookProperties().FilterPrivacy.Value Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares only the number of comments on the sheet, not their text or position, and then
    ''' delegates the header and footer comparison to the base class's IsSameHeaderFooter.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' Excel作業結果ファイルのシートインデックス
        Dim targetSheetIndexOnWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Excel解答ファイルのシートインデックス
        Dim targetSheetIndexOnAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' コメントの数が一致するか
        Dim workComments = WorkDocument.GetAllComments(targetSheetIndexOnWork)
        Dim answerComments = AnswerDocument.GetAllComments(targetSheetIndexOnAnswer)
        If workComments.Count() <> answerComments.Count() Then
            Return False
        End If

        ' ヘッダー/フッターの設定が一致するか
        If Not IsSameHeaderFooter(targetSheetIndexOnWork, targetSheetIndexOnAnswer) Then
            Return False
        End If

        Return True

    End Function

End Class
