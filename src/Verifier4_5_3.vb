' Checks one sheet's footer against a fixed code string, and its header against Nothing.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "成績最優秀者"

    ''' <summary>
    ''' These are Excel header and footer codes. &amp;L, &amp;C and &amp;R start the left, centre
    ''' and right sections, &amp;A is the sheet name, &amp;P is the page number, and &amp;B switches
    ''' bold on and off.
    ''' </summary>
    Private Const footerText As String = "&L&A&C&B 機密&B&R&P ページ"

    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameFooter(TargetSheetName, footerText) Then
            Return False
        End If
        If Not IsSameHeader(TargetSheetName, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
