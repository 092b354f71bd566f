' Holds two verifiers that grade a work spreadsheet against an answer spreadsheet, each returning
' False at the first mismatch. Verifier1_5_3 finds, on each side, the table on the 移動店舗売上集計 sheet
' whose range is exactly A2:C14. It hands both tables to inherited helpers that compare autofilter
' and sort state against fixed lists. Verifier1_5_4 takes the first chart on the 売上集計 sheet and
' walks down to the first user shape in its chart drawing. It then compares that shape's name,
' text-box flag, text and first run's RGB solid fill.
Imports DrawingML = DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1-5-16-3] フィルターを適用するを検証するクラス
''' </summary>
Public Class Verifier1_5_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "移動店舗売上集計"
    ''' <summary>
    ''' Tables are matched by exact string equality on their reference, so a table spanning A2:C15
    ''' is not found.
    ''' </summary>
    Private Const TargetAddress As String = "A2:C14"

    Private Shared _checkColumnNameList As List(Of String)
    ''' <summary>
    ''' Column names passed to the autofilter comparison. The list is built on first access and kept
    ''' in a Shared field, so all instances reuse it.
    ''' </summary>
    Private Shared ReadOnly Property CheckColumnNameList As List(Of String)
        Get
            If _checkColumnNameList Is Nothing Then
                _checkColumnNameList = New List(Of String)()
                _checkColumnNameList.Add("店舗種類")
            End If
            Return _checkColumnNameList
        End Get
    End Property

    Private Shared _checkReferenceList As List(Of String)
    ''' <summary>
    ''' Sort references passed to the sort-state comparison: each single cell C2 through C14, plus
    ''' the column ranges C2:C14 and C3:C14, so a sort keyed on column C matches whether or not row
    ''' 2 is included.
    ''' </summary>
    Private Shared ReadOnly Property CheckReferenceList As List(Of String)
        Get
            If _checkReferenceList Is Nothing Then
                _checkReferenceList = New List(Of String)()
                _checkReferenceList.Add("C2")
                _checkReferenceList.Add("C3")
                _checkReferenceList.Add("C4")
                _checkReferenceList.Add("C5")
                _checkReferenceList.Add("C6")
                _checkReferenceList.Add("C7")
                _checkReferenceList.Add("C8")
                _checkReferenceList.Add("C9")
                _checkReferenceList.Add("C10")
                _checkReferenceList.Add("C11")
                _checkReferenceList.Add("C12")
                _checkReferenceList.Add("C13")
                _checkReferenceList.Add("C14")
                _checkReferenceList.Add("C2:C14")
                _checkReferenceList.Add("C3:C14")
            End If
            Return _checkReferenceList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A missing work sheet returns False before any table lookup.
        If workSheetIndex < 0 Then
            Return False
        End If
        ' 追加されたTableを取得する
        Dim workTableList As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
        Dim workTable As Table = workTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        '解答データ上のTableを取得する
        Dim answerTableList As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable As Table = answerTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        ' The autofilter is compared before the sort state; a mismatch in either fails.
        If Not IsSameTableAutoFilter(workTable, answerTable, CheckColumnNameList) Then
            Return False
        End If
        If Not IsSameTableSortState(workTable, answerTable, CheckReferenceList) Then
            Return False
        End If
        Return True
    End Function

End Class

''' <summary>
''' [1-5-40-2] グラフの背景色を検証するクラス
''' </summary>
Public Class Verifier1_5_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim workChartPart As DocumentFormat.OpenXml.Packaging.ChartPart =
                WorkDocument.GetChartParts(workSheetIndex).FirstOrDefault()
        Dim answerChartPart As DocumentFormat.OpenXml.Packaging.ChartPart =
                AnswerDocument.GetChartParts(AnswerDocument.GetSheetIndex(TargetSheetName)).FirstOrDefault()

        '書き込み側の Chartに背景色が設定されていない場合 ⇒ 不正解
        If workChartPart.ChartDrawingPart Is Nothing Then
            Return False
        End If
        ' Further guards fail a chart whose drawing has no user shapes at all, or none anchored by
        ' RelativeAnchorSize, before the first such anchor is read.
        If workChartPart.ChartDrawingPart.UserShapes.Count = 0 Then
            Return False
        End If
        If workChartPart.ChartDrawingPart.UserShapes.Elements(Of DrawingML.ChartDrawing.RelativeAnchorSize)().Count = 0 Then
            Return False
        End If
        Dim workRelativeAnchorSize As DrawingML.ChartDrawing.RelativeAnchorSize =
            workChartPart.ChartDrawingPart.UserShapes.Elements(Of DrawingML.ChartDrawing.RelativeAnchorSize)().FirstOrDefault()
        Dim answerRelativeAnchorSize As DrawingML.ChartDrawing.RelativeAnchorSize =
            answerChartPart.ChartDrawingPart.UserShapes.Elements(Of DrawingML.ChartDrawing.RelativeAnchorSize)().FirstOrDefault()
        ' Only the first shape inside the first relative anchor is compared on each side.
        Dim workShape As DrawingML.ChartDrawing.Shape =
            workRelativeAnchorSize.Elements(Of DrawingML.ChartDrawing.Shape)().FirstOrDefault()
        Dim answerShape As DrawingML.ChartDrawing.Shape =
            answerRelativeAnchorSize.Elements(Of DrawingML.ChartDrawing.Shape)().FirstOrDefault()

        '名前が一致しない場合 ⇒ 不正解
        If Not IsSameVal_OpenXmlSimpleType(workShape.NonVisualShapeProperties.NonVisualDrawingProperties.Name,
                                           answerShape.NonVisualShapeProperties.NonVisualDrawingProperties.Name) Then
            Return False
        End If
        ' The text-box flag of the shape's non-visual drawing properties must also match.
        If Not IsSameVal_OpenXmlSimpleType(workShape.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox,
                                           answerShape.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox) Then
            Return False
        End If

        ' The run comes from the first paragraph's first run. Only its fill is checked below,
        ' while the text comparison uses the whole text body.
        Dim workRun As DrawingML.Run = workShape.TextBody.GetFirstChild(Of DrawingML.Paragraph)().GetFirstChild(Of DrawingML.Run)()
        Dim answerRun As DrawingML.Run = answerShape.TextBody.GetFirstChild(Of DrawingML.Paragraph)().GetFirstChild(Of DrawingML.Run)()
        ' InnerText concatenates all text in the body, so any difference in wording, such as an
        ' extra word in a second paragraph, fails.
        If Not workShape.TextBody.InnerText.Equals(answerShape.TextBody.InnerText) Then
            Return False
        End If

        ' The colour must be set directly on that run as a solid fill of an RGB colour. A run
        ' without one fails.
        Dim workSolidFill As DrawingML.SolidFill = workRun.RunProperties.GetFirstChild(Of DrawingML.SolidFill)()
        Dim answerSolidFill As DrawingML.SolidFill = answerRun.RunProperties.GetFirstChild(Of DrawingML.SolidFill)()
        '塗りつぶし要素が存在しない場合 ⇒ 不正解
        If workSolidFill Is Nothing OrElse workSolidFill.RgbColorModelHex Is Nothing Then
            Return False
        End If
        'RGB カラーモデル16 進数バイナリが一致しない場合 ⇒ 不正解
        If Not IsSameVal_OpenXmlSimpleType(workSolidFill.RgbColorModelHex.Val,
                                           answerSolidFill.RgbColorModelHex.Val) Then
            Return False
        End If

        Return True
    End Function

End Class
