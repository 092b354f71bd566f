' Passes only when the inherited header/footer comparison finds the 売上集計 sheet's settings the same
' in the work and answer documents.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1-5-48-2] グラフシートのフッターを設定を検証するクラス
''' </summary>
Public Class Verifier1_5_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameHeaderFooter(TargetSheetName) Then
            Return False
        End If

        Return True
    End Function

End Class
