' Checks that the work document's core Title and Subject properties are both set and exactly equal
' to the answer document's.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_7
    Inherits AbstractSpreadsheetVerifier

    Protected Overrides Function VerifyInner() As Boolean
        'プロパティ タイトルが正しく入力されていることを確認
        Dim work As String = WorkOfficeDocument.Properties.Title
        Dim answer As String = AnswerOfficeDocument.Properties.Title

        ' A missing work title fails at once. Otherwise the string comparison is exact and
        ' case-sensitive.
        If work Is Nothing Then Return False
        If Not work.Equals(answer) Then Return False

        'プロパティ 件名が正しく入力されていることを確認
        Dim workSubject As String = WorkOfficeDocument.Properties.Subject()
        Dim answerSubject As String = AnswerOfficeDocument.Properties.Subject()

        ' The subject follows the same rule: it must be present and exactly equal to the answer's
        ' subject.
        If workSubject Is Nothing Then Return False
        If Not workSubject.Equals(answerSubject) Then Return False

        Return True
    End Function
End Class
