Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Does the host application's part: creates the checker or settings worker named on the
''' command line from the built library and runs it.
''' </summary>
Module Program

    Private Const Usage As String =
        "verify CLASS WORK.xlsx ANSWER.xlsx [real] [MORE-WORK.xlsx ...]" & vbLf &
        "settings CLASS normal|action backup|remove|restore|removebackup ..." & vbLf &
        "registry ENTRY [VALUE]"

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If

        Select Case args(0)
            Case "verify"
                Dim verifier = CType(CreateByName(args(1)), AbstractSpreadsheetVerifier)
                Dim real As Boolean = args.Length > 4 AndAlso args(4) = "real"
                Dim mode = If(real, AbstractSpreadsheetVerifier.TestMode.Real, AbstractSpreadsheetVerifier.TestMode.Practice)
                Dim subFiles = args.Skip(If(real, 5, 4)).Select(Function(f) New IO.FileInfo(f)).ToArray()
                Dim passed = verifier.Verify(New IO.FileInfo(args(2)), New IO.FileInfo(args(3)), mode, subFiles)
                Console.WriteLine(If(passed, "pass", "fail"))
                Return If(passed, 0, 1)

            Case "settings"
                ' The steps run in one process, as in the host: the registry workers keep their backups in memory.
                Dim worker = CType(CreateByName(args(1)), AbstractSettingsWorker)
                Dim mode = If(args.Length > 2 AndAlso args(2) = "action", AbstractSettingsWorker.RestoreMode.Action, AbstractSettingsWorker.RestoreMode.Normal)
                For Each stepName In args.Skip(3)
                    Select Case stepName
                        Case "backup" : worker.BackupSettings(mode)
                        Case "remove" : worker.RemoveSettings()
                        Case "restore" : worker.RestoreSettings(mode)
                        Case "removebackup" : worker.RemoveBackupSettings(mode)
                        Case Else
                            Console.Error.WriteLine(Usage)
                            Return 2
                    End Select
                    Console.WriteLine(stepName & ": done")
                Next
                Return 0

            Case "registry"
                Dim entry = CType(GetType(ExcelRegistry(Of Integer)).GetProperty(args(1)).GetValue(Nothing), AbstractRegistry(Of Integer))
                If args.Length > 2 Then entry.SetValueToRegistry(Integer.Parse(args(2)))
                Console.WriteLine(entry.GetRegistoryInfo().Value)
                Return 0
        End Select

        Console.Error.WriteLine(Usage)
        Return 2
    End Function

    ''' <summary>Creates a class of the checker library by its name, as the host does.</summary>
    Private Function CreateByName(ByVal className As String) As Object
        Dim library = GetType(ExcelRegistry(Of)).Assembly
        Return Activator.CreateInstance(library.GetType("Zalrovan.Mos.Excel2016." & className, True))
    End Function
End Module
