Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.Win32
Imports Xunit
Imports Zalrovan.Mos.Excel2016
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Exercises verifiers and settings workers against real per-user state: the Excel.officeUI file,
''' values under HKEY_CURRENT_USER, and files in the Documents folder. Each test that touches that
''' state saves what was there first and puts it back in a Finally block, so a failing assertion
''' still leaves the machine as found.
''' </summary>
Public Class FoundationTests

    ''' <summary>
    ''' Builds a one-sheet workbook with the given title, subject and company, so tests can vary one
    ''' property at a time against a fixed answer.
    ''' </summary>
    Private Shared Function Properties(ByVal title As String, ByVal subject As String, ByVal company As String) As IO.FileInfo
        Return Book(Sub(wb)
                        wb.AddWorksheet("Sheet1")
                        wb.Properties.Title = title
                        wb.Properties.Subject = subject
                        wb.Properties.Company = company
                    End Sub)
    End Function

    <Fact>
    Public Sub Verifier1_1_5_ComparesTitleSubjectAndCompany()
        ' The answer is a separate workbook with equal properties, so passing depends on the
        ' compared values, not on the same file being used twice.
        Dim answer = Properties("T", "S", "C")
        Assert.True(Check(Of Verifier1_1_5)(Properties("T", "S", "C"), answer))
        ' Only the company's case differs ("c" against "C"), and the check fails, so the company
        ' comparison is case-sensitive; a missing company also fails.
        Assert.False(Check(Of Verifier1_1_5)(Properties("T", "S", "c"), answer))
        Assert.False(Check(Of Verifier1_1_5)(Properties("T", "S", Nothing), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_5_7_ComparesTitleAndSubject()
        Dim answer = Properties("T", "S", "C")
        ' The company differs and the check still passes, while a lowercase subject fails, so this
        ' verifier ignores the company and compares the subject case-sensitively.
        Assert.True(Check(Of Verifier4_5_7)(Properties("T", "S", "other"), answer))
        Assert.False(Check(Of Verifier4_5_7)(Properties("T", "s", "C"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_7_CountsWorkbookViews()
        Dim answer = Book(Sub(wb) wb.AddWorksheet("商品一覧"))
        ' Appends a second WorkbookView to BookViews, so this file has one view more than the
        ' answer.
        Dim twoViews = Edit(answer, Sub(d) d.WorkbookPart.Workbook.BookViews.AppendChild(New DocumentFormat.OpenXml.Spreadsheet.WorkbookView()))
        Assert.True(Check(Of Verifier2_5_7)(answer, answer))
        Assert.False(Check(Of Verifier2_5_7)(twoViews, answer))
    End Sub

    ''' <summary>Runs the checks with this Excel.officeUI in the user's folder, then puts back what was there.</summary>
    Private Shared Sub WithOfficeUi(ByVal controls As String, ByVal checks As Action)
        ' The file name is fixed, so any Excel.officeUI the user already has is overwritten while
        ' the checks run.
        Dim file = New IO.FileInfo(IO.Path.Combine(FileUtility.GetOfficeUiSettingsDirectory().FullName, "Excel.officeUI"))
        ' Nothing here means no file existed, which tells the Finally block to delete rather than
        ' rewrite.
        Dim saved As Byte() = If(file.Exists, IO.File.ReadAllBytes(file.FullName), Nothing)
        Try
            ' Creates the settings folder if it is missing; the write on the next line needs it.
            file.Directory.Create()
            ' Wraps the given control elements in the customUI, ribbon, qat and sharedControls
            ' elements; an empty string gives an empty sharedControls element.
            IO.File.WriteAllText(file.FullName, "<mso:customUI xmlns:mso=""http://schemas.microsoft.com/office/2009/07/customui""><mso:ribbon><mso:qat><mso:sharedControls>" &
                                 controls & "</mso:sharedControls></mso:qat></mso:ribbon></mso:customUI>")
            checks()
        Finally
            ' Restores the exact saved bytes, or deletes the file when there was none before.
            If saved Is Nothing Then FileUtility.DeleteFile(file) Else IO.File.WriteAllBytes(file.FullName, saved)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the workbook with a Quick Access Toolbar customizations part added, holding a
    ''' one-byte body.
    ''' </summary>
    Private Shared Function WithToolbarPart(ByVal file As IO.FileInfo) As IO.FileInfo
        Return Edit(file, Sub(d)
                              Using stream = d.AddNewPart(Of QuickAccessToolbarCustomizationsPart)().GetStream()
                                  stream.WriteByte(60)
                              End Using
                          End Sub)
    End Function

    <Fact>
    Public Sub Verifier2_1_3_And_5_1_2_ReadTheToolbarFile()
        Dim book1 = Book(Sub(wb) wb.AddWorksheet("Sheet1"))
        ' Shows the print preview and PDF/XPS save controls; both verifiers accept this toolbar.
        WithOfficeUi("<mso:control idQ=""mso:PrintPreviewAndPrint"" visible=""true""/><mso:control idQ=""mso:FileSaveAsPdfOrXps"" visible=""true""/>",
                     Sub()
                         Assert.True(Check(Of Verifier2_1_3)(book1, book1))
                         Assert.True(Check(Of Verifier5_1_2)(book1, book1))
                         ' The toolbar kept inside the workbook is a mistake.
                         Assert.False(Check(Of Verifier2_1_3)(WithToolbarPart(book1), book1))
                         Assert.False(Check(Of Verifier5_1_2)(WithToolbarPart(book1), book1))
                     End Sub)
        ' Adds FilePrintMenu and marks FileSaveAsPdfOrXps as not visible; both verifiers reject
        ' this toolbar.
        WithOfficeUi("<mso:control idQ=""mso:PrintPreviewAndPrint"" visible=""true""/><mso:control idQ=""mso:FilePrintMenu"" visible=""true""/><mso:control idQ=""mso:FileSaveAsPdfOrXps"" visible=""false""/>",
                     Sub()
                         Assert.False(Check(Of Verifier2_1_3)(book1, book1))
                         Assert.False(Check(Of Verifier5_1_2)(book1, book1))
                     End Sub)
        ' No toolbar file at all.
        WithOfficeUi("", Sub() FileUtility.DeleteFile(New IO.FileInfo(IO.Path.Combine(FileUtility.GetOfficeUiSettingsDirectory().FullName, "Excel.officeUI"))))
        Assert.False(Check(Of Verifier2_1_3)(book1, book1))
    End Sub

    ''' <summary>Runs the action, then leaves the registry value as it was found.</summary>
    Private Shared Sub KeepingRegistryValue(ByVal keyPath As String, ByVal valueName As String, ByVal action As Action)
        ' The null-conditional operator gives Nothing when the key itself does not exist, which
        ' the restore treats the same as a missing value.
        Dim saved As Object = Registry.CurrentUser.OpenSubKey(keyPath)?.GetValue(valueName)
        Try
            action()
        Finally
            ' CreateSubKey opens or creates the key, so the restore works even if the action
            ' removed or never had the key.
            Using key = Registry.CurrentUser.CreateSubKey(keyPath)
                ' Passing False to DeleteValue avoids an exception when the value is already
                ' absent.
                If saved Is Nothing Then key.DeleteValue(valueName, False) Else key.SetValue(valueName, saved)
            End Using
        End Try
    End Sub

    <Theory>
    <InlineData(GetType(SettingsWorker1_1_3))>
    <InlineData(GetType(SettingsWorker4_1_1))>
    Public Sub SettingsWorker_BacksUpForcesAndRestoresLegacyConnector(ByVal workerType As Type)
        ' The entry and the path in the next call must name the same registry value, or the test
        ' would leave a changed value behind.
        Dim entry = ExcelRegistry(Of Integer).EnableFromTextLegacyConnector
        KeepingRegistryValue("Software\Microsoft\Office\16.0\Excel\Options", "EnableFromTextLegacyConnector",
            Sub()
                ' Both worker types must have a parameterless constructor and derive from
                ' AbstractSettingsWorker.
                Dim worker = CType(Activator.CreateInstance(workerType), AbstractSettingsWorker)
                ' Trace: 5 is backed up under Normal and 7 under Action, then RemoveSettings
                ' forces the value to 1. Restoring Normal gives 5 and restoring Action gives 7.
                entry.SetValueToRegistry(5)
                worker.BackupSettings(AbstractSettingsWorker.RestoreMode.Normal)
                entry.SetValueToRegistry(7)
                worker.BackupSettings(AbstractSettingsWorker.RestoreMode.Action)
                worker.RemoveSettings()
                Assert.Equal(1, entry.GetRegistoryInfo().Value)
                worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Normal)
                Assert.Equal(5, entry.GetRegistoryInfo().Value)
                worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Action)
                Assert.Equal(7, entry.GetRegistoryInfo().Value)
                ' A removed backup restores nothing.
                worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.Normal)
                worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Normal)
                Assert.Equal(7, entry.GetRegistoryInfo().Value)
            End Sub)
    End Sub

    <Fact>
    Public Sub ExcelRegistry_EachEntryReadsAndWritesItsOwnValue()
        ' Index-paired with keys: entry i lives under Excel\keys(i). For example, the Options
        ' entry is a value named Options under the Options key.
        Dim entries = {"ViewFixedFormat", "VBAWarnings", "AccessVBOM", "EnableFromTextLegacyConnector", "Options"}
        Dim keys = {"Options", "Security", "Security", "Options", "Options"}
        Dim run As Action = Sub()
                                For i = 0 To entries.Length - 1
                                    ' Reset before each write, so every write runs with the same
                                    ' Has2013 setting.
                                    ExcelRegistry(Of Integer).Has2013 = False
                                    ' Fetches the shared property by name through reflection and
                                    ' writes 100 + i, so each entry gets its own value (100 to
                                    ' 104). Any entry that wrote to another entry's value would
                                    ' break the assertions that follow.
                                    CType(GetType(ExcelRegistry(Of Integer)).GetProperty(entries(i)).GetValue(Nothing), AbstractRegistry(Of Integer)).SetValueToRegistry(100 + i)
                                Next
                                Assert.Equal(100, ExcelRegistry(Of Integer).ViewFixedFormat.GetRegistoryInfo().Value)
                                Assert.Equal(101, ExcelRegistry(Of Integer).VBAWarnings.GetRegistoryInfo().Value)
                                Assert.Equal(102, ExcelRegistry(Of Integer).AccessVBOM.GetRegistoryInfo().Value)
                                Assert.Equal(103, ExcelRegistry(Of Integer).EnableFromTextLegacyConnector.GetRegistoryInfo().Value)
                                Assert.Equal(104, ExcelRegistry(Of Integer).Options.GetRegistoryInfo().Value)
                            End Sub
        For i = 0 To entries.Length - 1
            ' Copying run into inner is needed: without it the new lambda would call run itself
            ' and recurse without end once run is reassigned.
            Dim inner = run
            ' A VB For loop variable is shared by all iterations, so a per-iteration copy keeps
            ' each lambda on its own index.
            Dim index = i
            run = Sub() KeepingRegistryValue("Software\Microsoft\Office\16.0\Excel\" & keys(index), entries(index), inner)
        Next
        ' Runs the wrapped chain: the save-and-restore for each of the five values encloses the
        ' write-and-assert body.
        run()
    End Sub

    <Fact>
    Public Sub SettingsWorker5_5_4_BacksUpDeletesAndRestoresExports()
        Dim documents = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim names = {"e5-5-4.pdf", "e5-5-4.xps", "e5-5_来客数集計_bp.pdf"}
        Dim files = names.Select(Function(n) New IO.FileInfo(IO.Path.Combine(documents, n))).ToArray()
        ' Nothing marks a file that did not exist, so the Finally block deletes it rather than
        ' rewriting it.
        Dim saved = files.Select(Function(f) If(f.Exists, IO.File.ReadAllBytes(f.FullName), Nothing)).ToArray()
        Try
            Dim worker As New SettingsWorker5_5_4()
            For Each file In files
                IO.File.WriteAllText(file.FullName, "export")
            Next
            ' Backs up all three files while they hold "export".
            worker.BackupSettings(AbstractSettingsWorker.RestoreMode.Action)
            IO.File.WriteAllText(files(0).FullName, "changed")
            files(1).Delete()
            ' Restoring Action brings back both the overwritten file and the deleted one.
            worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Action)
            Assert.All(files, Sub(f) Assert.Equal("export", IO.File.ReadAllText(f.FullName)))
            ' Restoring Normal removes all three files, as the next assertion checks.
            worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Normal)
            Assert.All(files, Sub(f) Assert.False(IO.File.Exists(f.FullName)))
        Finally
            For i = 0 To files.Length - 1
                If saved(i) Is Nothing Then FileUtility.DeleteFile(files(i)) Else IO.File.WriteAllBytes(files(i).FullName, saved(i))
            Next
        End Try
    End Sub
End Class
