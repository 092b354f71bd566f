Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' A workbook opened read-only through the Open XML SDK. Sheet indexes count the workbook's
''' sheets in their order, from 0.
''' </summary>
Partial Public Class SpreadsheetDocument
    Implements IDisposable

    Private ReadOnly _stream As IO.FileStream

    Public ReadOnly Property Document As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

    Public Sub New(ByVal file As IO.FileInfo)
        ' Shared read, so a workbook still open in Excel can be checked.
        _stream = New IO.FileStream(file.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(_stream, False)
    End Sub

    ''' <summary>The index of the sheet with this name, or -1 when there is none.</summary>
    Public Function GetSheetIndex(ByVal sheetName As String) As Integer
        Return GetSheetNames().IndexOf(sheetName)
    End Function

    Public Function GetSheetNames() As List(Of String)
        Return GetSheets().Select(Function(s) s.Name.Value).ToList()
    End Function

    ''' <summary>The workbook's sheets (worksheets and chart sheets) in their order.</summary>
    Public Function GetSheets() As List(Of Sheet)
        Return Document.WorkbookPart.Workbook.Sheets.Elements(Of Sheet)().ToList()
    End Function

    ''' <summary>The part of the worksheet at this index; Nothing for a chart sheet.</summary>
    Public Function GetWorkSheetPart(ByVal sheetIndex As Integer) As WorksheetPart
        Return TryCast(GetSheetPart(sheetIndex), WorksheetPart)
    End Function

    ''' <summary>The part of the sheet at this index: a worksheet's or a chart sheet's; Nothing for an index that the workbook lacks (-1).</summary>
    Friend Function GetSheetPart(ByVal sheetIndex As Integer) As OpenXmlPart
        Dim sheet As Sheet = GetSheets().ElementAtOrDefault(sheetIndex)
        Return If(sheet Is Nothing, Nothing, Document.WorkbookPart.GetPartById(sheet.Id.Value))
    End Function

    Public Function GetWorkSheet(ByVal sheetIndex As Integer) As Worksheet
        Return GetWorkSheetPart(sheetIndex).Worksheet
    End Function

    ''' <summary>The cell at this row and column (both from 1), or Nothing when the sheet has none there.</summary>
    Public Function GetCell(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Cell
        Dim reference As String = GetColumnLetterFromNumber(columnNumber) & rowNumber
        Return GetWorkSheet(sheetIndex).Descendants(Of Cell)().FirstOrDefault(Function(c) reference.Equals(c.CellReference?.Value))
    End Function

    ''' <summary>"A" gives 1, "Z" 26, "AA" 27.</summary>
    Public Shared Function GetColumnNumberFromLetter(ByVal columnLetter As String) As Integer
        Dim number As Integer = 0
        For Each c As Char In columnLetter.ToUpperInvariant()
            number = number * 26 + (AscW(c) - AscW("A"c) + 1)
        Next
        Return number
    End Function

    ''' <summary>1 gives "A", 27 "AA".</summary>
    Public Shared Function GetColumnLetterFromNumber(ByVal columnNumber As Integer) As String
        Dim letters As String = String.Empty
        While columnNumber > 0
            Dim remainder As Integer = (columnNumber - 1) Mod 26
            letters = ChrW(AscW("A"c) + remainder) & letters
            columnNumber = (columnNumber - 1) \ 26
        End While
        Return letters
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Document.Dispose()
        _stream.Dispose()
    End Sub
End Class
