' Passes only when the workbook theme name, converted to a string, matches TargetTheme exactly,
' with case counting.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_5_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetTheme = "イオン"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTheme = CStr(WorkDocument.GetWorkBookTheme.Name)

        If Not TargetTheme.Equals(workTheme) Then
            Return False
        End If

        Return True

    End Function

End Class
