' Backs up, restores and deletes PDF and XPS exports in the user's Documents folder
' (SpecialFolder.Personal) whose names come from two base names. Only Action mode copies the
' matching files into the folder from GetBackupWorkPath(), and an Action restore copies them back
' over whatever is in Documents. A Normal restore deletes the exports instead, and a Normal backup
' does nothing. The remove hooks are empty, so backup copies are never cleared by this class.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core
Public Class SettingsWorker5_5_4
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' These names have no dot, so GetFileNameWithoutExtension returns them unchanged. For example,
    ''' PracticeFileName yields the patterns e5-5-4.pdf and e5-5-4.xps.
    ''' </summary>
    Private Const RealFileName As String = "e5-5_来客数集計_bp"
    Private Const PracticeFileName As String = "e5-5-4"
    Private Const PdfExtension As String = ".pdf"
    Private Const XpsExtension As String = ".xps"

    Protected Overrides Sub BackupSettingsInner(ByVal mode As Zalrovan.Mos.Mos2016.Core.AbstractSettingsWorker.RestoreMode)
        ' A Normal backup returns at once, because a Normal restore deletes the files and has
        ' nothing to copy back.
        If mode = RestoreMode.Normal Then
            Return
        End If

        BackupFile(PracticeFileName)
        BackupFile(RealFileName)
    End Sub

    ''' <summary>
    ''' Left empty: backup copies in the work folder are not removed here.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As Zalrovan.Mos.Mos2016.Core.AbstractSettingsWorker.RestoreMode)
    End Sub

    ''' <summary>
    ''' Left empty: nothing is changed before the task begins.
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As Zalrovan.Mos.Mos2016.Core.AbstractSettingsWorker.RestoreMode)
        ' Normal removes any exports left in Documents. Action puts back the copies
        ' BackupSettingsInner saved for this mode.
        Select Case mode
            Case RestoreMode.Normal
                DeleteFile(PracticeFileName)
                DeleteFile(RealFileName)

            Case RestoreMode.Action
                RestoreFile(PracticeFileName)
                RestoreFile(RealFileName)
        End Select
    End Sub

    ''' <summary>
    ''' Each name is used as a GetFiles search pattern in Documents, so if no file matches, nothing
    ''' is deleted. Both extensions are handled the same way.
    ''' </summary>
    Private Sub DeleteFile(ByVal fileName As String)

        Dim userDir As New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal))
        Dim pdfName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & PdfExtension
        Dim pdfFiles() As System.IO.FileInfo = userDir.GetFiles(pdfName)
        For Each pdfFile As System.IO.FileInfo In pdfFiles
            FileUtility.DeleteFile(pdfFile)
        Next

        Dim xpsName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & XpsExtension
        Dim xpsFiles() As System.IO.FileInfo = userDir.GetFiles(xpsName)
        For Each xpsFile As System.IO.FileInfo In xpsFiles
            FileUtility.DeleteFile(xpsFile)
        Next
    End Sub

    Private Sub RestoreFile(ByVal fileName As String)

        ' If there is no backup folder, there is nothing to copy back, and Documents is left
        ' untouched.
        If Not GetBackupWorkPath().Exists Then
            Return
        End If

        Dim userDir As New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal))
        Dim pdfName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & PdfExtension
        Dim pdfFiles() As System.IO.FileInfo = GetBackupWorkPath().GetFiles(pdfName)
        For Each pdfFile As System.IO.FileInfo In pdfFiles
            Dim restoreFileInfo As New System.IO.FileInfo(System.IO.Path.Combine(userDir.FullName, pdfFile.Name))
            ' The source's read-only flag is cleared first, because the copy takes the source's
            ' attributes and a read-only target would make a later overwrite fail. CopyTo with
            ' True replaces any file of the same name.
            If pdfFile.Exists Then
                If pdfFile.IsReadOnly Then
                    pdfFile.IsReadOnly = False
                End If
                pdfFile.CopyTo(restoreFileInfo.FullName, True)
            End If

        Next

        Dim xpsName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & XpsExtension
        Dim xpsFiles() As System.IO.FileInfo = GetBackupWorkPath().GetFiles(xpsName)
        For Each xpsFile As System.IO.FileInfo In xpsFiles
            Dim restoreFileInfo As New System.IO.FileInfo(System.IO.Path.Combine(userDir.FullName, xpsFile.Name))
            If xpsFile.Exists Then
                If xpsFile.IsReadOnly Then
                    xpsFile.IsReadOnly = False
                End If
                xpsFile.CopyTo(restoreFileInfo.FullName, True)
            End If
        Next
    End Sub

    Private Sub BackupFile(ByVal fileName As String)

        ' This method does not create the backup folder. If the folder is missing, the backup is
        ' skipped silently and a later restore finds nothing.
        If Not GetBackupWorkPath().Exists Then
            Return
        End If

        Dim userDir As New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal))
        Dim pdfName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & PdfExtension
        Dim pdfFiles() As System.IO.FileInfo = userDir.GetFiles(pdfName)
        For Each pdfFile As System.IO.FileInfo In pdfFiles
            ' Copies keep their original file name, so RestoreFile's search with the same pattern
            ' in the backup folder finds them again.
            Dim backupFileInfo As New System.IO.FileInfo(System.IO.Path.Combine(GetBackupWorkPath().FullName, pdfFile.Name))
            If pdfFile.Exists Then
                If pdfFile.IsReadOnly Then
                    pdfFile.IsReadOnly = False
                End If
                pdfFile.CopyTo(backupFileInfo.FullName, True)
            End If

        Next

        Dim xpsName As String = System.IO.Path.GetFileNameWithoutExtension(fileName) & XpsExtension
        Dim xpsFiles() As System.IO.FileInfo = userDir.GetFiles(xpsName)
        For Each xpsFile As System.IO.FileInfo In xpsFiles
            Dim backupFileInfo As New System.IO.FileInfo(System.IO.Path.Combine(GetBackupWorkPath().FullName, xpsFile.Name))
            If xpsFile.Exists Then
                If xpsFile.IsReadOnly Then
                    xpsFile.IsReadOnly = False
                End If
                xpsFile.CopyTo(backupFileInfo.FullName, True)
            End If
        Next
    End Sub
End Class
