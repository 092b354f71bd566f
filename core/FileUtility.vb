Public NotInheritable Class FileUtility

    ''' <summary>Deletes the file, read-only or not. A missing file is left alone.</summary>
    Public Shared Sub DeleteFile(ByVal file As IO.FileInfo)
        file.Refresh()
        If Not file.Exists Then Return
        file.IsReadOnly = False
        file.Delete()
    End Sub

    ''' <summary>The folder where Office keeps the user's ribbon and toolbar files (Excel.officeUI).</summary>
    Public Shared Function GetOfficeUiSettingsDirectory() As IO.DirectoryInfo
        Return New IO.DirectoryInfo(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office"))
    End Function
End Class
