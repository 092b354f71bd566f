Imports System.Globalization
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>Whether the cell reads as the answer's (SpreadsheetDocument.GetCellText).</summary>
    Protected Function IsSameString(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Boolean
        Return IsSameStrings(workSheetIndex, answerSheetIndex, rowNumber, columnNumber, rowNumber, columnNumber)
    End Function

    Protected Function IsSameString(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String) As Boolean
        Return IsSameString(workSheetIndex, answerSheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter))
    End Function

    ''' <summary>The cell on the sheet of this name in each workbook; a sheet missing on either side fails.</summary>
    Protected Function IsSameString(ByVal sheetName As String, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Boolean
        Return IsSameString(WorkDocument.GetSheetIndex(sheetName), AnswerDocument.GetSheetIndex(sheetName), rowNumber, columnNumber)
    End Function

    Protected Function IsSameString(ByVal sheetName As String, ByVal rowNumber As Integer, ByVal columnLetter As String) As Boolean
        Return IsSameString(sheetName, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter))
    End Function

    Protected Function IsSameString(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal indexType As SheetIndexType) As Boolean
        Return IsSameString(workSheetIndex, answerSheetIndex, rowNumber, columnNumber)
    End Function

    Protected Function IsSameString(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal indexType As SheetIndexType) As Boolean
        Return IsSameString(workSheetIndex, answerSheetIndex, rowNumber, columnLetter)
    End Function

    ''' <summary>One index for both workbooks.</summary>
    Protected Function IsSameString(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal indexType As SheetIndexType) As Boolean
        Return IsSameString(sheetIndex, sheetIndex, rowNumber, columnNumber)
    End Function

    ''' <summary>Every cell of the block from the first cell to the last.</summary>
    Protected Function IsSameString(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal firstRow As Integer, ByVal firstColumnLetter As String, ByVal lastRow As Integer, ByVal lastColumnLetter As String, ByVal indexType As SheetIndexType) As Boolean
        Return IsSameStrings(workSheetIndex, answerSheetIndex, firstRow, SpreadsheetDocument.GetColumnNumberFromLetter(firstColumnLetter), lastRow, SpreadsheetDocument.GetColumnNumberFromLetter(lastColumnLetter))
    End Function

    ''' <summary>Every cell of the block, with one index for both workbooks.</summary>
    Protected Function IsSameString(ByVal sheetIndex As Integer, ByVal firstRow As Integer, ByVal firstColumnLetter As String, ByVal lastRow As Integer, ByVal lastColumnLetter As String, ByVal indexType As SheetIndexType) As Boolean
        Return IsSameString(sheetIndex, sheetIndex, firstRow, firstColumnLetter, lastRow, lastColumnLetter, indexType)
    End Function

    ''' <summary>Whether every cell of the block reads as the answer's; a missing sheet on either side fails.</summary>
    Private Function IsSameStrings(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer) As Boolean
        If workSheetIndex < 0 OrElse answerSheetIndex < 0 Then Return False
        For row As Integer = firstRow To lastRow
            For column As Integer = firstColumn To lastColumn
                If Not String.Equals(WorkDocument.GetCellText(workSheetIndex, row, column), AnswerDocument.GetCellText(answerSheetIndex, row, column)) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Whether the cell's formula (SpreadsheetDocument.GetCellFormula) is the answer's cell's, no
    ''' formula on both sides counting as the same, or else one of the expected formulas (written
    ''' without "="). Nothing for the list means "as in the answer" only. A missing sheet fails.
    ''' </summary>
    Protected Function IsSameFormulaA1(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal answerSheetIndex As Integer, Optional ByVal expectedFormulas As List(Of String) = Nothing) As Boolean
        If workSheetIndex < 0 OrElse answerSheetIndex < 0 Then Return False
        Dim formula As String = WorkDocument.GetCellFormula(workSheetIndex, rowNumber, columnNumber)
        If formula IsNot Nothing AndAlso expectedFormulas IsNot Nothing AndAlso expectedFormulas.Contains(formula) Then Return True
        Return String.Equals(formula, AnswerDocument.GetCellFormula(answerSheetIndex, rowNumber, columnNumber))
    End Function

    Protected Function IsSameFormulaA1(ByVal workSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String, ByVal answerSheetIndex As Integer, Optional ByVal expectedFormulas As List(Of String) = Nothing) As Boolean
        Return IsSameFormulaA1(workSheetIndex, rowNumber, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex, expectedFormulas)
    End Function

    ''' <summary>One index for both workbooks.</summary>
    Protected Function IsSameFormulaA1(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal expectedFormulas As List(Of String), ByVal indexType As SheetIndexType) As Boolean
        Return IsSameFormulaA1(sheetIndex, rowNumber, columnNumber, sheetIndex, expectedFormulas)
    End Function

    ''' <summary>Whether the sheet's page margins (left, right, top, bottom, header, footer) are the answer's. One index for both workbooks.</summary>
    Protected Function IsSamePageMargins(ByVal sheetIndex As Integer, ByVal indexType As SheetIndexType) As Boolean
        Dim work As PageMargins = WorkDocument.GetWorkSheet(sheetIndex).GetFirstChild(Of PageMargins)()
        Dim answer As PageMargins = AnswerDocument.GetWorkSheet(sheetIndex).GetFirstChild(Of PageMargins)()
        If IsExistEither(work, answer) Then Return False
        Return work Is Nothing OrElse
            IsSameVal_OpenXmlSimpleType(work.Left, answer.Left) AndAlso IsSameVal_OpenXmlSimpleType(work.Right, answer.Right) AndAlso
            IsSameVal_OpenXmlSimpleType(work.Top, answer.Top) AndAlso IsSameVal_OpenXmlSimpleType(work.Bottom, answer.Bottom) AndAlso
            IsSameVal_OpenXmlSimpleType(work.Header, answer.Header) AndAlso IsSameVal_OpenXmlSimpleType(work.Footer, answer.Footer)
    End Function

    ''' <summary>
    ''' Whether the row (or, when isColumn, the column) has the answer's outline level and is hidden
    ''' by its outline as in the answer (shown or collapsed). No row or column element reads as level
    ''' 0, shown. One index for both workbooks; a missing sheet fails.
    ''' </summary>
    Protected Function IsSameOutlineLevel(ByVal sheetIndex As Integer, ByVal number As Integer, ByVal isColumn As Boolean, ByVal indexType As SheetIndexType) As Boolean
        If sheetIndex < 0 Then Return False
        If isColumn Then
            Dim workColumn As Column = WorkDocument.GetColumn(sheetIndex, number)
            Dim answerColumn As Column = AnswerDocument.GetColumn(sheetIndex, number)
            Return IsSameOutline(workColumn?.OutlineLevel, answerColumn?.OutlineLevel, workColumn?.Hidden, answerColumn?.Hidden)
        End If
        Dim workRow As Row = WorkDocument.GetRow(sheetIndex, number)
        Dim answerRow As Row = AnswerDocument.GetRow(sheetIndex, number)
        Return IsSameOutline(workRow?.OutlineLevel, answerRow?.OutlineLevel, workRow?.Hidden, answerRow?.Hidden)
    End Function

    Private Function IsSameOutline(ByVal workLevel As ByteValue, ByVal answerLevel As ByteValue, ByVal workHidden As BooleanValue, ByVal answerHidden As BooleanValue) As Boolean
        Return IsSameValOrDefault(workLevel, answerLevel, New ByteValue(CByte(0))) AndAlso IsSameValOrDefault(workHidden, answerHidden, New BooleanValue(False))
    End Function

    ''' <summary>
    ''' Whether the sheet's first view shows the sheet as the answer's does: view (normal, page
    ''' layout, page break preview), formulas, gridlines, headings, zeros, right-to-left, ruler,
    ''' outline symbols, white space, default gridline colour. An attribute left out reads as its
    ''' schema default. Zoom, scroll position, selection and the selected tab are not compared.
    ''' One index for both workbooks.
    ''' </summary>
    Protected Function IsSameSheetViewValues(ByVal sheetIndex As Integer, ByVal indexType As SheetIndexType) As Boolean
        Dim work As SheetView = WorkDocument.GetWorkSheet(sheetIndex).SheetViews?.GetFirstChild(Of SheetView)()
        Dim answer As SheetView = AnswerDocument.GetWorkSheet(sheetIndex).SheetViews?.GetFirstChild(Of SheetView)()
        If IsExistEither(work, answer) Then Return False
        If work Is Nothing Then Return True
        Dim yes As New BooleanValue(True)
        Dim no As New BooleanValue(False)
        Return IsSameValOrDefault(work.View, answer.View, New EnumValue(Of SheetViewValues)(SheetViewValues.Normal)) AndAlso
            IsSameValOrDefault(work.ShowFormulas, answer.ShowFormulas, no) AndAlso
            IsSameValOrDefault(work.ShowGridLines, answer.ShowGridLines, yes) AndAlso
            IsSameValOrDefault(work.ShowRowColHeaders, answer.ShowRowColHeaders, yes) AndAlso
            IsSameValOrDefault(work.ShowZeros, answer.ShowZeros, yes) AndAlso
            IsSameValOrDefault(work.RightToLeft, answer.RightToLeft, no) AndAlso
            IsSameValOrDefault(work.ShowRuler, answer.ShowRuler, yes) AndAlso
            IsSameValOrDefault(work.ShowOutlineSymbols, answer.ShowOutlineSymbols, yes) AndAlso
            IsSameValOrDefault(work.ShowWhiteSpace, answer.ShowWhiteSpace, yes) AndAlso
            IsSameValOrDefault(work.DefaultGridColor, answer.DefaultGridColor, yes)
    End Function

    ''' <summary>
    ''' Whether two attribute values are the same: missing on both sides is the same, on one side
    ''' only it is not. Booleans compare by value (1 and true alike), decimals by number (6 and 6.0
    ''' alike), the rest by their text; given a tolerance, numbers that far apart or nearer pass.
    ''' </summary>
    Protected Function IsSameVal_OpenXmlSimpleType(Of T As OpenXmlSimpleType)(ByVal work As T, ByVal answer As T, Optional ByVal tolerance As Double = 0) As Boolean
        If IsExistEither(work, answer) Then Return False
        If work Is Nothing Then Return True
        Dim workNumber, answerNumber As Double
        If tolerance > 0 AndAlso Double.TryParse(work.InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, workNumber) AndAlso
            Double.TryParse(answer.InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, answerNumber) Then
            Return System.Math.Abs(workNumber - answerNumber) <= tolerance
        End If
        Return String.Equals(GetValueText(work), GetValueText(answer))
    End Function

    Private Shared Function GetValueText(ByVal value As OpenXmlSimpleType) As String
        If TypeOf value Is BooleanValue Then Return CType(value, BooleanValue).Value.ToString()
        If TypeOf value Is DoubleValue Then Return CType(value, DoubleValue).Value.ToString("R", CultureInfo.InvariantCulture)
        Return value.InnerText
    End Function

    ''' <summary>As IsSameVal_OpenXmlSimpleType, a missing value reading as the schema's default.</summary>
    Private Function IsSameValOrDefault(ByVal work As OpenXmlSimpleType, ByVal answer As OpenXmlSimpleType, ByVal defaultValue As OpenXmlSimpleType) As Boolean
        Return IsSameVal_OpenXmlSimpleType(If(work, defaultValue), If(answer, defaultValue))
    End Function

    ''' <summary>
    ''' Whether two chart flags (c:showVal and the like) are the same. A flag without val is on, as
    ''' the schema says; a flag present on one side only is not the same.
    ''' </summary>
    Protected Function IsSameBooleanTypeVal(Of T As DocumentFormat.OpenXml.Drawing.Charts.BooleanType)(ByVal work As T, ByVal answer As T) As Boolean
        If IsExistEither(work, answer) Then Return False
        Return work Is Nothing OrElse IsSameValOrDefault(work.Val, answer.Val, New BooleanValue(True))
    End Function

    ''' <summary>Whether exactly one of the two exists (the other is Nothing).</summary>
    Protected Function IsExistEither(Of T)(ByVal first As T, ByVal second As T) As Boolean
        Return (first Is Nothing) <> (second Is Nothing)
    End Function
End Class
