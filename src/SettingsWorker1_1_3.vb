' Saves, overrides and puts back one registry value, the EnableFromTextLegacyConnector setting,
' reached through ExcelRegistry(Of Integer). BackupSettingsInner stores the current value in a
' shared slot chosen by mode, RemoveSettingsInner writes 1, and RestoreSettingsInner writes the
' saved value back. A mode with no backup, because none was taken or RemoveBackupSettingsInner
' cleared it, restores nothing, so the backup has to come before the restore.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core
Public Class SettingsWorker1_1_3
    Inherits AbstractSettingsWorker

    Private Class Values
        Public EnableFromTextLegacyConnector As Integer
    End Class

    Private Const Isvisible As Integer = 0
    ''' <summary>
    ''' These are shared, so every instance sees the same Normal and Action slots. Nothing means
    ''' that mode has no backup.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)
        Select Case mode
            Case RestoreMode.Normal
                '----- USER 設定
                _userValues = Nothing

            Case RestoreMode.Action
                '----- ACTION 設定
                _workValues = Nothing

        End Select
    End Sub

    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)

        Dim regInfo As RegistoryInfo(Of Integer) = ExcelRegistry(Of Integer).EnableFromTextLegacyConnector.GetRegistoryInfo()

        Dim vals As Values = New Values() With {.EnableFromTextLegacyConnector = regInfo.Value}

        Select Case mode
            Case RestoreMode.Normal
                '----- USER 設定
                _userValues = vals

            Case RestoreMode.Action
                '----- ACTION 設定
                _workValues = vals

        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()

        ' Writes 1 whatever the mode. The old value survives only if BackupSettingsInner ran
        ' first.
        ExcelRegistry(Of Integer).EnableFromTextLegacyConnector.SetValueToRegistry(1)

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)

        Dim vals As Values = Nothing
        Select Case mode
            Case RestoreMode.Normal
                '----- USER 設定
                vals = _userValues

            Case RestoreMode.Action
                '----- ACTION 設定
                vals = _workValues

        End Select
        ' A mode with no backup, or any mode other than Normal or Action, skips the write instead
        ' of storing a default.
        If vals Is Nothing Then
            Return
        End If

        ExcelRegistry(Of Integer).EnableFromTextLegacyConnector.SetValueToRegistry(vals.EnableFromTextLegacyConnector)

    End Sub

End Class
