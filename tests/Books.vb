Imports ClosedXML.Excel
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core

' The tests share the user's registry values and files: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Makes the tests' workbooks and runs a checker on them as the host does.</summary>
Public Module Books

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "zalrovan-tests")

    ''' <summary>Saves a workbook that build fills, under a new name or the one given.</summary>
    Public Function Book(ByVal build As Action(Of XLWorkbook), Optional ByVal name As String = Nothing) As IO.FileInfo
        Dim file = NewFile(name)
        Using workbook As New XLWorkbook()
            build(workbook)
            workbook.SaveAs(file.FullName)
        End Using
        Return file
    End Function

    ''' <summary>A copy of the file, changed through the Open XML SDK.</summary>
    Public Function Edit(ByVal file As IO.FileInfo, ByVal change As Action(Of DocumentFormat.OpenXml.Packaging.SpreadsheetDocument)) As IO.FileInfo
        Dim copy = file.CopyTo(NewFile(Nothing).FullName)
        Using document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(copy.FullName, True)
            change(document)
        End Using
        Return copy
    End Function

    ''' <summary>Runs the checker T on the work and answer files, as the host calls it.</summary>
    Public Function Check(Of T As {AbstractSpreadsheetVerifier, New})(ByVal work As IO.FileInfo, ByVal answer As IO.FileInfo, Optional ByVal real As Boolean = False, Optional ByVal subFiles() As IO.FileInfo = Nothing) As Boolean
        Dim mode = If(real, AbstractSpreadsheetVerifier.TestMode.Real, AbstractSpreadsheetVerifier.TestMode.Practice)
        Return New T().Verify(work, answer, mode, If(subFiles, New IO.FileInfo() {}))
    End Function

    Private Function NewFile(ByVal name As String) As IO.FileInfo
        Dim folderOfFile = IO.Path.Combine(Folder, Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folderOfFile)
        Return New IO.FileInfo(IO.Path.Combine(folderOfFile, If(name, "book.xlsx")))
    End Function
End Module
