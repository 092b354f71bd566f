' Checks that columns A and C of rows 3 to 15 on the target sheet hold the same text in the work
' and answer documents, handing each cell to the base class comparison by sheet name.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_7_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"

    Protected Overrides Function VerifyInner() As Boolean

        For rowIndex As Integer = 3 To 15

            If Not IsSameString(TargetSheetName, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
                Return False
            End If

            If Not IsSameString(TargetSheetName, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C")) Then
                Return False
            End If

        Next

        Return True
    End Function

End Class
