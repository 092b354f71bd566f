Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class SpreadsheetDocument

    Public Function GetStyleSheet() As Stylesheet
        Return Document.WorkbookPart.WorkbookStylesPart.Stylesheet
    End Function

    Public Function GetWorkBookTheme() As DocumentFormat.OpenXml.Drawing.Theme
        Return Document.WorkbookPart.ThemePart.Theme
    End Function

    ''' <summary>
    ''' The format of the cell: the stylesheet's CellFormats entry at its StyleIndex (see
    ''' GetStyleIndex). A cell without one has the default format (entry 0), or Nothing when
    ''' defaultWhenUnstyled is False.
    ''' </summary>
    Public Function GetCellFormat(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, Optional ByVal defaultWhenUnstyled As Boolean = True) As CellFormat
        Dim styleIndex As UInt32Value = GetStyleIndex(sheetIndex, rowNumber, columnNumber)
        If styleIndex Is Nothing AndAlso Not defaultWhenUnstyled Then Return Nothing
        Return StyleElementAt(Of CellFormat)(GetStyleSheet().CellFormats, styleIndex)
    End Function

    ''' <summary>The stylesheet's number format that the cell format uses, or Nothing for a built-in one.</summary>
    Public Function GetNumberingFormat(ByVal format As CellFormat) As NumberingFormat
        Dim id As UInteger = If(format.NumberFormatId?.Value, 0UI)
        Return GetStyleSheet().NumberingFormats?.Elements(Of NumberingFormat)().FirstOrDefault(Function(n) n.NumberFormatId IsNot Nothing AndAlso n.NumberFormatId.Value = id)
    End Function

    Public Function GetCellFont(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Font
        Return StyleElementAt(Of Font)(GetStyleSheet().Fonts, GetCellFormat(sheetIndex, rowNumber, columnNumber).FontId)
    End Function

    ''' <summary>The stylesheet's differential format (as conditional formats use) at this index.</summary>
    Public Function GetDifferentialFormat(ByVal formatId As Integer) As DifferentialFormat
        Return GetStyleSheet().DifferentialFormats?.Elements(Of DifferentialFormat)().ElementAtOrDefault(formatId)
    End Function

    ''' <summary>The style of the cell's format (see below); a cell without a StyleIndex (see GetStyleIndex) has the default format.</summary>
    Public Function GetCellStyle(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As CellStyle
        Return GetCellStyle(If(GetStyleIndex(sheetIndex, rowNumber, columnNumber)?.Value, 0UI))
    End Function

    ''' <summary>
    ''' The StyleIndex that Excel shows the cell in: a stored cell's own; for a cell that the sheet
    ''' does not store, its row's when the row has customFormat, else its column's; Nothing for none.
    ''' </summary>
    Private Function GetStyleIndex(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As UInt32Value
        Dim cell As Cell = GetCell(sheetIndex, rowNumber, columnNumber)
        If cell IsNot Nothing Then Return cell.StyleIndex
        Dim row As Row = GetRow(sheetIndex, rowNumber)
        If row?.CustomFormat IsNot Nothing AndAlso row.CustomFormat.Value AndAlso row.StyleIndex IsNot Nothing Then Return row.StyleIndex
        Return GetColumn(sheetIndex, columnNumber)?.Style
    End Function

    ''' <summary>
    ''' All that the Format Cells dialog shows of the cell format at this index (a StyleIndex), as one
    ''' element that compares across workbooks: a CellStyle that holds copies of its number format
    ''' (the format code of a custom one, the id of a built-in one), font, fill and border, and of its
    ''' alignment and protection when it has them.
    ''' </summary>
    Public Function GetCellStyle(ByVal styleIndex As UInteger) As CellStyle
        Dim stylesheet As Stylesheet = GetStyleSheet()
        Dim format As CellFormat = StyleElementAt(Of CellFormat)(stylesheet.CellFormats, styleIndex)
        Dim custom As NumberingFormat = GetNumberingFormat(format)
        Dim numberFormat As NumberingFormat = If(custom Is Nothing,
            New NumberingFormat With {.NumberFormatId = If(format.NumberFormatId?.Value, 0UI)},
            New NumberingFormat With {.FormatCode = custom.FormatCode?.Value})
        Dim parts As OpenXmlElement() = {numberFormat,
            StyleElementAt(Of Font)(stylesheet.Fonts, format.FontId),
            StyleElementAt(Of Fill)(stylesheet.Fills, format.FillId),
            StyleElementAt(Of Border)(stylesheet.Borders, format.BorderId),
            format.Alignment, format.Protection}
        Return New CellStyle(parts.Where(Function(p) p IsNot Nothing).Select(Function(p) p.CloneNode(True)))
    End Function

    ''' <summary>The entry of a stylesheet list (CellFormats, Fonts, Fills, Borders) at this id, 0 when the id is missing.</summary>
    Private Shared Function StyleElementAt(Of T As OpenXmlElement)(ByVal list As OpenXmlElement, ByVal id As UInt32Value) As T
        Return list?.Elements(Of T)().ElementAtOrDefault(CInt(If(id?.Value, 0UI)))
    End Function
End Class
