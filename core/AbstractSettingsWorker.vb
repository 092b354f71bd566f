''' <summary>
''' The base of every settings worker. Around a task the host backs up Excel's settings in a mode
''' (the user's own, or the task's), forces what the task needs, restores a mode's backup and
''' drops it.
''' </summary>
Public MustInherit Class AbstractSettingsWorker

    Public Enum RestoreMode
        ''' <summary>The user's own settings.</summary>
        Normal
        ''' <summary>The settings of the task in progress.</summary>
        Action
    End Enum

    Protected MustOverride Sub BackupSettingsInner(ByVal mode As RestoreMode)
    Protected MustOverride Sub RemoveSettingsInner()
    Protected MustOverride Sub RestoreSettingsInner(ByVal mode As RestoreMode)
    Protected MustOverride Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)

    Public Sub BackupSettings(ByVal mode As RestoreMode)
        GetBackupWorkPath().Create()
        BackupSettingsInner(mode)
    End Sub

    Public Sub RemoveSettings()
        RemoveSettingsInner()
    End Sub

    Public Sub RestoreSettings(ByVal mode As RestoreMode)
        RestoreSettingsInner(mode)
    End Sub

    Public Sub RemoveBackupSettings(ByVal mode As RestoreMode)
        RemoveBackupSettingsInner(mode)
    End Sub

    ''' <summary>This worker's own folder for backed-up files, under the temporary folder.</summary>
    Protected Function GetBackupWorkPath() As IO.DirectoryInfo
        Return New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath(), "Zalrovan.Mos2016", "Backup", Me.GetType().Name))
    End Function
End Class
