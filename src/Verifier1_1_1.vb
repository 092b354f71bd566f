' Checks that the work workbook defines, for the target sheet, every name from a fixed list that
' the answer workbook defines there, and that each points at the same reference. The sheet prefix
' before '!' is ignored when references are compared. Answer names outside the list are skipped.
' The check fails if the work sheet is missing or its defined-name list is Nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "アンケート項目"
    ''' <summary>
    ''' Built once on first access and then shared. Only names in this list are compared.
    ''' </summary>
    Private Shared _definedNames As List(Of String)

    Private Shared ReadOnly Property DefinedNames() As List(Of String)
        Get
            If _definedNames Is Nothing Then
                _definedNames = New List(Of String)()
                _definedNames.Add("質問内容")
            End If

            Return _definedNames
        End Get
    End Property

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        Dim definedNameList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName) = WorkDocument.GetDefinedNames(sheetIndex)

        ' A Nothing list fails at once. An empty list fails only if the answer holds one of the
        ' listed names.
        If definedNameList Is Nothing Then
            Return False
        End If

        Dim answerDefinedNameList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName) = AnswerDocument.GetDefinedNames(answerSheetIndex)

        For Each definedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName In answerDefinedNameList
            If Not DefinedNames.Contains(definedName.Name.InnerText) Then
                Continue For
            End If

            Dim isExist As Boolean = False
            ' Both the name and the reference must match one work entry. For example,
            ' 'X'!$A$1:$A$5 and X!$A$1:$A$5 both reduce to $A$1:$A$5.
            Dim answerRef As String = GetReference(definedName.InnerText)
            For Each dn As DocumentFormat.OpenXml.Spreadsheet.DefinedName In definedNameList
                Dim ref As String = GetReference(dn.InnerText)
                If ref.Equals(answerRef) AndAlso dn.Name.InnerText.Equals(definedName.Name.InnerText) Then
                    isExist = True
                    Exit For
                End If
            Next
            If Not isExist Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the whole text when there is no '!'. Otherwise it returns the second piece of the
    ''' split, so text after a second '!' is dropped.
    ''' </summary>
    Private Function GetReference(ByVal definedNameValue As String) As String

        Dim parts() As String = definedNameValue.Split("!"c)
        If parts.Count = 1 Then
            Return definedNameValue
        End If
        Return parts(1)
    End Function

End Class
