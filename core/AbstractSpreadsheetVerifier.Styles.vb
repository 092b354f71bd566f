Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Whether the work's cell has the number format, font, fill and border of the answer's cell (the
    ''' number format alone when compareFontFillBorder is False). The formats listed in
    ''' expectedNumberFormats count as the same as each other, compared without trailing spaces: where
    ''' the answer uses one of them, the work may use any of them.
    ''' </summary>
    Protected Function IsSameCellStyle(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer,
                                       Optional ByVal expectedNumberFormats As List(Of String) = Nothing, Optional ByVal compareFontFillBorder As Boolean = True) As Boolean
        Dim work As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowNumber, columnNumber)
        Dim answer As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowNumber, columnNumber)
        Dim isExpected = Function(style As CellStyle) expectedNumberFormats IsNot Nothing AndAlso
            expectedNumberFormats.Any(Function(code) code.TrimEnd().Equals(style.GetFirstChild(Of NumberingFormat)().FormatCode?.Value?.TrimEnd()))

        If Not IsSameStylePart(Of NumberingFormat)(work, answer) AndAlso Not (isExpected(work) AndAlso isExpected(answer)) Then Return False
        Return Not compareFontFillBorder OrElse
            (IsSameStylePart(Of Font)(work, answer) AndAlso IsSameStylePart(Of Fill)(work, answer) AndAlso IsSameStylePart(Of Border)(work, answer))
    End Function

    ''' <summary>Whether two styles from GetCellStyle are the same in all that the Format Cells dialog shows.</summary>
    Protected Function IsSameCellStyleFull(ByVal workStyle As CellStyle, ByVal answerStyle As CellStyle) As Boolean
        Return IsSameStyleElement(workStyle, answerStyle)
    End Function

    Protected Function IsSameCellAlignment(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameAlignment(WorkDocument.GetCellFormat(workSheetIndex, rowNumber, columnNumber).Alignment, AnswerDocument.GetCellFormat(answerSheetIndex, rowNumber, columnNumber).Alignment)
    End Function

    Protected Function IsSameCellAlignment(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellAlignment(workSheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex)
    End Function

    ''' <summary>Whether the alignments have the same settings, or are both missing.</summary>
    Protected Function IsSameAlignment(ByVal workAlignment As Alignment, ByVal answerAlignment As Alignment) As Boolean
        Return IsSameStyleElement(workAlignment, answerAlignment)
    End Function

    ''' <summary>Whether both cells wrap their text or neither does.</summary>
    Protected Function IsSameCellWrapText(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer) As Boolean
        Dim columnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter)
        Dim isWrapped = Function(format As CellFormat) If(format.Alignment?.WrapText?.Value, False)
        Return isWrapped(WorkDocument.GetCellFormat(workSheetIndex, rowNumber, columnNumber)) = isWrapped(AnswerDocument.GetCellFormat(answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameCellBorder(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameStylePart(Of Border)(WorkDocument.GetCellStyle(workSheetIndex, rowNumber, columnNumber), AnswerDocument.GetCellStyle(answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameCellFill(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameStylePart(Of Fill)(WorkDocument.GetCellStyle(workSheetIndex, rowNumber, columnNumber), AnswerDocument.GetCellStyle(answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameCellFill(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellFill(workSheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex)
    End Function

    ''' <summary>Whether the fills have the same pattern and colours, or are both missing.</summary>
    Protected Function IsSameFill(ByVal workFill As Fill, ByVal answerFill As Fill) As Boolean
        Return IsSameStyleElement(workFill, answerFill)
    End Function

    ''' <summary>Whether the fonts have all the same settings, or are both missing.</summary>
    Protected Function IsSameFont(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Return IsSameStyleElement(workFont, answerFont)
    End Function

    Protected Function IsSameCellFontBold(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Return IsOn(workFont?.Bold) = IsOn(answerFont?.Bold)
    End Function

    Protected Function IsSameCellFontItalic(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Return IsOn(workFont?.Italic) = IsOn(answerFont?.Italic)
    End Function

    ''' <summary>Whether the fonts have the same underline: none without a u element, single for a u without val.</summary>
    Protected Function IsSameCellFontUnderLine(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Dim underline = Function(font As Font) If(font?.Underline Is Nothing, UnderlineValues.None, If(font.Underline.Val?.Value, UnderlineValues.Single))
        Return underline(workFont) = underline(answerFont)
    End Function

    ''' <summary>Whether the font sizes are equal, or both missing.</summary>
    Protected Function IsSameCellFontSize(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Return Nullable.Equals(workFont?.FontSize?.Val?.Value, answerFont?.FontSize?.Val?.Value)
    End Function

    Protected Function IsSameCellFontSize(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellFontSize(WorkDocument.GetCellFont(workSheetIndex, rowNumber, columnNumber), AnswerDocument.GetCellFont(answerSheetIndex, rowNumber, columnNumber))
    End Function

    ''' <summary>
    ''' Whether the font colours are the same as written: the same RGB, the same theme colour and tint,
    ''' the same indexed or automatic colour. A theme colour is not the same as an RGB one.
    ''' </summary>
    Protected Function IsSameCellFontColor(ByVal workFont As Font, ByVal answerFont As Font) As Boolean
        Return IsSameStyleElement(workFont?.Color, answerFont?.Color)
    End Function

    Protected Function IsSameCellFontColor(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellFontColor(WorkDocument.GetCellFont(workSheetIndex, rowNumber, columnNumber), AnswerDocument.GetCellFont(answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameCellFontColor(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer) As Boolean
        Return IsSameCellFontColor(workSheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex)
    End Function

    ''' <summary>Whether a b or i element is on: present, with no val or a true one.</summary>
    Private Shared Function IsOn(ByVal value As BooleanPropertyType) As Boolean
        Return value IsNot Nothing AndAlso (value.Val Is Nothing OrElse value.Val.Value)
    End Function

    ''' <summary>Whether two styles from GetCellStyle have the same part of type T.</summary>
    Private Shared Function IsSameStylePart(Of T As OpenXmlElement)(ByVal workStyle As CellStyle, ByVal answerStyle As CellStyle) As Boolean
        Return IsSameStyleElement(workStyle.GetFirstChild(Of T)(), answerStyle.GetFirstChild(Of T)())
    End Function

    ''' <summary>
    ''' Whether two style elements say the same: both missing, or both there with the same attributes
    ''' and values (ignoring case, as in RGB colours) and the same children in the same order.
    ''' </summary>
    Private Shared Function IsSameStyleElement(ByVal work As OpenXmlElement, ByVal answer As OpenXmlElement) As Boolean
        Return String.Equals(ElementText(work), ElementText(answer), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
