Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>How the sheet index arguments of a comparison are to be read.</summary>
    Public Enum SheetIndexType
        Index
        Separate
        FullIndex
        WorkAndAnswerBySameIndex
        Work
        Answer
        Excel
        RowIndex
    End Enum
End Class
