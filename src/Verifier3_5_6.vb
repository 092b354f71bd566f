' Checks that personal information was removed from the work workbook: its workbook properties
' must have FilterPrivacy set to true, and no sheet may hold any comment.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_6
    Inherits AbstractSpreadsheetVerifier

    Protected Overrides Function VerifyInner() As Boolean
        'アプリケーション上で、HiddenValue=Trueの時、ブック互換性チェックでは、「一部の内容が失われます」と表示。
        '実体ファイルではFilterPrivacy=Trueであることを確認する。
        If WorkDocument.GetWorkbookProperties.FilterPrivacy Is Nothing Then
            Return False
        End If

        If Not WorkDocument.GetWorkbookProperties.FilterPrivacy.Value Then
            Return False
        End If

        'アプリケーション上で、コメントがない旨の表示を確認。
        For SheetIndex = 0 To WorkDocument.GetSheets.Count - 1
            Dim comments As IEnumerable(Of Comment) = WorkDocument.GetAllComments(SheetIndex)
            If comments.Count <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
