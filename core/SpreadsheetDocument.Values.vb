Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class SpreadsheetDocument

    ''' <summary>
    ''' In a formula: a string, a quoted sheet name or a bracketed part (kept as they are), a cell
    ''' reference, a range of whole columns or a range of whole rows.
    ''' </summary>
    Private Shared ReadOnly FormulaReference As New Regex(
        "(?<kept>""(?:[^""]|"""")*""|'(?:[^']|'')*'|\[(?:[^\[\]]|\[[^\[\]]*\])*\])" &
        "|(?<![\w.$])(?<c1>\$?[A-Z]{1,3})(?<r1>\$?[0-9]+)(?![\w(!.])" &
        "|(?<![\w.$])(?<c1>\$?[A-Z]{1,3}):(?<c2>\$?[A-Z]{1,3})(?![\w(!.])" &
        "|(?<![\w.$])(?<r1>\$?[0-9]+):(?<r2>\$?[0-9]+)(?![\w(!.])")

    ''' <summary>
    ''' The cell's value as text: a shared or inline string without its phonetic guide, a number in
    ''' its shortest form (so 1 and 1.0 read alike), else the stored value (a formula's result, an
    ''' error such as #REF!, a boolean as 1 or 0). An empty or missing cell reads as "".
    ''' </summary>
    Public Function GetCellText(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As String
        Dim cell As Cell = GetCell(sheetIndex, rowNumber, columnNumber)
        If cell Is Nothing Then Return String.Empty
        Dim type As CellValues = If(cell.DataType?.Value, CellValues.Number)
        If type = CellValues.InlineString Then Return If(cell.InlineString Is Nothing, String.Empty, GetRichText(cell.InlineString))
        If cell.CellValue Is Nothing Then Return String.Empty

        Dim value As String = cell.CellValue.Text
        Dim number As Double
        Select Case type
            Case CellValues.SharedString
                Return GetRichText(Document.WorkbookPart.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem)().ElementAt(Integer.Parse(value, CultureInfo.InvariantCulture)))
            Case CellValues.Number
                If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number.ToString("R", CultureInfo.InvariantCulture)
        End Select
        Return value
    End Function

    ''' <summary>
    ''' The cell's formula as its own A1 text, without "=" (a shared formula is written out for this
    ''' cell from the formula it shares); Nothing when the cell holds no formula.
    ''' </summary>
    Public Function GetCellFormula(ByVal sheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As String
        Dim formula As CellFormula = GetCell(sheetIndex, rowNumber, columnNumber)?.CellFormula
        If formula Is Nothing Then Return Nothing
        If Not IsShared(formula) OrElse formula.Text <> String.Empty Then Return formula.Text

        ' The other cells of a shared formula keep only its number; the first one holds the text.
        Dim master As CellFormula = GetWorkSheet(sheetIndex).Descendants(Of CellFormula)().First(
            Function(f) IsShared(f) AndAlso f.SharedIndex.Value = formula.SharedIndex.Value AndAlso f.Text <> String.Empty)
        Dim reference As String = CType(master.Parent, Cell).CellReference.Value
        Dim letters As String = reference.TrimEnd("0123456789".ToCharArray())
        Return MoveFormula(master.Text, rowNumber - Integer.Parse(reference.Substring(letters.Length), CultureInfo.InvariantCulture), columnNumber - GetColumnNumberFromLetter(letters))
    End Function

    Private Shared Function IsShared(ByVal formula As CellFormula) As Boolean
        Return formula.FormulaType IsNot Nothing AndAlso formula.FormulaType.Value = CellFormulaValues.Shared
    End Function

    ''' <summary>The formula as Excel writes it when copied this many rows down and columns right.</summary>
    Private Shared Function MoveFormula(ByVal formula As String, ByVal rowOffset As Integer, ByVal columnOffset As Integer) As String
        Return FormulaReference.Replace(formula,
            Function(m)
                If m.Groups("kept").Success Then Return m.Value
                Dim moved As String = String.Empty
                If m.Groups("c1").Success Then moved = MoveColumn(m.Groups("c1").Value, columnOffset)
                If m.Groups("r1").Success AndAlso m.Groups("c1").Success Then Return moved & MoveRow(m.Groups("r1").Value, rowOffset)
                If m.Groups("c2").Success Then Return moved & ":" & MoveColumn(m.Groups("c2").Value, columnOffset)
                Return MoveRow(m.Groups("r1").Value, rowOffset) & ":" & MoveRow(m.Groups("r2").Value, rowOffset)
            End Function)
    End Function

    ''' <summary>A column part such as "B" or "$B": moved unless it is absolute.</summary>
    Private Shared Function MoveColumn(ByVal column As String, ByVal offset As Integer) As String
        If column.StartsWith("$") Then Return column
        Return GetColumnLetterFromNumber(GetColumnNumberFromLetter(column) + offset)
    End Function

    ''' <summary>A row part such as "7" or "$7": moved unless it is absolute.</summary>
    Private Shared Function MoveRow(ByVal row As String, ByVal offset As Integer) As String
        If row.StartsWith("$") Then Return row
        Return (Integer.Parse(row, CultureInfo.InvariantCulture) + offset).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The text of a shared or inline string: its own text and its runs', not the phonetic guide.</summary>
    Private Shared Function GetRichText(ByVal item As DocumentFormat.OpenXml.OpenXmlElement) As String
        Return String.Concat(item.Elements(Of Text)().Concat(item.Elements(Of Run)().SelectMany(Function(r) r.Elements(Of Text)())).Select(Function(t) t.Text))
    End Function
End Class
