' Checks the alternative text of the chart on the target sheet. VerifyInner resolves the sheet.
' IsSameAlternateTextForGraph requires both workbooks to have the same number of two-cell anchors
' on that sheet and takes the graphic frame from the first anchor of each.
' IsSameGraphAltTextTitleOrDescription then compares the title and descr attributes of each
' frame's non-visual drawing properties.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_7
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "物件分析"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        If Not Me.IsSameAlternateTextForGraph(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True

    End Function

    Private Function IsSameAlternateTextForGraph(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        Dim workTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = WorkDocument.GetTwoCellAncor(workSheetIndex, False)
        Dim answerTwoCellAnchors As IEnumerable(Of TwoCellAnchor) = AnswerDocument.GetTwoCellAncor(answerSheetIndex, False)
        ' Only the anchor counts are compared; after that, just the first anchor on each side is
        ' examined, so anchor order decides which frame is checked.
        If workTwoCellAnchors Is Nothing OrElse (workTwoCellAnchors.Count <> answerTwoCellAnchors.Count) Then
            Return False
        End If
        Dim workTwoCellAnchor As TwoCellAnchor = workTwoCellAnchors.FirstOrDefault()
        Dim answerTwoCellAnchor As TwoCellAnchor = answerTwoCellAnchors.FirstOrDefault()
        Dim workGraphicFrame As GraphicFrame = workTwoCellAnchor.Elements(Of GraphicFrame)().FirstOrDefault()
        Dim answerGraphicFrame As GraphicFrame = answerTwoCellAnchor.Elements(Of GraphicFrame)().FirstOrDefault()
        If workGraphicFrame Is Nothing Then
            Return False
        End If
        Return IsSameGraphAltTextTitleOrDescription(workGraphicFrame, answerGraphicFrame)
    End Function

    Protected Function IsSameGraphAltTextTitleOrDescription(work As GraphicFrame, answer As GraphicFrame) As Boolean
        If work Is Nothing Then
            Return False
        End If
        Dim nvGraphicFramePr_w As NonVisualGraphicFrameProperties = work.NonVisualGraphicFrameProperties
        Dim nvGraphicFramePr_a As NonVisualGraphicFrameProperties = answer.NonVisualGraphicFrameProperties
        If IsExistEither(nvGraphicFramePr_w, nvGraphicFramePr_a) Then
            Return False
        End If
        ' OpenXmlAttribute is a structure, so for an absent attribute FirstOrDefault yields a
        ' default value whose LocalName and Value are Nothing rather than a null reference.
        Dim attributeTitle_w As OpenXmlAttribute = nvGraphicFramePr_w.NonVisualDrawingProperties.GetAttributes.FirstOrDefault(Function(a) a.LocalName.Equals("title"))
        Dim attributeTitle_a As OpenXmlAttribute = nvGraphicFramePr_a.NonVisualDrawingProperties.GetAttributes.FirstOrDefault(Function(a) a.LocalName.Equals("title"))
        Dim attributeDescr_w As OpenXmlAttribute = nvGraphicFramePr_w.NonVisualDrawingProperties.GetAttributes.FirstOrDefault(Function(a) a.LocalName.Equals("descr"))
        Dim attributeDescr_a As OpenXmlAttribute = nvGraphicFramePr_a.NonVisualDrawingProperties.GetAttributes.FirstOrDefault(Function(a) a.LocalName.Equals("descr"))
        ' Setting both title and description on the work chart fails, so the work side may carry
        ' only one of them.
        If attributeTitle_w.Value IsNot Nothing AndAlso attributeDescr_w.Value IsNot Nothing Then
            Return False
        End If
        ' The work title is checked against the answer title first. When that branch's condition
        ' fails, the work description is checked against the answer title instead, so either way
        ' the expected text is read from the answer's title.
        If Not IsExistEither(attributeTitle_w.LocalName, attributeTitle_a.LocalName) Then
            If Not attributeTitle_w.Value.Equals(attributeTitle_a.Value) Then
                Return False
            End If
        ElseIf Not IsExistEither(attributeDescr_w.LocalName, attributeTitle_a.LocalName) Then
            If Not attributeDescr_w.Value.Equals(attributeTitle_a.Value) Then
                Return False
            End If
        Else
            Return False
        End If
        Return True
    End Function
End Class
