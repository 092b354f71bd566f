Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class SpreadsheetDocument

    ''' <summary>The workbook's workbookPr; one with no attributes when the workbook has none.</summary>
    Public Function GetWorkbookProperties() As WorkbookProperties
        Return If(Document.WorkbookPart.Workbook.WorkbookProperties, New WorkbookProperties())
    End Function

    ''' <summary>
    ''' The defined names in force on the sheet at this index: the workbook's own (no localSheetId)
    ''' and the sheet's local ones (localSheetId = the index), local ones first as they win.
    ''' </summary>
    Public Function GetDefinedNames(ByVal sheetIndex As Integer) As List(Of DefinedName)
        Dim definedNames As DefinedNames = Document.WorkbookPart.Workbook.DefinedNames
        If definedNames Is Nothing Then Return New List(Of DefinedName)()
        Return definedNames.Elements(Of DefinedName)().
            Where(Function(d) d.LocalSheetId Is Nothing OrElse d.LocalSheetId.Value = sheetIndex).
            OrderBy(Function(d) d.LocalSheetId Is Nothing).ToList()
    End Function

    ''' <summary>Whether the sheet at this index is shown (neither hidden nor very hidden); a missing sheet (-1) is not.</summary>
    Public Function IsVisibleSheet(ByVal sheetIndex As Integer) As Boolean
        If sheetIndex < 0 Then Return False
        Dim state As EnumValue(Of SheetStateValues) = GetSheets()(sheetIndex).State
        Return state Is Nothing OrElse state.Value = SheetStateValues.Visible
    End Function

    Public Function IsVisibleColumn(ByVal sheetIndex As Integer, ByVal columnLetter As String) As Boolean
        Dim column As Column = GetColumn(sheetIndex, GetColumnNumberFromLetter(columnLetter))
        Return column?.Hidden Is Nothing OrElse Not column.Hidden.Value
    End Function

    ''' <summary>Whether the column's width was fitted to its contents (bestFit).</summary>
    Public Function IsBestFitColumn(ByVal sheetIndex As Integer, ByVal columnLetter As String) As Boolean
        Dim column As Column = GetColumn(sheetIndex, GetColumnNumberFromLetter(columnLetter))
        Return column?.BestFit IsNot Nothing AndAlso column.BestFit.Value
    End Function

    ''' <summary>The col element whose min..max range holds this column (from 1), or Nothing when none does.</summary>
    Public Function GetColumn(ByVal sheetIndex As Integer, ByVal columnNumber As Integer) As Column
        Return GetWorkSheet(sheetIndex).Elements(Of Columns)().SelectMany(Function(c) c.Elements(Of Column)()).
            FirstOrDefault(Function(c) c.Min.Value <= columnNumber AndAlso columnNumber <= c.Max.Value)
    End Function

    ''' <summary>The row element with this row index (from 1), or Nothing when the sheet stores none.</summary>
    Public Function GetRow(ByVal sheetIndex As Integer, ByVal rowIndex As Integer) As Row
        Dim sheetData As SheetData = GetWorkSheet(sheetIndex).GetFirstChild(Of SheetData)()
        Return sheetData?.Elements(Of Row)().FirstOrDefault(Function(r) r.RowIndex IsNot Nothing AndAlso r.RowIndex.Value = rowIndex)
    End Function

    ''' <summary>The worksheet's manual row (page) breaks, or Nothing when it has none.</summary>
    Public Function GetRowBreaks(ByVal sheetIndex As Integer) As RowBreaks
        Return GetWorkSheet(sheetIndex).GetFirstChild(Of RowBreaks)()
    End Function

    Public Function GetPageSetup(ByVal sheetIndex As Integer) As PageSetup
        Return GetWorkSheet(sheetIndex).GetFirstChild(Of PageSetup)()
    End Function

    ''' <summary>
    ''' Whether the sheet prints fitted to pages (sheetPr/pageSetUpPr fitToPage). A chart sheet
    ''' has no such setting: it always prints scaled to the page.
    ''' </summary>
    Public Function IsFitToPage(ByVal sheetIndex As Integer) As Boolean
        Dim worksheet As Worksheet = TryCast(GetSheetRootElement(sheetIndex), Worksheet)
        If worksheet Is Nothing Then Return True
        Dim fitToPage As BooleanValue = worksheet.SheetProperties?.PageSetupProperties?.FitToPage
        Return fitToPage IsNot Nothing AndAlso fitToPage.Value
    End Function

    ''' <summary>The root element of the sheet at this index: a Worksheet, or a Chartsheet for a chart sheet.</summary>
    Friend Function GetSheetRootElement(ByVal sheetIndex As Integer) As OpenXmlPartRootElement
        Return GetSheetPart(sheetIndex).RootElement
    End Function

    ''' <summary>The print orientation of a worksheet or chart sheet; portrait when none or "default" is set.</summary>
    Friend Function GetPageOrientation(ByVal sheetIndex As Integer) As OrientationValues
        Dim root As OpenXmlPartRootElement = GetSheetRootElement(sheetIndex)
        Dim orientation As EnumValue(Of OrientationValues) =
            If(TypeOf root Is Chartsheet, root.GetFirstChild(Of ChartSheetPageSetup)()?.Orientation, root.GetFirstChild(Of PageSetup)()?.Orientation)
        If orientation Is Nothing OrElse orientation.Value = OrientationValues.Default Then Return OrientationValues.Portrait
        Return orientation.Value
    End Function

    ''' <summary>The tab colour of a worksheet or chart sheet, or Nothing when it has none.</summary>
    Friend Function GetTabColor(ByVal sheetIndex As Integer) As TabColor
        Dim root As OpenXmlPartRootElement = GetSheetRootElement(sheetIndex)
        Return If(TryCast(root, Worksheet)?.SheetProperties?.TabColor, TryCast(root, Chartsheet)?.ChartSheetProperties?.TabColor)
    End Function
End Class
