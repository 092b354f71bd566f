' Checks the brightness and contrast adjustment on a picture on the target sheet. In each document
' it takes the first two-cell anchor that contains a picture, finds the first brightness/contrast
' element under that anchor, and compares its Bright and Contrast values with the answer's. If the
' work document lacks the picture or the adjustment, the check fails.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010

Public Class Verifier4_7_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        ' Anchors that hold shapes or charts without a picture are skipped. Only the first picture
        ' anchor is examined, so when a sheet has several pictures, the order of anchors in the
        ' drawing decides which one is checked.
        Dim workSheetPicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor = WorkDocument.GetTwoCellAncor(workSheetIndex).FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).Count > 0)
        Dim answerSheetPicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor = AnswerDocument.GetTwoCellAncor(answerSheetIndex).FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).Count > 0)

        If workSheetPicture Is Nothing Then
            Return False
        End If

        Dim workSheetBrightnessContrast As DocumentFormat.OpenXml.Office2010.Drawing.BrightnessContrast = workSheetPicture.Descendants(Of DocumentFormat.OpenXml.Office2010.Drawing.BrightnessContrast).FirstOrDefault()
        Dim answerSheetBrightnessContrast As DocumentFormat.OpenXml.Office2010.Drawing.BrightnessContrast = answerSheetPicture.Descendants(Of DocumentFormat.OpenXml.Office2010.Drawing.BrightnessContrast).FirstOrDefault()

        ' A picture with no brightness/contrast element has had neither value adjusted, so the
        ' check fails here.
        If workSheetBrightnessContrast Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workSheetBrightnessContrast.Bright, answerSheetBrightnessContrast.Bright) Then
            Return False
        End If

        ' Both values must match; equal brightness with a different contrast still fails.
        If Not IsSameVal_OpenXmlSimpleType(workSheetBrightnessContrast.Contrast, answerSheetBrightnessContrast.Contrast) Then
            Return False
        End If

        Return True
    End Function

End Class
