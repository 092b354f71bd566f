' Checks a workbook spread over several sheets. It first compares text on one sheet between work
' and answer, addressed by row 1, column A and row 45, column I. It then compares cell B3 on each
' of three further sheets, identified by name. The first mismatch stops the verification.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier5_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const StatusApplication As String = "申込状況"
    Private Const Ginza As String = "銀座"
    Private Const Akihabara As String = "秋葉原"
    Private Const Ikebukuro As String = "池袋"


    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameCellString(StatusApplication,
                                1,
                                "A",
                                45,
                                "I") Then
            Return False
        End If

        ' These three checks use the sheet-name overload of IsSameString and each reads row 3,
        ' column B.
        If Not IsSameString(Ginza, 3, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
            Return False
        End If


        If Not IsSameString(Akihabara, 3, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
            Return False
        End If


        If Not IsSameString(Ikebukuro, 3, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Resolves the sheet name to an index in each document. It then passes both indexes and the
    ''' two row and column-letter pairs to the base class comparison, choosing the mode that reads
    ''' the work and answer sheets by the same index.
    ''' </summary>
    Private Function IsSameCellString(ByVal sheetName As String,
                                       ByVal row0 As Integer,
                                       ByVal columnLetter0 As String,
                                       ByVal row1 As Integer,
                                       ByVal columnLetter1 As String) As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(sheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(sheetName)
        Return IsSameString(workSheetIndex,
                          answerSheetIndex, row0,
                          columnLetter0,
                          row1,
                          columnLetter1,
                          AbstractSpreadsheetVerifier.SheetIndexType.WorkAndAnswerBySameIndex)
    End Function

End Class
