' Checks the line chart on one named sheet of the work document against the answer document. The
' first chart part of each sheet must have the same chart style id. Each line series, paired by
' position, must then match its counterpart in line and marker colours. VerifyInner finds the
' sheet and chart, compares the style ids and series counts, and passes each series pair to
' IsSameSerColor. The first mismatch at any step returns False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports D = DocumentFormat.OpenXml.Drawing

Public Class Verifier4_4_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "気温グラフ"

    Protected Overrides Function VerifyInner() As Boolean

        ' A negative index means the work document has no sheet with this name, and the check
        ' fails instead of looking for a chart.
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex < 0 Then Return False

        ' Only the first chart on the sheet is compared, and a work sheet with no chart fails.
        Dim workPart As ChartPart = WorkDocument.GetChartParts(workIndex).FirstOrDefault
        Dim answerPart As ChartPart = AnswerDocument.GetChartParts(answerIndex).FirstOrDefault
        If workPart Is Nothing Then Return False

        '① グラフのスタイルIDを比較
        Dim workStyleId As String = WorkDocument.GetChartStyleId(workPart)
        Dim answerStyleId As String = AnswerDocument.GetChartStyleId(answerPart)
        ' The style ids are compared as strings, so a differently styled chart fails before any
        ' series is examined.
        If Not workStyleId.Equals(answerStyleId) Then Return False

        '系列ごとの色
        Dim workSer As IEnumerable(Of C.LineChartSeries) = workPart.ChartSpace.Descendants(Of C.LineChartSeries)
        Dim answerSer As IEnumerable(Of C.LineChartSeries) = answerPart.ChartSpace.Descendants(Of C.LineChartSeries)

        ' Series are paired by document order, so the counts must agree first. For example, 3 work
        ' series against 2 answer series fails here.
        If workSer.Count <> answerSer.Count Then Return False

        For i As Integer = 0 To workSer.Count - 1

            Dim workSerData As C.LineChartSeries = workSer(i)
            Dim answerSerData As C.LineChartSeries = answerSer(i)

            If Not IsSameSerColor(workSerData, answerSerData) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Compares the series line's solid scheme colour, then the marker's fill colour and border.
    ''' For each element, presence on one side only fails, absence on both sides passes, and
    ''' presence on both sides leads to a value comparison.
    ''' </summary>
    Private Function IsSameSerColor(workSer As C.LineChartSeries, answerSer As C.LineChartSeries) As Boolean

        'ソリッドライン　色
        Dim workOutline As D.Outline = workSer.ChartShapeProperties?.Elements(Of D.Outline).FirstOrDefault
        Dim answerOutline As D.Outline = answerSer.ChartShapeProperties?.Elements(Of D.Outline).FirstOrDefault
        ' Xor is true when exactly one side has an outline. A series with no shape properties
        ' counts as having no outline.
        If workOutline Is Nothing Xor answerOutline Is Nothing Then Return False

        If workOutline IsNot Nothing AndAlso answerOutline IsNot Nothing Then

            Dim workSolidFill As D.SolidFill = workOutline.Elements(Of D.SolidFill).FirstOrDefault
            Dim answerSolidFill As D.SolidFill = answerOutline.Elements(Of D.SolidFill).FirstOrDefault
            If workSolidFill Is Nothing Xor answerSolidFill Is Nothing Then Return False

            If workSolidFill IsNot Nothing AndAlso answerSolidFill IsNot Nothing Then
                ' Only the scheme colour value is compared. A fill that uses another colour kind
                ' has no SchemeColor, so Nothing is passed for that side.
                If Not IsSameVal_OpenXmlSimpleType(workSolidFill.SchemeColor?.Val, answerSolidFill.SchemeColor?.Val) Then Return False
            End If

        End If

        'マーカー
        Dim workShapeProperty = workSer.Elements(Of C.Marker).FirstOrDefault?.ChartShapeProperties
        ' The marker has its own shape properties for its fill and border, separate from the
        ' series line checked above.
        Dim answerShapeProperty = answerSer.Elements(Of C.Marker).FirstOrDefault?.ChartShapeProperties
        If workShapeProperty Is Nothing Xor answerShapeProperty Is Nothing Then Return False

        If workShapeProperty IsNot Nothing AndAlso answerShapeProperty IsNot Nothing Then

            Dim workSolidFill As D.SolidFill = workShapeProperty.Elements(Of D.SolidFill).FirstOrDefault
            Dim answerSolidFill As D.SolidFill = answerShapeProperty.Elements(Of D.SolidFill).FirstOrDefault

            ' Unlike the line check, a missing marker solid fill is not rejected here. The
            ' null-conditionals pass Nothing into the comparer instead.
            If Not IsSameVal_OpenXmlSimpleType(workSolidFill?.SchemeColor?.Val, answerSolidFill?.SchemeColor?.Val) Then Return False

            ' The outline variables are reused for the marker border. Only whether the border has
            ' NoFill matters, not its colour.
            workOutline = workShapeProperty.Elements(Of D.Outline).FirstOrDefault
            answerOutline = answerShapeProperty.Elements(Of D.Outline).FirstOrDefault
            Dim workNoFill As D.NoFill = workOutline?.Elements(Of D.NoFill).FirstOrDefault
            Dim answerNoFill As D.NoFill = answerOutline?.Elements(Of D.NoFill).FirstOrDefault
            ' A border with NoFill on one marker but not the other fails, for example a borderless
            ' answer marker against a bordered work marker.
            If workNoFill Is Nothing Xor answerNoFill Is Nothing Then Return False

        End If

        Return True

    End Function

End Class
