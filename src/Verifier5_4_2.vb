' Grades a task on the named sheet by passing the work sheet index, fixed cell coordinates and a
' row-index mode to the inherited IsSameString, whose result becomes the verdict.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "売上集計"


    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If Not IsSameString(workSheetIndex, 3, "A", 10, "B", SheetIndexType.RowIndex) Then
            Return False
        End If

        Return True
    End Function

End Class
