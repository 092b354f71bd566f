' Checks that the target sheet of the work workbook holds exactly one two-cell-anchored drawing
' and that it matches the answer's first anchor as a picture. VerifyInner gathers the anchors and
' passes the first pair to IsSameImage. IsSameImage compares the top-left anchor cell, the
' alternative text, the picture extents and the size of the embedded image file. Size comparisons
' go through IsAllowValue with a 20 percent band around the answer value, and GetImageStream
' follows the picture's embed id to its image part.
Imports System.IO
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml


Public Class Verifier3_5_4
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "女性向け物件"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = Me.WorkDocument.GetTwoCellAncor(workSheetIndex, False)
        ' Any count other than one, including a sheet with no anchors, fails before any
        ' comparison, so taking the first work element below stays in range.
        If workTwoCellAnchors Is Nothing OrElse workTwoCellAnchors.Count <> 1 Then
            Return False
        End If

        Dim ansTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = Me.AnswerDocument.GetTwoCellAncor(answerSheetIndex, False)
        Dim answerTwoCellAnchor As TwoCellAnchor = ansTwoCellAnchors(0)
        Dim workTwoCellAnchor As TwoCellAnchor = workTwoCellAnchors(0)
        If Not IsSameImage(workTwoCellAnchor, answerTwoCellAnchor) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passes when both anchors are absent, or when every step below matches. Position is compared
    ''' on the from marker only, so the picture's lower-right corner may differ from the answer's.
    ''' </summary>
    Private Overloads Function IsSameImage(workTwoCellAnchor As TwoCellAnchor, answerTwoCellAnchor As TwoCellAnchor) As Boolean
        ' target add picture are same
        If workTwoCellAnchor Is Nothing AndAlso answerTwoCellAnchor Is Nothing Then
            Return True
        End If

        If workTwoCellAnchor Is Nothing OrElse answerTwoCellAnchor Is Nothing Then
            Return False
        End If

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        If (workTwoCellAnchor.FromMarker.RowId).InnerText <> (answerTwoCellAnchor.FromMarker.RowId).InnerText Then
            Return False
        End If

        If (workTwoCellAnchor.FromMarker.ColumnId).InnerText <> (answerTwoCellAnchor.FromMarker.ColumnId).InnerText Then
            Return False
        End If

        Dim workPic As Picture = workTwoCellAnchor.Elements(Of Picture)().FirstOrDefault()
        Dim ansPic As Picture = answerTwoCellAnchor.Elements(Of Picture)().FirstOrDefault()

        If workPic Is Nothing OrElse ansPic Is Nothing Then
            Return False
        End If

        Dim wNvPr As NonVisualDrawingProperties = workPic.NonVisualPictureProperties.Elements(Of NonVisualDrawingProperties)().FirstOrDefault()
        Dim aNvPr As NonVisualDrawingProperties = ansPic.NonVisualPictureProperties.Elements(Of NonVisualDrawingProperties)().FirstOrDefault()

        If wNvPr Is Nothing Xor aNvPr Is Nothing Then
            Return False
        End If

        ' The work picture must carry exactly one of title and description: having both fails
        ' here, and having neither fails on the next check.
        If wNvPr.Description Is Nothing = False AndAlso wNvPr.Title Is Nothing = False Then
            Return False
        End If

        If wNvPr.Description Is Nothing AndAlso wNvPr.Title Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(wNvPr.Title, aNvPr.Title, Nothing) AndAlso Not IsSameVal_OpenXmlSimpleType(wNvPr.Description, aNvPr.Title, Nothing) Then
            Return False
        End If

        Dim workShapeProperties As ShapeProperties = workPic.Elements(Of ShapeProperties)().FirstOrDefault()
        Dim answerShapeProperties As ShapeProperties = ansPic.Elements(Of ShapeProperties)().FirstOrDefault()

        If workShapeProperties Is Nothing OrElse answerShapeProperties Is Nothing Then
            Return False
        End If

        ' Cx and Cy are the picture width and height in EMUs from the shape transform, and each
        ' must lie within 20 percent of the answer's. For example, an answer width of 1,000,000
        ' allows 800,000 to 1,200,000.
        If Not IsAllowValue(workShapeProperties.Transform2D.Extents.Cx.Value, answerShapeProperties.Transform2D.Extents.Cx.Value, 20) Then
            Return False
        End If

        If Not IsAllowValue(workShapeProperties.Transform2D.Extents.Cy.Value, answerShapeProperties.Transform2D.Extents.Cy.Value, 20) Then
            Return False
        End If

        ' Both streams come through each sheet's drawings part, so the picture's blip must
        ' reference an image part of that drawing.
        Dim imageWorkStream As Stream = GetImageStream(Me.WorkDocument.GetWorkSheetPart(workSheetIndex), workPic)
        Dim imageAnswerStream As Stream = GetImageStream(Me.AnswerDocument.GetWorkSheetPart(answerSheetIndex), ansPic)

        If imageWorkStream Is Nothing Then
            Return False
        End If

        ' Image content is compared by byte length only, so a file within 20 percent of the
        ' answer's length passes even if its bytes differ.
        If Not IsAllowValue(imageWorkStream.Length, imageAnswerStream.Length, 20) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' answerValue is the reference value, and both bounds are inclusive. For answerValue = 500 and
    ''' allowPercent = 20, workValue passes from 400 to 600. If answerValue is 0, only 0 passes.
    ''' </summary>
    Private Function IsAllowValue(workValue As Long, answerValue As Long, allowPercent As Integer) As Boolean
        Dim left As Double = answerValue * (100 - allowPercent) / 100
        Dim right As Double = answerValue * (100 + allowPercent) / 100

        If left <= workValue AndAlso workValue <= right Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves the blip's embed id against the worksheet's DrawingsPart and casts the result to
    ''' ImagePart; a relationship to any other part type makes CType throw.
    ''' </summary>
    Private Function GetImageStream(wsPart As WorksheetPart, pic As Picture) As Stream
        Dim imageId As String = pic.BlipFill.Blip.Embed.Value
        Dim imagePart As ImagePart = CType(wsPart.DrawingsPart.GetPartById(imageId), ImagePart)
        Return imagePart.GetStream()
    End Function
End Class
