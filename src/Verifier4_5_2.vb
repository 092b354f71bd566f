' Checks column I, rows 3 to 22, of one sheet. Each cell's formula must match the answer. Its
' number format must either pass the style comparison against the answer, given the accepted "0%"
' list, or be the built-in percent format with no custom numbering format.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_5_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "成績最優秀者"

    ''' <summary>
    ''' The list is shared by all instances. It is built on first access to the property and holds
    ''' the accepted format codes.
    ''' </summary>
    Private Shared _expectedPercentFormats As List(Of String)

    Private ReadOnly Property ExpectedPercentFormats As List(Of String)
        Get
            If _expectedPercentFormats Is Nothing Then
                _expectedPercentFormats = New List(Of String)
                _expectedPercentFormats.Add("0%")
            End If
            Return _expectedPercentFormats
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex < 0 Then Return False

        Dim percentColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("I")

        ' 達成率セルI3～I22に「＝H3/D3」～「＝H22/D22」の数式を作成
        '  表示形式を「パーセントスタイル」にすること。(小数点以下を表示する必要はない)
        For row As Integer = 3 To 22

            '式確認
            If Not IsSameFormulaA1(workIndex, row, percentColumn, answerIndex) Then
                Return False
            End If

            '表示形式 パーセントスタイル
            Dim workCf As CellFormat = WorkDocument.GetCellFormat(workIndex, row, percentColumn)
            Dim numbering As NumberingFormat = WorkDocument.GetNumberingFormat(workCf)

            ' If the style comparison fails, this is the fallback. A custom numbering format fails
            ' outright. Otherwise the built-in format id must be 9, which is the standard 0%
            ' percent style.
            If Not IsSameCellStyle(workIndex, row, percentColumn, answerIndex, ExpectedPercentFormats) Then

                'パーセントの場合1
                If numbering IsNot Nothing Then Return False
                If Not workCf.NumberFormatId.InnerText.Equals("9") Then

                    Return False

                End If
            End If

        Next

        Return True

    End Function
End Class
