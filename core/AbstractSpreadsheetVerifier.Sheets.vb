Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>Whether the sheets print in the same orientation (none set reads as portrait); works for chart sheets too.</summary>
    Protected Function IsSamePageOrientation(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return WorkDocument.GetPageOrientation(workSheetIndex) = AnswerDocument.GetPageOrientation(answerSheetIndex)
    End Function

    ''' <summary>Whether the sheets' print areas (the sheet's _xlnm.Print_Area name) have the same reference; none on both is the same.</summary>
    Protected Function IsSamePrintArea(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Return String.Equals(GetPrintArea(WorkDocument, workSheetIndex), GetPrintArea(AnswerDocument, answerSheetIndex))
    End Function

    Private Shared Function GetPrintArea(ByVal document As SpreadsheetDocument, ByVal sheetIndex As Integer) As String
        Return document.GetDefinedNames(sheetIndex).FirstOrDefault(Function(d) d.LocalSheetId IsNot Nothing AndAlso d.Name.Value = "_xlnm.Print_Area")?.Text
    End Function

    ''' <summary>
    ''' Whether the sheets' printOptions match: gridlines and row and column headings printed and,
    ''' unless ignoreCentering, centring on the page. A missing element or attribute reads as off.
    ''' </summary>
    Protected Function IsSamePrintOptions(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal ignoreCentering As Boolean) As Boolean
        Dim work As PrintOptions = If(WorkDocument.GetWorkSheet(workSheetIndex).GetFirstChild(Of PrintOptions)(), New PrintOptions())
        Dim answer As PrintOptions = If(AnswerDocument.GetWorkSheet(answerSheetIndex).GetFirstChild(Of PrintOptions)(), New PrintOptions())
        Dim isOn = Function(value As DocumentFormat.OpenXml.BooleanValue) value IsNot Nothing AndAlso value.Value
        Return isOn(work.GridLines) = isOn(answer.GridLines) AndAlso isOn(work.Headings) = isOn(answer.Headings) AndAlso
            (ignoreCentering OrElse (isOn(work.HorizontalCentered) = isOn(answer.HorizontalCentered) AndAlso
                                     isOn(work.VerticalCentered) = isOn(answer.VerticalCentered)))
    End Function

    ''' <summary>Whether the sheet (worksheet or chart sheet) of this name has the same headers and footers in both workbooks.</summary>
    Protected Function IsSameHeaderFooter(ByVal sheetName As String) As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
        If workSheetIndex < 0 Then Return False
        Return IsSameHeaderFooter(workSheetIndex, AnswerDocument.GetSheetIndex(sheetName))
    End Function

    ''' <summary>
    ''' Whether the sheets have the same header and footer texts (odd, even and first page); a
    ''' missing headerFooter or text reads as empty.
    ''' </summary>
    Protected Function IsSameHeaderFooter(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Dim work As HeaderFooter = GetHeaderFooter(WorkDocument, workSheetIndex)
        Dim answer As HeaderFooter = GetHeaderFooter(AnswerDocument, answerSheetIndex)
        Dim texts = Function(h As HeaderFooter) New String() {
            h?.OddHeader?.Text, h?.OddFooter?.Text, h?.EvenHeader?.Text, h?.EvenFooter?.Text, h?.FirstHeader?.Text, h?.FirstFooter?.Text}
        Return texts(work).Select(Function(t) If(t, "")).SequenceEqual(texts(answer).Select(Function(t) If(t, "")))
    End Function

    ''' <summary>Whether the sheet's header is the answer's, or else the given text (Nothing: no other is accepted).</summary>
    Protected Function IsSameHeader(ByVal sheetName As String, ByVal expectedText As String) As Boolean
        Return IsSameHeaderFooterText(sheetName, expectedText, Function(h) h?.OddHeader?.Text)
    End Function

    ''' <summary>Whether the sheet's footer is the answer's, or else the given text (Nothing: no other is accepted).</summary>
    Protected Function IsSameFooter(ByVal sheetName As String, ByVal expectedText As String) As Boolean
        Return IsSameHeaderFooterText(sheetName, expectedText, Function(h) h?.OddFooter?.Text)
    End Function

    Private Function IsSameHeaderFooterText(ByVal sheetName As String, ByVal expectedText As String, ByVal text As Func(Of HeaderFooter, String)) As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
        If workSheetIndex < 0 Then Return False
        Dim work As String = If(text(GetHeaderFooter(WorkDocument, workSheetIndex)), "")
        Dim answer As String = If(text(GetHeaderFooter(AnswerDocument, AnswerDocument.GetSheetIndex(sheetName))), "")
        Return work = answer OrElse (expectedText IsNot Nothing AndAlso work = expectedText)
    End Function

    Private Shared Function GetHeaderFooter(ByVal document As SpreadsheetDocument, ByVal sheetIndex As Integer) As HeaderFooter
        Return document.GetSheetRootElement(sheetIndex).GetFirstChild(Of HeaderFooter)()
    End Function

    ''' <summary>Whether the sheets' first sheet views have the same zoom (none set reads as 100%).</summary>
    Protected Function IsSameSheetZoomScale(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer) As Boolean
        Dim zoom = Function(document As SpreadsheetDocument, sheetIndex As Integer) As UInteger
                       Dim scale As DocumentFormat.OpenXml.UInt32Value = document.GetWorkSheet(sheetIndex).SheetViews?.GetFirstChild(Of SheetView)()?.ZoomScale
                       Return If(scale Is Nothing, 100UI, scale.Value)
                   End Function
        Return zoom(WorkDocument, workSheetIndex) = zoom(AnswerDocument, answerSheetIndex)
    End Function

    ''' <summary>
    ''' Whether the sheet of this name has the same tab colour in both workbooks (rgb, theme, tint,
    ''' indexed, auto); no colour on both is the same.
    ''' </summary>
    Protected Function IsSameTabColor(ByVal sheetName As String) As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
        If workSheetIndex < 0 Then Return False
        Dim work As TabColor = WorkDocument.GetTabColor(workSheetIndex)
        Dim answer As TabColor = AnswerDocument.GetTabColor(AnswerDocument.GetSheetIndex(sheetName))
        Return String.Equals(work?.Rgb?.Value, answer?.Rgb?.Value, StringComparison.OrdinalIgnoreCase) AndAlso
            Equals(work?.Theme?.Value, answer?.Theme?.Value) AndAlso Equals(work?.Tint?.Value, answer?.Tint?.Value) AndAlso
            Equals(work?.Indexed?.Value, answer?.Indexed?.Value) AndAlso Equals(work?.Auto?.Value, answer?.Auto?.Value)
    End Function

    ''' <summary>
    ''' Whether the column (from 1) has the same width in both sheets, within allowRange either way.
    ''' No col element on both sides is the same (both default); on one side only it is not.
    ''' </summary>
    Protected Function IsSameColumnWidth(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal columnNumber As Integer, ByVal allowRange As Double) As Boolean
        Dim work As DocumentFormat.OpenXml.DoubleValue = WorkDocument.GetColumn(workSheetIndex, columnNumber)?.Width
        Dim answer As DocumentFormat.OpenXml.DoubleValue = AnswerDocument.GetColumn(answerSheetIndex, columnNumber)?.Width
        If work Is Nothing OrElse answer Is Nothing Then Return work Is Nothing AndAlso answer Is Nothing
        Return Math.Abs(work.Value - answer.Value) <= allowRange
    End Function
End Class
