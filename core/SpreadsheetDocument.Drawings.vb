Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

' Drawings (charts, pictures, shapes) and comments. A sheet's drawing objects come in the order of
' its drawing part, so "the first chart" is the first one anchored in the drawing.
Partial Public Class SpreadsheetDocument

    ''' <summary>The charts of the sheet (a worksheet or a chart sheet), in drawing order.</summary>
    Public Function GetCharts(ByVal sheetIndex As Integer) As List(Of C.Chart)
        Return GetChartParts(sheetIndex).Select(Function(p) p.ChartSpace.GetFirstChild(Of C.Chart)()).ToList()
    End Function

    ''' <summary>The chart parts that the sheet's drawing points at, in drawing order; empty when it has none.</summary>
    Public Function GetChartParts(ByVal sheetIndex As Integer) As List(Of ChartPart)
        Dim drawing As DrawingsPart = GetDrawingsPart(sheetIndex)
        Return GetDrawingElements(Of C.ChartReference)(sheetIndex).Select(Function(r) DirectCast(drawing.GetPartById(r.Id.Value), ChartPart)).ToList()
    End Function

    ''' <summary>
    ''' The id of the chart's style (cs:chartStyle id, as Excel 2013 and later keep it); for a chart
    ''' without a style part, its c:style value. Nothing for no chart.
    ''' </summary>
    Public Function GetChartStyleId(ByVal chartPart As ChartPart) As String
        If chartPart Is Nothing Then Return Nothing
        Dim stylePart As ChartStylePart = chartPart.ChartStyleParts.FirstOrDefault()
        If stylePart IsNot Nothing Then Return stylePart.ChartStyle.Id?.InnerText
        Return chartPart.ChartSpace.Descendants(Of C.Style)().FirstOrDefault()?.Val?.InnerText
    End Function

    Public Function GetPlotAreas(ByVal sheetIndex As Integer) As List(Of C.PlotArea)
        Return GetCharts(sheetIndex).Select(Function(chart) chart.PlotArea).ToList()
    End Function

    ''' <summary>The category axes of all the sheet's charts, chart by chart.</summary>
    Public Function GetCategoryAxises(ByVal sheetIndex As Integer) As List(Of C.CategoryAxis)
        Return GetPlotAreas(sheetIndex).SelectMany(Function(p) p.Elements(Of C.CategoryAxis)()).ToList()
    End Function

    ''' <summary>The value axes of all the sheet's charts, chart by chart.</summary>
    Public Function GetValueAxis(ByVal sheetIndex As Integer) As List(Of C.ValueAxis)
        Return GetPlotAreas(sheetIndex).SelectMany(Function(p) p.Elements(Of C.ValueAxis)()).ToList()
    End Function

    ''' <summary>
    ''' The sheet's two-cell anchors in drawing order. With includeAlternateContent False, only the
    ''' drawing's own children: not those that Excel wraps in mc:AlternateContent (form controls,
    ''' slicers and the like). A chart sheet's chart sits in an absolute anchor, as Excel writes it:
    ''' it comes first, as a two-cell anchor around the same object (without from and to).
    ''' </summary>
    Public Function GetTwoCellAncor(ByVal sheetIndex As Integer, Optional ByVal includeAlternateContent As Boolean = True) As List(Of Xdr.TwoCellAnchor)
        If TypeOf GetSheetPart(sheetIndex) Is ChartsheetPart Then
            Return GetDrawingElements(Of Xdr.AbsoluteAnchor)(sheetIndex).
                Select(Function(a) New Xdr.TwoCellAnchor(a.ChildElements.Where(Function(e) Not (TypeOf e Is Xdr.Position OrElse TypeOf e Is Xdr.Extent)).Select(Function(e) e.CloneNode(True)))).
                Concat(GetDrawingElements(Of Xdr.TwoCellAnchor)(sheetIndex)).ToList()
        End If
        If includeAlternateContent Then Return GetDrawingElements(Of Xdr.TwoCellAnchor)(sheetIndex)
        Dim drawing As Xdr.WorksheetDrawing = GetDrawingsPart(sheetIndex)?.WorksheetDrawing
        If drawing Is Nothing Then Return New List(Of Xdr.TwoCellAnchor)
        Return drawing.Elements(Of Xdr.TwoCellAnchor)().ToList()
    End Function

    ''' <summary>The sheet's pictures, in drawing order (grouped ones included).</summary>
    Public Function GetPictures(ByVal sheetIndex As Integer) As List(Of Xdr.Picture)
        Return GetDrawingElements(Of Xdr.Picture)(sheetIndex)
    End Function

    ''' <summary>The sheet's shapes and text boxes, in drawing order (grouped ones included).</summary>
    Public Function GetShapes(ByVal sheetIndex As Integer) As List(Of Xdr.Shape)
        Return GetDrawingElements(Of Xdr.Shape)(sheetIndex)
    End Function

    ''' <summary>The workbook's first chart sheet, or Nothing when it has none.</summary>
    Public Function GetGraphSheet() As Sheet
        Return GetSheets().FirstOrDefault(Function(s) TypeOf Document.WorkbookPart.GetPartById(s.Id.Value) Is ChartsheetPart)
    End Function

    ''' <summary>The sheet's comments (notes); empty for a sheet without any, or a chart sheet.</summary>
    Public Function GetAllComments(ByVal sheetIndex As Integer) As List(Of Comment)
        Dim sheetComments As Comments = GetWorkSheetPart(sheetIndex)?.WorksheetCommentsPart?.Comments
        If sheetComments Is Nothing Then Return New List(Of Comment)
        Return sheetComments.Descendants(Of Comment)().ToList()
    End Function

    ''' <summary>The drawing part of a worksheet or a chart sheet, or Nothing.</summary>
    Private Function GetDrawingsPart(ByVal sheetIndex As Integer) As DrawingsPart
        Dim part As OpenXmlPart = GetSheetPart(sheetIndex)
        Return If(TryCast(part, WorksheetPart)?.DrawingsPart, TryCast(part, ChartsheetPart)?.DrawingsPart)
    End Function

    ''' <summary>Every element of this type in the sheet's drawing, in document order.</summary>
    Private Function GetDrawingElements(Of T As OpenXmlElement)(ByVal sheetIndex As Integer) As List(Of T)
        Dim drawing As Xdr.WorksheetDrawing = GetDrawingsPart(sheetIndex)?.WorksheetDrawing
        If drawing Is Nothing Then Return New List(Of T)
        Return drawing.Descendants(Of T)().ToList()
    End Function
End Class
