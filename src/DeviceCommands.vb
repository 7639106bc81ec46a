' Declares two WPF routed commands, Copy Parameter and Paste Parameter. Views bind to them through
' these read-only properties, and the handlers that act on them are attached elsewhere.
Imports System.Windows.Input

Public Module DeviceCommands
    ''' <summary>
    ''' Each command is created once and owned by this module, so every binding gets the same
    ''' instance.
    ''' </summary>
    Private ReadOnly _copyParameter As RoutedUICommand = New RoutedUICommand("Copy Parameter", "CopyParameter", GetType(DeviceCommands))

    Private ReadOnly _pasteParameter As RoutedUICommand = New RoutedUICommand("Paste Parameter", "PasteParameter", GetType(DeviceCommands))

    Public ReadOnly Property CopyParameter() As RoutedUICommand
        Get
            Return _copyParameter
        End Get
    End Property

    Public ReadOnly Property PasteParameter() As RoutedUICommand
        Get
            Return _pasteParameter
        End Get
    End Property
End Module
