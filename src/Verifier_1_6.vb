' Holds four verifiers that check formulas typed into the 利用記録 sheet of the work document. Each
' class expands a list of formula templates with String.Format, putting the row number in place of
' {0}. It then asks the inherited IsSameFormulaA1 to compare the cell in a fixed column against
' that list, and fails on the first row that does not match. After the loop, each class calls the
' same helper without a list on the row just past the range. Both the work and answer sheets must
' exist, or the check fails at once.
Imports Zalrovan.Mos.Mos2016.Core
Imports Zalrovan.Mos.Mos2016.Core.SpreadsheetDocument

''' <summary>
''' [1-6-19-3] IF関数を入力を検証するクラス
''' </summary>
Public Class Verifier1_6_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "利用記録"
    ''' <summary>
    ''' The backing field is Shared while the property reading it is an instance member, so the list
    ''' is built once and reused by every instance.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)()
                ' Twelve accepted spellings: the six orderings of $H$3, F and 0.9 in the true
                ' branch, times the two orderings of $H$3 and F in the false branch. $H$3 stays
                ' fixed while F and G follow the row.
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",$H$3*F{0}*0.9,$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",$H$3*0.9*F{0},$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",F{0}*$H$3*0.9,$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",F{0}*0.9*$H$3,$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",0.9*F{0}*$H$3,$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",0.9*$H$3*F{0},$H$3*F{0})")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",$H$3*F{0}*0.9,F{0}*$H$3)")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",$H$3*0.9*F{0},F{0}*$H$3)")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",F{0}*$H$3*0.9,F{0}*$H$3)")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",F{0}*0.9*$H$3,F{0}*$H$3)")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",0.9*F{0}*$H$3,F{0}*$H$3)")
                _expectedFormulaBaseList.Add("IF(G{0}=""あり"",0.9*$H$3*F{0},F{0}*$H$3)")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'シートが存在しない場合
        If (workSheetIndex = -1 OrElse answerSheetIndex = -1) Then
            Return False
        End If
        ' Rows 6 to 36 inclusive, 31 rows, are checked in column H. For row 6, the first template
        ' becomes IF(G6="あり",$H$3*F6*0.9,$H$3*F6).
        For row As Integer = 6 To 36
            ' A fresh list per row holds the templates filled with this row's number.
            Dim expectedFilledFormula As New List(Of String)()
            For Each formula As String In ExpectedFormulaBaseList
                expectedFilledFormula.Add(String.Format(formula, row))
            Next
            '一つでも書式が違えばFalse
            If Not IsSameFormulaA1(workSheetIndex, row, GetColumnNumberFromLetter("H"), answerSheetIndex, expectedFilledFormula) Then
                Return False
            End If
            expectedFilledFormula.Clear()
        Next
        ' テンプレートに数式が存在する、37行目に空セルであるか確認する
        If Not IsSameFormulaA1(workSheetIndex, 37, GetColumnNumberFromLetter("H"), answerSheetIndex) Then
            Return False
        End If
        Return True
    End Function
End Class

''' <summary>
''' [1-6-20-3] LEFT関数を入力を検証するクラス
''' </summary>
Public Class Verifier1_6_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "利用記録"
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)()
                ' LEFT with its count omitted returns one character, so both forms take the first
                ' character of column B. For example, row 10 accepts LEFT(B10) or LEFT(B10,1).
                _expectedFormulaBaseList.Add("LEFT(B{0})")
                _expectedFormulaBaseList.Add("LEFT(B{0},1)")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'シートが存在しない場合
        If (workSheetIndex = -1 OrElse answerSheetIndex = -1) Then
            Return False
        End If
        ' Column I, rows 6 to 36, each compared against both filled forms.
        For row As Integer = 6 To 36
            Dim expectedFilledFormula As New List(Of String)()
            For Each formula As String In ExpectedFormulaBaseList
                expectedFilledFormula.Add(String.Format(formula, row))
            Next
            '一つでも書式が違えばFalse
            If Not IsSameFormulaA1(workSheetIndex, row, GetColumnNumberFromLetter("I"), answerSheetIndex, expectedFilledFormula) Then
                Return False
            End If
            expectedFilledFormula.Clear()
        Next
        ' テンプレートに数式が存在する、37行目に空セルであるか確認する
        If Not IsSameFormulaA1(workSheetIndex, 37, GetColumnNumberFromLetter("I"), answerSheetIndex) Then
            Return False
        End If
        Return True
    End Function
End Class

''' <summary>
''' [1-6-22-3] COUNTIF関数を入力を検証するクラス
''' </summary>
Public Class Verifier1_6_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "利用記録"
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)()
                ' Single accepted form. 性別 is a name used verbatim, and only the criterion cell in
                ' column K follows the row, e.g. COUNTIF(性別,K7) for row 7.
                _expectedFormulaBaseList.Add("COUNTIF(性別,K{0})")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'シートが存在しない場合
        If (workSheetIndex = -1 OrElse answerSheetIndex = -1) Then
            Return False
        End If
        ' Only rows 6 and 7 of column L are compared against the list; row 8 is then checked with
        ' the list-less overload.
        For row As Integer = 6 To 7
            Dim expectedFilledFormula As New List(Of String)()
            For Each formula As String In ExpectedFormulaBaseList
                expectedFilledFormula.Add(String.Format(formula, row))
            Next
            '一つでも書式が違えばFalse
            If Not IsSameFormulaA1(workSheetIndex, row, GetColumnNumberFromLetter("L"), answerSheetIndex, expectedFilledFormula) Then
                Return False
            End If
            expectedFilledFormula.Clear()
        Next
        ' テンプレートに数式が存在する、8行目に空セルであるか確認する
        If Not IsSameFormulaA1(workSheetIndex, 8, GetColumnNumberFromLetter("L"), answerSheetIndex) Then
            Return False
        End If
        Return True
    End Function
End Class
''' <summary>
''' [1-6-23-3] AVERAGEIF関数を入力を検証するクラス
''' </summary>
Public Class Verifier1_6_4
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "利用記録"
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)()
                ' Same shape as the COUNTIF template, with the name 利用時間 added as the range to
                ' average, e.g. AVERAGEIF(性別,K6,利用時間) for row 6.
                _expectedFormulaBaseList.Add("AVERAGEIF(性別,K{0},利用時間)")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'シートが存在しない場合
        If (workSheetIndex = -1 OrElse answerSheetIndex = -1) Then
            Return False
        End If
        ' Rows 6 and 7 of column M are compared against the list, then row 8 is checked below.
        For row As Integer = 6 To 7
            Dim expectedFilledFormula As New List(Of String)()
            For Each formula As String In ExpectedFormulaBaseList
                expectedFilledFormula.Add(String.Format(formula, row))
            Next
            '一つでも書式が違えばFalse
            If Not IsSameFormulaA1(workSheetIndex, row, GetColumnNumberFromLetter("M"), answerSheetIndex, expectedFilledFormula) Then
                Return False
            End If
            expectedFilledFormula.Clear()
        Next
        ' テンプレートに数式が存在する、8行目に空セルであるか確認する
        If Not IsSameFormulaA1(workSheetIndex, 8, GetColumnNumberFromLetter("M"), answerSheetIndex) Then
            Return False
        End If
        Return True
    End Function
End Class
