Imports Microsoft.Win32

''' <summary>A value read from the registry. A missing value reads as the type's default.</summary>
Public Class RegistoryInfo(Of T)
    ''' <summary>
    ''' Left at the default of T when the key or the value is absent, so an Integer reads 0 and a
    ''' String reads Nothing.
    ''' </summary>
    Public Property Value As T
End Class

''' <summary>One value under the current user's registry.</summary>
Public MustInherit Class AbstractRegistry(Of T)

    Protected MustOverride ReadOnly Property KeyPath As String
    Protected MustOverride ReadOnly Property ValueName As String

    ''' <summary>
    ''' Opens the key read-only under the current user; a missing key or value returns the info with
    ''' Value untouched, and CType throws if the stored object does not convert to T.
    ''' </summary>
    Public Function GetRegistoryInfo() As RegistoryInfo(Of T)
        Dim info As New RegistoryInfo(Of T)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
            If key IsNot Nothing Then
                Dim value As Object = key.GetValue(ValueName)
                If value IsNot Nothing Then info.Value = CType(value, T)
            End If
        End Using
        Return info
    End Function

    Public Sub SetValueToRegistry(ByVal value As T)
        ' CreateSubKey opens the key, or creates it and any missing parent keys, so writing works
        ' even where Excel never stored the option.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
            key.SetValue(ValueName, value)
        End Using
    End Sub
End Class

''' <summary>Excel 2016's (16.0) entries.</summary>
Public Class Excel2016Registry(Of T)
    Inherits AbstractRegistry(Of T)

    ''' <summary>
    ''' The trailing backslash lets subkey names such as "Options" be appended directly.
    ''' </summary>
    Private Const ExcelKey As String = "Software\Microsoft\Office\16.0\Excel\"

    Private ReadOnly _keyPath As String
    Private ReadOnly _valueName As String

    ''' <summary>
    ''' Private, so instances come only from the shared properties below.
    ''' </summary>
    Private Sub New(ByVal keyPath As String, ByVal valueName As String)
        _keyPath = keyPath
        _valueName = valueName
    End Sub

    Protected Overrides ReadOnly Property KeyPath As String
        Get
            Return _keyPath
        End Get
    End Property

    Protected Overrides ReadOnly Property ValueName As String
        Get
            Return _valueName
        End Get
    End Property

    ''' <summary>
    ''' Each closed type gets its own set, so Excel2016Registry(Of Integer).VBAWarnings and
    ''' Excel2016Registry(Of String).VBAWarnings are separate objects naming the same registry
    ''' value.
    ''' </summary>
    Public Shared ReadOnly Property ViewFixedFormat As AbstractRegistry(Of T) = New Excel2016Registry(Of T)(ExcelKey & "Options", "ViewFixedFormat")
    Public Shared ReadOnly Property VBAWarnings As AbstractRegistry(Of T) = New Excel2016Registry(Of T)(ExcelKey & "Security", "VBAWarnings")
    Public Shared ReadOnly Property AccessVBOM As AbstractRegistry(Of T) = New Excel2016Registry(Of T)(ExcelKey & "Security", "AccessVBOM")
    Public Shared ReadOnly Property EnableFromTextLegacyConnector As AbstractRegistry(Of T) = New Excel2016Registry(Of T)(ExcelKey & "Options", "EnableFromTextLegacyConnector")
    Public Shared ReadOnly Property Options As AbstractRegistry(Of T) = New Excel2016Registry(Of T)(ExcelKey & "Options", "Options")
End Class
