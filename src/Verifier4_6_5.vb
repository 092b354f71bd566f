' Compares the manual row page breaks on the target sheet of the work document with those of the
' answer document. It checks the two count attributes, then the number of break elements, then the
' Id of each break in order. Any difference fails the check, and so does a work sheet that has no
' row breaks.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_6_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "エリア別物件一覧"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workRowBreaks As RowBreaks = WorkDocument.GetRowBreaks(workSheetIndex)
        Dim answerRowBreaks As RowBreaks = AnswerDocument.GetRowBreaks(answerSheetIndex)

        ' A work sheet with no RowBreaks element has no page breaks at all, so it fails at once.
        If workRowBreaks Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workRowBreaks.ManualBreakCount, answerRowBreaks.ManualBreakCount) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workRowBreaks.Count, answerRowBreaks.Count) Then
            Return False
        End If

        Dim workBreaks As IEnumerable(Of [Break]) = workRowBreaks.Elements(Of [Break])()
        Dim answerBreaks As IEnumerable(Of [Break]) = answerRowBreaks.Elements(Of [Break])()

        If Not workBreaks.Count = answerBreaks.Count Then
            Return False
        End If

        ' Breaks are matched by position, so the same row ids listed in a different order count as
        ' different.
        For i As Integer = 0 To workBreaks.Count - 1
            If Not IsSameVal_OpenXmlSimpleType(workBreaks(i).Id, answerBreaks(i).Id) Then
                Return False
            End If

        Next

        Return True

    End Function

End Class
