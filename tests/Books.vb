Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core

' The tests share the user's registry values and files: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Makes the tests' workbooks and runs a checker on them as the host does.</summary>
Public Module Books

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "zalrovan-tests")

    ''' <summary>Saves a workbook that build fills, under a new name or the one given.</summary>
    Public Function Book(ByVal build As Action(Of XLWorkbook), Optional ByVal name As String = Nothing) As IO.FileInfo
        Dim file = NewFile(name)
        Using workbook As New XLWorkbook()
            build(workbook)
            workbook.SaveAs(file.FullName)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' A workbook of one sheet of this name, that fill makes and change, when given, then alters
    ''' (the work file's one change).
    ''' </summary>
    Public Function Sheet(ByVal name As String, Optional ByVal fill As Action(Of IXLWorksheet) = Nothing, Optional ByVal change As Action(Of IXLWorksheet) = Nothing) As IO.FileInfo
        Return Book(Sub(wb)
                        Dim worksheet = wb.AddWorksheet(name)
                        fill?.Invoke(worksheet)
                        change?.Invoke(worksheet)
                    End Sub)
    End Function

    ''' <summary>A copy of the file, changed through the Open XML SDK.</summary>
    Public Function Edit(ByVal file As IO.FileInfo, ByVal change As Action(Of DocumentFormat.OpenXml.Packaging.SpreadsheetDocument)) As IO.FileInfo
        Dim copy = file.CopyTo(NewFile(Nothing).FullName)
        Using document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(copy.FullName, True)
            change(document)
        End Using
        Return copy
    End Function

    ''' <summary>A copy of the file whose first sheet is moved to the end of the sheet order.</summary>
    Public Function FirstSheetLast(ByVal file As IO.FileInfo) As IO.FileInfo
        Return Edit(file, Sub(d)
                              Dim sheets = d.WorkbookPart.Workbook.Sheets
                              sheets.AppendChild(sheets.FirstChild.CloneNode(True))
                              sheets.FirstChild.Remove()
                          End Sub)
    End Function

    ''' <summary>A copy of the file with its first worksheet's part changed through the Open XML SDK.</summary>
    Public Function EditSheet(ByVal file As IO.FileInfo, ByVal change As Action(Of WorksheetPart)) As IO.FileInfo
        Return Edit(file, Sub(d) change(d.WorkbookPart.WorksheetParts.First()))
    End Function

    ''' <summary>Runs the checker T on the work and answer files, as the host calls it.</summary>
    Public Function Check(Of T As {AbstractSpreadsheetVerifier, New})(ByVal work As IO.FileInfo, ByVal answer As IO.FileInfo, Optional ByVal real As Boolean = False, Optional ByVal subFiles() As IO.FileInfo = Nothing) As Boolean
        Dim mode = If(real, AbstractSpreadsheetVerifier.TestMode.Real, AbstractSpreadsheetVerifier.TestMode.Practice)
        Return New T().Verify(work, answer, mode, If(subFiles, New IO.FileInfo() {}))
    End Function

    ''' <summary>
    ''' Gives the sheet a drawing that holds these anchors (xdr:, a:, c: and r: prefixes). Each
    ''' chart's XML (the inside of c:chartSpace) becomes a chart part, whose id replaces "{chart0}",
    ''' "{chart1}"... in the anchors.
    ''' </summary>
    Public Sub AddDrawing(ByVal document As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument, ByVal sheetIndex As Integer, ByVal anchors As String, ByVal ParamArray charts() As String)
        Dim sheet = document.WorkbookPart.Workbook.Sheets.Elements(Of Spreadsheet.Sheet)().ElementAt(sheetIndex)
        Dim sheetPart = CType(document.WorkbookPart.GetPartById(sheet.Id.Value), WorksheetPart)
        Dim drawings = sheetPart.AddNewPart(Of DrawingsPart)()
        For i = 0 To charts.Length - 1
            Dim chart = drawings.AddNewPart(Of ChartPart)()
            chart.ChartSpace = New DocumentFormat.OpenXml.Drawing.Charts.ChartSpace(
                "<c:chartSpace " & Namespaces & ">" & charts(i) & "</c:chartSpace>")
            anchors = anchors.Replace("{chart" & i & "}", drawings.GetIdOfPart(chart))
        Next
        drawings.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing(
            "<xdr:wsDr " & Namespaces & ">" & anchors & "</xdr:wsDr>")
        ' The drawing goes before the parts that the schema puts after it.
        Dim drawing = New Spreadsheet.Drawing() With {.Id = sheetPart.GetIdOfPart(drawings)}
        Dim after = sheetPart.Worksheet.ChildElements.FirstOrDefault(Function(e) TypeOf e Is Spreadsheet.LegacyDrawing OrElse TypeOf e Is Spreadsheet.TableParts OrElse TypeOf e Is Spreadsheet.WorksheetExtensionList)
        If after Is Nothing Then sheetPart.Worksheet.Append(drawing) Else sheetPart.Worksheet.InsertBefore(drawing, after)
    End Sub

    ''' <summary>A two-cell anchor from (column, row) to (column, row), counted from 0, around this content.</summary>
    Public Function Anchor(ByVal fromColumn As Integer, ByVal fromRow As Integer, ByVal toColumn As Integer, ByVal toRow As Integer, ByVal content As String) As String
        Return String.Format("<xdr:twoCellAnchor><xdr:from><xdr:col>{0}</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>{1}</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from>" &
                             "<xdr:to><xdr:col>{2}</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>{3}</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:to>{4}<xdr:clientData/></xdr:twoCellAnchor>",
                             fromColumn, fromRow, toColumn, toRow, content)
    End Function

    ''' <summary>A graphic frame that shows the chart with this relationship id, e.g. "{chart0}".</summary>
    Public Function ChartFrame(ByVal chartId As String, Optional ByVal name As String = "Chart 1") As String
        Return "<xdr:graphicFrame macro=""""><xdr:nvGraphicFramePr><xdr:cNvPr id=""2"" name=""" & name & """/><xdr:cNvGraphicFramePr/></xdr:nvGraphicFramePr>" &
               "<xdr:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""0"" cy=""0""/></xdr:xfrm><a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/chart"">" &
               "<c:chart r:id=""" & chartId & """/></a:graphicData></a:graphic></xdr:graphicFrame>"
    End Function

    Private Const Namespaces As String =
        "xmlns:xdr=""http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    Private Function NewFile(ByVal name As String) As IO.FileInfo
        Dim folderOfFile = IO.Path.Combine(Folder, Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folderOfFile)
        Return New IO.FileInfo(IO.Path.Combine(folderOfFile, If(name, "book.xlsx")))
    End Function
End Module
