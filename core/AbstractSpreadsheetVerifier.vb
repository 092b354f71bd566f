Imports ClosedXML.Excel

''' <summary>
''' The base of every checker. The host calls Verify with the learner's workbook and the model
''' answer; the task passes when its check (in real mode the real check) and the mistake check
''' both pass.
''' </summary>
Partial Public MustInherit Class AbstractSpreadsheetVerifier

    Public Enum TestMode
        Practice
        Real
    End Enum

    Protected Property Mode As TestMode
    Protected Property WorkDocument As SpreadsheetDocument
    Protected Property AnswerDocument As SpreadsheetDocument
    ''' <summary>Further work files of the task, by file.</summary>
    Protected Property WorkSubDocuments As Dictionary(Of IO.FileInfo, SpreadsheetDocument)

    Private _workFile As IO.FileInfo
    Private _answerFile As IO.FileInfo
    Private _workOfficeDocument As XLWorkbook
    Private _answerOfficeDocument As XLWorkbook

    ''' <summary>The work file through ClosedXML, opened on first use.</summary>
    Protected ReadOnly Property WorkOfficeDocument As XLWorkbook
        Get
            If _workOfficeDocument Is Nothing Then _workOfficeDocument = OpenOfficeDocument(_workFile)
            Return _workOfficeDocument
        End Get
    End Property

    Protected ReadOnly Property AnswerOfficeDocument As XLWorkbook
        Get
            If _answerOfficeDocument Is Nothing Then _answerOfficeDocument = OpenOfficeDocument(_answerFile)
            Return _answerOfficeDocument
        End Get
    End Property

    Protected MustOverride Function VerifyInner() As Boolean

    ''' <summary>The check of the real exam. Classes without one use their practice check.</summary>
    Protected Overridable Function VerifyRealInner() As Boolean
        Return VerifyInner()
    End Function

    ''' <summary>Whether nothing else was broken. Passes unless a class says otherwise.</summary>
    Protected Overridable Function VerifyInnerMistake() As Boolean
        Return True
    End Function

    Public Function Verify(ByVal workFile As IO.FileInfo, ByVal answerFile As IO.FileInfo, ByVal mode As TestMode, ByVal ParamArray workSubFiles() As IO.FileInfo) As Boolean
        Me.Mode = mode
        _workFile = workFile
        _answerFile = answerFile
        WorkSubDocuments = New Dictionary(Of IO.FileInfo, SpreadsheetDocument)
        Try
            WorkDocument = New SpreadsheetDocument(workFile)
            AnswerDocument = New SpreadsheetDocument(answerFile)
            For Each subFile As IO.FileInfo In workSubFiles
                WorkSubDocuments.Add(subFile, New SpreadsheetDocument(subFile))
            Next

            Dim passed As Boolean = If(mode = TestMode.Real, VerifyRealInner(), VerifyInner())
            Return passed AndAlso VerifyInnerMistake()
        Finally
            For Each document As IDisposable In New IDisposable() {WorkDocument, AnswerDocument, _workOfficeDocument, _answerOfficeDocument}.Concat(WorkSubDocuments.Values)
                If document IsNot Nothing Then document.Dispose()
            Next
            WorkDocument = Nothing
            AnswerDocument = Nothing
            _workOfficeDocument = Nothing
            _answerOfficeDocument = Nothing
        End Try
    End Function

    Private Shared Function OpenOfficeDocument(ByVal file As IO.FileInfo) As XLWorkbook
        Using stream As New IO.FileStream(file.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Return New XLWorkbook(stream)
        End Using
    End Function
End Class
