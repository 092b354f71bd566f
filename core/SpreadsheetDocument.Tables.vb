Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel

Partial Public Class SpreadsheetDocument

    ''' <summary>The worksheet's tables, in the order of its tableParts.</summary>
    Public Function GetTables(ByVal sheetIndex As Integer) As List(Of Table)
        Dim part As WorksheetPart = GetWorkSheetPart(sheetIndex)
        Return part.Worksheet.Descendants(Of TablePart)().
            Select(Function(t) DirectCast(part.GetPartById(t.Id.Value), TableDefinitionPart).Table).ToList()
    End Function

    ''' <summary>The worksheet's sort state (its own or its auto filter's) over exactly this range, or Nothing.</summary>
    Public Function GetSortState(ByVal sheetIndex As Integer, ByVal reference As String) As SortState
        Return GetWorkSheet(sheetIndex).Descendants(Of SortState)().FirstOrDefault(Function(s) reference.Equals(s.Reference?.Value))
    End Function

    ''' <summary>The worksheet's conditional formatting blocks (not those of its extension list).</summary>
    Public Function GetConditionalFormattings(ByVal sheetIndex As Integer) As IEnumerable(Of ConditionalFormatting)
        Return GetWorkSheet(sheetIndex).Elements(Of ConditionalFormatting)()
    End Function

    ''' <summary>The first conditional formatting block whose ranges include this one, or Nothing.</summary>
    Public Function GetConditionalFormatting(ByVal sheetIndex As Integer, ByVal reference As String) As ConditionalFormatting
        Return GetConditionalFormattings(sheetIndex).FirstOrDefault(Function(c) c.SequenceOfReferences.InnerText.Split(" "c).Contains(reference))
    End Function

    ''' <summary>The x14 conditional formatting blocks of the worksheet's extension list (data bars, icon sets...).</summary>
    Friend Function GetX14ConditionalFormattings(ByVal sheetIndex As Integer) As IEnumerable(Of X14.ConditionalFormatting)
        Return GetWorkSheet(sheetIndex).Descendants(Of X14.ConditionalFormatting)()
    End Function

    ''' <summary>The first x14 conditional formatting block whose ranges (xm:sqref) include this one, or Nothing.</summary>
    Public Function GetX14ConditionalFormatting(ByVal sheetIndex As Integer, ByVal reference As String) As X14.ConditionalFormatting
        Return GetX14ConditionalFormattings(sheetIndex).FirstOrDefault(Function(c) X14References(c).Contains(reference))
    End Function

    ''' <summary>The ranges of an x14 block, e.g. {"B4:B23", "D4:D23"}.</summary>
    Friend Shared Function X14References(ByVal formatting As X14.ConditionalFormatting) As String()
        Dim sqref = formatting.GetFirstChild(Of DocumentFormat.OpenXml.Office.Excel.ReferenceSequence)()
        Return If(sqref Is Nothing, New String() {}, sqref.Text.Split(" "c))
    End Function

    ''' <summary>The merged range with exactly this reference (e.g. "A1:D1"), or Nothing; Nothing too for a missing sheet (-1).</summary>
    Public Function GetMergeCell(ByVal sheetIndex As Integer, ByVal reference As String) As MergeCell
        If sheetIndex < 0 Then Return Nothing
        Return GetWorkSheet(sheetIndex).Descendants(Of MergeCell)().FirstOrDefault(Function(m) reference.Equals(m.Reference?.Value))
    End Function
End Class
