Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>
    ''' How the sheet index arguments of a comparison are to be read. The comparisons read them by
    ''' their count: two indexes are the work's then the answer's, each used on its own workbook; a
    ''' single index serves both workbooks (its callers have checked, or count on, the sheet sitting
    ''' at the same position in both). The member names what the caller passes.
    ''' </summary>
    Public Enum SheetIndexType
        ''' <summary>Sheet indexes as GetSheetIndex gives them: the work's and the answer's, or one for both.</summary>
        Index
        ''' <summary>The work's index and the answer's, each looked up in its own workbook.</summary>
        Separate
        ''' <summary>Indexes for the whole of what is compared (a block of cells, the sheet's margins).</summary>
        FullIndex
        ''' <summary>The work's and the answer's indexes of a sheet found by the same name in both.</summary>
        WorkAndAnswerBySameIndex
        ''' <summary>The work's index, which the answer is read at too.</summary>
        Work
        ''' <summary>Indexes checked against the answer workbook (the sheet exists there, at the same position).</summary>
        Answer
        ''' <summary>One index for both, with the cell given by row and column numbered as in Excel.</summary>
        Excel
        ''' <summary>One index for both, followed by the row numbers and column letters of a block.</summary>
        RowIndex
    End Enum
End Class
