' Checks number formatting on the table at A4:H26: its seventh column must carry a percent format,
' and its sixth and eighth columns an integer format with thousands separators. Formats are read
' first from the table column definitions, through the DataFormatId index into the stylesheet's
' differential formats. Only the number columns fall back to comparing each data cell's format id
' with the answer's. A separate mistake check requires eight cells around the table to keep the
' answer's full style. The accepted format lists and column maps are built lazily into shared
' fields.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_4
    Inherits AbstractSpreadsheetVerifier

#Region "定数"

    Const TargetSheetName As String = "セール商品リスト"

    Const TargetAddress As String = "A4:H26"

    ''' <summary>
    ''' When passed to ElementAtOrDefault, this string is converted to the zero-based index 6. In a
    ''' table that starts at column A, that is column G.
    ''' </summary>
    Const TargetPercentColumn As String = "6"

    Private Shared _expectedPercentFormats As List(Of String)

    Private ReadOnly Property ExpectedPercentFormats As List(Of String)
        Get

            If _expectedPercentFormats Is Nothing Then
                _expectedPercentFormats = New List(Of String)

                _expectedPercentFormats.Add("0%")
            End If

            Return _expectedPercentFormats
        End Get
    End Property

    Private Shared _expectedNumberFormats As List(Of String)

    ''' <summary>
    ''' Integer formats with a thousands separator that differ in negative-number display, trailing
    ''' padding and accounting layout. They are matched as exact format code text.
    ''' </summary>
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get

            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)

                _expectedNumberFormats.Add("#,##0_);[Red]\(#,##0\)")
                _expectedNumberFormats.Add("#,##0_);\(#,##0\)")
                _expectedNumberFormats.Add("#,##0;[Red]#,##0")
                _expectedNumberFormats.Add("#,##0_ ;[Red]\-#,##0\")
                _expectedNumberFormats.Add("#,##0_ ;[Red]\-#,##0\ ")
                _expectedNumberFormats.Add("#,##0_ ")
                _expectedNumberFormats.Add("#,##0_")
                _expectedNumberFormats.Add("#,##0")
                _expectedNumberFormats.Add("#,##0 ")
                _expectedNumberFormats.Add("#,##0;""△ ""#,##0")
                _expectedNumberFormats.Add("#,##0;""▲ ""#,##0")
                _expectedNumberFormats.Add("_ * #,##0_ ;_ * \-#,##0_ ;_ * ""-""_ ;_ @_")
                _expectedNumberFormats.Add("_ * #,##0_ ;_ * \-#,##0_ ;_ * ""-""_ ;_ @_ ")
                _expectedNumberFormats.Add("_(* #,##0_);_(* \(#,##0\);_(* ""-""_);_(@_)")
            End If

            Return _expectedNumberFormats
        End Get
    End Property

    Private Shared _targetNumberColumnList As Dictionary(Of Integer, String)

    ''' <summary>
    ''' Maps a zero-based table column index to its sheet column letter: index 5 is F and index 7 is
    ''' H, since the table starts at A.
    ''' </summary>
    Private ReadOnly Property TargetNumberColumnList As Dictionary(Of Integer, String)
        Get

            If _targetNumberColumnList Is Nothing Then
                _targetNumberColumnList = New Dictionary(Of Integer, String)

                _targetNumberColumnList.Add(5, "F")
                _targetNumberColumnList.Add(7, "H")
            End If

            Return _targetNumberColumnList
        End Get
    End Property

    Private Shared _mistakeColumnList As List(Of String())

    ''' <summary>
    ''' Pairs of column letter and row number, E5, F4, G4, H4, I5, F27, G27 and H27, whose full
    ''' style must equal the answer's.
    ''' </summary>
    Private ReadOnly Property MistakeColumnList As List(Of String())
        Get

            If _mistakeColumnList Is Nothing Then
                _mistakeColumnList = New List(Of String())

                _mistakeColumnList.Add({"E", "5"})
                _mistakeColumnList.Add({"F", "4"})
                _mistakeColumnList.Add({"G", "4"})
                _mistakeColumnList.Add({"H", "4"})
                _mistakeColumnList.Add({"I", "5"})
                _mistakeColumnList.Add({"F", "27"})
                _mistakeColumnList.Add({"G", "27"})
                _mistakeColumnList.Add({"H", "27"})
            End If

            Return _mistakeColumnList
        End Get
    End Property

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If sheetIndex < 0 Then
            Return False
        End If

        Dim workTableList = WorkDocument.GetTables(sheetIndex)
        Dim work = workTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If work Is Nothing Then
            Return False
        End If

        Dim answerTableList = AnswerDocument.GetTables(answerSheetIndex)
        Dim answer = answerTableList.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        Dim workTableColumnsList As IEnumerable(Of TableColumn) = work.TableColumns.Elements(Of TableColumn)()
        Dim answerTableColumnsList As IEnumerable(Of TableColumn) = answer.TableColumns.Elements(Of TableColumn)()

        If workTableColumnsList.Count <> answerTableColumnsList.Count Then
            Return False
        End If

        Dim workPercentColumn = workTableColumnsList.ElementAtOrDefault(TargetPercentColumn)
        Dim answerPercentColumn = answerTableColumnsList.ElementAtOrDefault(TargetPercentColumn)

        If workPercentColumn Is Nothing Then
            Return False
        End If

        Dim workStylesheet = WorkDocument.GetStyleSheet()
        Dim answerStylesheet = AnswerDocument.GetStyleSheet()

        ' When the work column has no data cell style, or has one named differently from the
        ' answer's, the percent format must come from the column's differential format. A missing
        ' DataFormatId then fails.
        If workPercentColumn.DataCellStyle Is Nothing OrElse Not workPercentColumn.DataCellStyle.Value.Equals(answerPercentColumn.DataCellStyle?.Value) Then

            If workPercentColumn.DataFormatId Is Nothing Then
                Return False
            End If
            ' DataFormatId is a zero-based index into the stylesheet's differential formats. The
            ' first numbering format inside that entry supplies the format code, which must be 0%.
            Dim dxf = workStylesheet.DifferentialFormats.Elements(Of DifferentialFormat)().ElementAtOrDefault(CInt(CUInt(workPercentColumn.DataFormatId)))
            Dim nf = dxf.Elements(Of NumberingFormat).FirstOrDefault

            If nf Is Nothing OrElse Not ExpectedPercentFormats.Contains(nf.FormatCode.Value) Then
                Return False
            End If

        ElseIf Not workPercentColumn.DataFormatId Is Nothing Then

            ' Even when the cell style matches, an explicit differential format is still checked,
            ' so a non-percent format here fails. With a matching style and no DataFormatId, the
            ' column passes.
            Dim dxf = workStylesheet.DifferentialFormats.Elements(Of DifferentialFormat)().ElementAtOrDefault(CInt(CUInt(workPercentColumn.DataFormatId)))
            Dim nf = dxf.Elements(Of NumberingFormat).FirstOrDefault

            If nf Is Nothing OrElse Not ExpectedPercentFormats.Contains(nf.FormatCode.Value) Then
                Return False
            End If

        End If

        For Each targetNumberColumn In TargetNumberColumnList

            Dim workColumn = workTableColumnsList.ElementAtOrDefault(targetNumberColumn.Key)
            Dim answerColumn = answerTableColumnsList.ElementAtOrDefault(targetNumberColumn.Key)

            If workColumn Is Nothing Then
                Return False
            End If

            ' A column without DataFormatId, or whose differential format holds no numbering
            ' format, yields nothing here and drops to the per-cell check below.
            Dim dxf = If(workColumn.DataFormatId Is Nothing, Nothing, workStylesheet.DifferentialFormats.Elements(Of DifferentialFormat)().ElementAtOrDefault(CInt(CUInt(workColumn.DataFormatId))))
            Dim nf = dxf?.Elements(Of NumberingFormat).FirstOrDefault

            ' A format found on the column decides the result for that column alone; its cells are
            ' then not inspected.
            If Not nf Is Nothing Then

                If Not ExpectedNumberFormats.Contains(nf.FormatCode.Value) Then
                    Return False
                Else
                    Continue For
                End If

            Else

                Dim columnNumber = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(targetNumberColumn.Value)

                ' Rows 5 to 26 are the table rows below its first row. Each work cell's number
                ' format id must equal the answer cell's, and a cell with no format fails.
                For rowNumber As Integer = 5 To 26

                    Dim workCell = WorkDocument.GetCell(sheetIndex, rowNumber, columnNumber)
                    Dim format = WorkDocument.GetCellFormat(sheetIndex, rowNumber, columnNumber, False)
                    Dim answerFormat = AnswerDocument.GetCellFormat(answerSheetIndex, rowNumber, columnNumber, False)

                    If format Is Nothing Then
                        Return False
                    End If

                    If Not format.NumberFormatId.Value.Equals(answerFormat.NumberFormatId.Value) Then
                        Return False
                    End If
                Next

            End If

        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Stops at the first of the eight cells whose full style differs from the answer's same
        ' cell.
        For Each mistakeCellAddress In MistakeColumnList

            Dim work = WorkDocument.GetCellStyle(workSheetIndex, Integer.Parse(mistakeCellAddress(1)), Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(mistakeCellAddress(0)))
            Dim answer = AnswerDocument.GetCellStyle(answerSheetIndex, Integer.Parse(mistakeCellAddress(1)), Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(mistakeCellAddress(0)))

            If Not IsSameCellStyleFull(work, answer) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
