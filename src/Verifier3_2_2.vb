''' <summary>
''' 3_2_2 「年代別」シートの列【B】の数値のフォント色を黒、表示形式を「分類別(3)」と同様に「3,456」といった形式に変更してください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_2
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "年代別"

    ''' <summary>
    ''' Shared backing field, built on first access and then reused by every instance; the property
    ''' hands out this same list object, so anything added to it stays for later checks.
    ''' </summary>
    Private Shared _expectedNumberFormats As List(Of String)
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                ' Number format strings passed with every style comparison below; the list is
                ' built only while the field is still Nothing.
                _expectedNumberFormats.Add("""¥""#,##0_);[Red]\(""¥""#,##0\)")
                _expectedNumberFormats.Add("""¥""#,##0_);\(""¥""#,##0\)")
                _expectedNumberFormats.Add("""¥""#,##0;[Red]""¥""#,##0")
                _expectedNumberFormats.Add("""¥""#,##0;""¥""\-#,##0")
                _expectedNumberFormats.Add("""¥""#,##0_);[Red]\(""¥""#,##0\)")
                _expectedNumberFormats.Add("""¥""#,##0;[Red]""¥""\-#,##0")
            End If
            Return _expectedNumberFormats
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        'シートのインデックスを取得
        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        '規定シートがない時エラー
        If index < 0 Then Return False

        Const Column As String = "B"
        Dim columnNumber As Integer = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(Column)


        '規定シートがない時エラー
        If index = -1 OrElse answerIndex = -1 Then
            Return False
        End If
        ' Rows 2 to 6 of column B are the cells the change must reach; B1 and B7 are checked
        ' separately in VerifyInnerMistake.
        For row As Integer = 2 To 6
            If Not Me.IsSameCellStyle(index, row, columnNumber, answerIndex, ExpectedNumberFormats, False) Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Probes the cells around B2:B6, namely B1 above, A2 and C2 beside the first row, and B7
    ''' below; each must still match the answer's style, so formatting spilled onto a neighbour is
    ''' reported.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        '誤ってクリックしたセルの書式
        Dim index = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        '規定シートがない時エラー
        If index < 0 Then Return False
        Const Column As String = "B"

        Dim columnNumber As Integer = Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter(Column)
        If Me.IsSameCellStyle(index, 1, columnNumber, answerIndex, ExpectedNumberFormats, False) = False Then Return False
        If Me.IsSameCellStyle(index, 2, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerIndex, ExpectedNumberFormats, False) = False Then Return False
        If Me.IsSameCellStyle(index, 2, Mos2016.Core.SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerIndex, ExpectedNumberFormats, False) = False Then Return False
        If Me.IsSameCellStyle(index, 7, columnNumber, answerIndex, ExpectedNumberFormats, False) = False Then Return False

        Return True

    End Function

End Class
