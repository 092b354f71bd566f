' Saves, overrides and puts back the EnableFromTextLegacyConnector registry value, read through
' ExcelRegistry(Of Integer). A backup goes into the Normal or Action shared slot,
' RemoveSettingsInner forces the value to 1, and RestoreSettingsInner writes the slot's value
' back. If the slot is Nothing, because it was never filled or was cleared by
' RemoveBackupSettingsInner, the restore leaves the registry as it is.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core
Public Class SettingsWorker4_1_1
    Inherits AbstractSettingsWorker

    Private Class Values
        Public EnableFromTextLegacyConnector As Integer
    End Class

    Private Const Isvisible As Integer = 0
    ''' <summary>
    ''' Shared across instances: one backup per mode, and Nothing means there is none.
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

        ' The same value, 1, is written in every mode. Only a prior BackupSettingsInner keeps the
        ' earlier value recoverable.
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
        ' No saved value for this mode, or a mode outside the two cases: return without touching
        ' the registry.
        If vals Is Nothing Then
            Return
        End If

        ExcelRegistry(Of Integer).EnableFromTextLegacyConnector.SetValueToRegistry(vals.EnableFromTextLegacyConnector)

    End Sub

End Class
