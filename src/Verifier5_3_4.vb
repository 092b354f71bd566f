' Checks one table on a named worksheet against the answer workbook. It finds the table in each
' document by its exact cell range, then requires the two tables to have the same alt text and the
' same name. The two entry points differ only in which ranges they accept for the work table; both
' look up the answer table by PracticeTargetAddress.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier5_3_4
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName = "1月履歴"
    Const PracticeTargetAddress As String = "A4:H79"
    ''' <summary>
    ''' One column narrower than PracticeTargetAddress; VerifyRealInner accepts it for the work
    ''' table only as a fallback.
    ''' </summary>
    Const RealTargetAddress As String = "A4:G79"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only the work sheet's index is tested here; if that sheet is absent, the check fails at
        ' once.
        If workSheetIdx < 0 Then
            Return False
        End If

        ' Matching is an exact string comparison of the table reference, so a table spanning
        ' A4:H80 is not found.
        Dim workTable As Table = Me.WorkDocument.GetTables(workSheetIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        Dim answerTable As Table = Me.AnswerDocument.GetTables(answerSheetIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        '練習問題 タイトル文字列
        If (Not IsSameTableAltText(workTable, answerTable)) Then
            Return False
        End If

        '練習問題 テーブル
        If (Not IsSameVal_OpenXmlSimpleType(workTable.Name, answerTable.Name, Nothing)) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Dim workSheetIdx As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIdx < 0 Then
            Return False
        End If

        Dim workTable As New Table

        ' When a table has the wider range, it is used; the narrower range is tried only if none
        ' does.
        workTable = Me.WorkDocument.GetTables(workSheetIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        If workTable Is Nothing Then
            workTable = Me.WorkDocument.GetTables(workSheetIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
        End If

        Dim answerTable As Table = Me.AnswerDocument.GetTables(answerSheetIdx).FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        '練習問題 タイトル文字列
        If (Not IsSameTableAltText(workTable, answerTable)) Then
            Return False
        End If

        '練習問題 テーブル
        If (Not IsSameVal_OpenXmlSimpleType(workTable.Name, answerTable.Name, Nothing)) Then
            Return False
        End If

        Return True
    End Function

End Class
