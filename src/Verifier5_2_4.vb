' Checks that the test-score sheet in the work file has the same conditional formatting as the
' answer file on the ranges B4:B23 and C4:C23. VerifyInner looks the sheet up by name in both
' documents and calls IsSameConditionalFormattingForProfessional once per range, stopping at the
' first mismatch. The helper fetches both the standard and the Office2010.Excel (x14) conditional
' formatting for the range in each document. Each kind must be present on both sides or absent on
' both. Standard rules are then compared in pairs, in priority order, and the x14 contents are
' never inspected. Only top/bottom rules can pass; their direction, their rank and, when the
' answer rule references a differential format, that format's font and fill are compared.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_4
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "修了テスト成績"
    ''' <summary>
    ''' ARGB hex string used as a second chance when the work font colour differs from the answer's.
    ''' It is matched by exact, case-sensitive String.Equals against the work font's Rgb value.
    ''' </summary>
    Private Const FontColorForProfessional As String = "FF9C6500"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetNo As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetNo As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only the work file's index is tested here; the answer index is passed on as it is.
        If workSheetNo < 0 Then
            Return False
        End If

        ' B4:B23 の条件付き書式を検証する
        If Not IsSameConditionalFormattingForProfessional(workSheetNo, "B4:B23", answerSheetNo, FontColorForProfessional) Then
            Return False
        End If

        ' C4:C23 の条件付き書式を検証する
        If Not IsSameConditionalFormattingForProfessional(workSheetNo, "C4:C23", answerSheetNo, FontColorForProfessional) Then
            Return False
        End If

        ' Reached only when both ranges pass.
        Return True
    End Function

    ''' <summary>
    ''' タスク実行結果ファイルと解答ファイルのシート、範囲を指定して
    ''' 条件付き書式が指定した色と等しいか検証を行います.
    ''' </summary>
    Protected Function IsSameConditionalFormattingForProfessional(sheetIndex As Integer, address As String,
                                                                  answerSheetIndex As Integer,
                                                                  expectedFontColor As String) As Boolean
        ' The same address string is used to look up the formatting in both documents and for both
        ' the standard and x14 kinds.
        Dim conditionalFormatting As DocumentFormat.OpenXml.Spreadsheet.ConditionalFormatting = WorkDocument.GetConditionalFormatting(sheetIndex, address)
        Dim conditionalFormatting_Answer As DocumentFormat.OpenXml.Spreadsheet.ConditionalFormatting = AnswerDocument.GetConditionalFormatting(answerSheetIndex, address)

        Dim x14_conditionalFormatting As DocumentFormat.OpenXml.Office2010.Excel.ConditionalFormatting = WorkDocument.GetX14ConditionalFormatting(sheetIndex, address)
        Dim x14_conditionalFormatting_Answer As DocumentFormat.OpenXml.Office2010.Excel.ConditionalFormatting = AnswerDocument.GetX14ConditionalFormatting(answerSheetIndex, address)

        ' Decision chain: all four absent passes. A standard block on one side only fails, as does
        ' an x14 block on one side only. Otherwise control reaches Else, which also passes without
        ' further checks when only x14 blocks exist on both sides.
        If (conditionalFormatting Is Nothing) AndAlso
           (conditionalFormatting_Answer Is Nothing) AndAlso
           (x14_conditionalFormatting Is Nothing) AndAlso
           (x14_conditionalFormatting_Answer Is Nothing) Then
            ' 該当範囲に条件付き書式が存在しない場合
            Return True
        ElseIf (conditionalFormatting Is Nothing) AndAlso
               (conditionalFormatting_Answer IsNot Nothing) Then
            Return False
        ElseIf (conditionalFormatting IsNot Nothing) AndAlso
               (conditionalFormatting_Answer Is Nothing) Then
            Return False
        ElseIf (x14_conditionalFormatting Is Nothing) AndAlso
               (x14_conditionalFormatting_Answer IsNot Nothing) Then
            Return False
        ElseIf (x14_conditionalFormatting IsNot Nothing) AndAlso
               (x14_conditionalFormatting_Answer Is Nothing) Then
            Return False
        Else
            ' 条件付き書式が存在する場合
            If conditionalFormatting IsNot Nothing Then
                ' Sorting by Priority pairs the i-th rule of each side, so work priorities 2,1
                ' against answer priorities 1,2 still compare the two priority-1 rules first.
                Dim conditionalFormattingRules As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule) = conditionalFormatting.Elements(Of DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule)().OrderBy(Function(cfr) cfr.Priority.Value)
                ' The answer block is non-null here, because the branches above reject a standard
                ' block present on one side only.
                Dim conditionalFormattingRules_Answer As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule) = conditionalFormatting_Answer.Elements(Of DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule)().OrderBy(Function(cfr) cfr.Priority.Value)
                ' ルールの数が異なる場合
                If Not conditionalFormattingRules.Count = conditionalFormattingRules_Answer.Count Then
                    Return False
                End If

                ' 各ルールの設定が一致するか検証する
                For i As Integer = 0 To (conditionalFormattingRules.Count - 1)
                    Dim conditionalFormattingRule As DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule = conditionalFormattingRules(i)
                    Dim conditionalFormattingRule_Answer As DocumentFormat.OpenXml.Spreadsheet.ConditionalFormattingRule = conditionalFormattingRules_Answer(i)

                    ' The generic attribute checks on Type, Percent and Rank run before the
                    ' type-specific checks below.
                    If Not IsSameVal_OpenXmlSimpleType(conditionalFormattingRule.Type, conditionalFormattingRule_Answer.Type) Then
                        Return False
                    End If

                    If Not IsSameVal_OpenXmlSimpleType(conditionalFormattingRule.Percent, conditionalFormattingRule_Answer.Percent) Then
                        Return False
                    End If

                    If Not IsSameVal_OpenXmlSimpleType(conditionalFormattingRule.Rank, conditionalFormattingRule_Answer.Rank) Then
                        Return False
                    End If

                    ' Only Top10 (top/bottom) rules go on to detailed checks; a rule of any other
                    ' type fails the whole range.
                    Select Case conditionalFormattingRule.Type.Value
                        Case DocumentFormat.OpenXml.Spreadsheet.ConditionalFormatValues.Top10
                            ' 条件書式が「上位/下位」のとき
                            '「上位」か「下位」かの検証
                            If (conditionalFormattingRule.Bottom Is Nothing) Xor (conditionalFormattingRule_Answer.Bottom Is Nothing) Then
                                Return False
                            End If
                            If conditionalFormattingRule.Bottom IsNot Nothing AndAlso
                               conditionalFormattingRule_Answer.Bottom IsNot Nothing Then
                                If conditionalFormattingRule.Bottom.Value Xor conditionalFormattingRule_Answer.Bottom.Value Then
                                    Return False
                                End If
                            End If

                            ' 表示範囲の検証
                            If (conditionalFormattingRule.Rank Is Nothing) Xor (conditionalFormattingRule_Answer.Rank Is Nothing) Then
                                Return False
                            End If
                            If conditionalFormattingRule.Rank IsNot Nothing AndAlso
                               conditionalFormattingRule_Answer.Rank IsNot Nothing Then
                                If Not IsSameVal_OpenXmlSimpleType(conditionalFormattingRule.Rank, conditionalFormattingRule_Answer.Rank) Then
                                    Return False
                                End If
                            End If

                            ' 指定の色が設定されているか検証する
                            If conditionalFormattingRule_Answer.FormatId IsNot Nothing Then
                                If conditionalFormattingRule.FormatId Is Nothing Then
                                    Return False
                                End If
                                ' FormatId is converted to Integer to look up the differential
                                ' format in each document's own styles.
                                Dim dx_ As DocumentFormat.OpenXml.Spreadsheet.DifferentialFormat = WorkDocument.GetDifferentialFormat(CInt(conditionalFormattingRule.FormatId.Value))
                                Dim dx_Answer As DocumentFormat.OpenXml.Spreadsheet.DifferentialFormat = AnswerDocument.GetDifferentialFormat(CInt(conditionalFormattingRule_Answer.FormatId.Value))

                                ' フォントについての検証
                                Dim font_ As DocumentFormat.OpenXml.Spreadsheet.Font = dx_.Font
                                Dim font_Answer As DocumentFormat.OpenXml.Spreadsheet.Font = dx_Answer.Font

                                ' 太字が正しく設定されているか検証する
                                If Not IsSameCellFontBold(font_, font_Answer) Then
                                    Return False
                                End If

                                ' イタリックが正しく設定されているか検証する
                                If Not IsSameCellFontItalic(font_, font_Answer) Then
                                    Return False
                                End If

                                ' 下線が正しく設定されているか検証する
                                If Not IsSameCellFontUnderLine(font_, font_Answer) Then
                                    Return False
                                End If

                                ' フォントサイズが正しく設定されているか検証する
                                If Not IsSameCellFontSize(font_, font_Answer) Then
                                    Return False
                                End If

                                ' フォントの色が正しく設定されているか検証する
                                If Not IsSameCellFontColor(font_, font_Answer) Then
                                    ' When the colours differ, the work font's Rgb must equal
                                    ' expectedFontColor. The null-conditional chain gives Nothing
                                    ' when the font, colour or Rgb is missing, and Equals(Nothing)
                                    ' is False, so a missing colour fails. For example, answer
                                    ' "FF000000" against work "FF9C6500" passes.
                                    If Not expectedFontColor.Equals(font_?.Color?.Rgb?.Value) Then
                                        Return False
                                    End If
                                End If

                                ' 塗りつぶし（背景）が正しく設定されているか検証する
                                Dim fill As DocumentFormat.OpenXml.Spreadsheet.Fill = dx_.Fill
                                Dim fill_Answer As DocumentFormat.OpenXml.Spreadsheet.Fill = dx_Answer.Fill

                                ' The fill has no fallback like the font colour and must match the
                                ' answer's.
                                If Not IsSameFill(fill, fill_Answer) Then
                                    Return False
                                End If
                            End If
                        Case Else
                            Return False
                    End Select
                Next
            End If

            ' Reached when every standard rule pair matched, or when no standard block exists on
            ' either side.
            Return True
        End If
    End Function
End Class
