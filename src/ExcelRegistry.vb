' Gives callers one shared entry point for a fixed set of registry accessors typed by T. Each
' read-only property returns the accessor of the same name from Excel2016Registry(Of T), so this
' class builds nothing and holds no state except Has2013.
Option Strict On
Option Explicit On

Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2016.Core

Public Class ExcelRegistry(Of T)

    Public Shared Property Has2013 As Boolean

    Public Shared ReadOnly Property ViewFixedFormat() As AbstractRegistry(Of T)
        Get
            Return Excel2016Registry(Of T).ViewFixedFormat
        End Get
    End Property


    Public Shared ReadOnly Property VBAWarnings() As AbstractRegistry(Of T)
        Get
            Return Excel2016Registry(Of T).VBAWarnings
        End Get
    End Property


    Public Shared ReadOnly Property AccessVBOM() As AbstractRegistry(Of T)
        Get
            Return Excel2016Registry(Of T).AccessVBOM
        End Get
    End Property

    ''' <summary>
    ''' The settings workers read and write this one with T = Integer, through GetRegistoryInfo and
    ''' SetValueToRegistry.
    ''' </summary>
    Public Shared ReadOnly Property EnableFromTextLegacyConnector() As AbstractRegistry(Of T)
        Get
            Return Excel2016Registry(Of T).EnableFromTextLegacyConnector
        End Get
    End Property

    Public Shared ReadOnly Property Options() As AbstractRegistry(Of T)
        Get
            Return Excel2016Registry(Of T).Options
        End Get
    End Property

End Class
