' Passes only when the work workbook's Title, Subject and Company document properties are all set
' and each equals the answer workbook's value. The first missing or differing property ends the
' check.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_5
    Inherits AbstractSpreadsheetVerifier

    '************************************************************************************************************************************************************
    ' Checks
    '************************************************************************************************************************************************************
    Protected Overrides Function VerifyInner() As Boolean
        Dim title As String = WorkOfficeDocument.Properties.Title
        Dim answerTitle As String = AnswerOfficeDocument.Properties.Title
        ' A missing property fails even when the answer's is missing too. Equals is ordinal and
        ' case-sensitive, so "Sales" against "sales" fails.
        If title Is Nothing Then
            Return False
        End If

        If Not title.Equals(answerTitle) Then
            Return False
        End If

        Dim subject As String = WorkOfficeDocument.Properties.Subject
        Dim answerSubject As String = AnswerOfficeDocument.Properties.Subject
        If subject Is Nothing Then
            Return False
        End If

        If Not subject.Equals(answerSubject) Then
            Return False
        End If

        Dim company As String = WorkOfficeDocument.Properties.Company
        Dim answerCompany As String = AnswerOfficeDocument.Properties.Company
        If company Is Nothing Then
            Return False
        End If

        If Not company.Equals(answerCompany) Then
            Return False
        End If

        Return True
    End Function
End Class
