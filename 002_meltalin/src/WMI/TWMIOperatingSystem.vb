Imports System.Management
Namespace WMI
Public Class TWMIOperatingSystem
    Inherits TAbstractWMIObject

    ''' <summary>
    ''' Win32_OperatingSystem reports these memory figures in kilobytes, whereas TotalPhysicalMemory
    ''' is in bytes.
    ''' </summary>
    Public ReadOnly Property FreePhysicalMemory() As Long
        Get
            Return WMIObject.Item("FreePhysicalMemory").ToString()
        End Get
    End Property

    Public ReadOnly Property FreeSpaceInPagingFiles() As Long
        Get
            Return WMIObject.Item("FreeSpaceInPagingFiles").ToString()
        End Get
    End Property

    Public ReadOnly Property FreeVirtualMemory() As Long
        Get
            Return WMIObject.Item("FreeVirtualMemory").ToString()
        End Get
    End Property

    ''' <summary>
    ''' A null value makes ToString throw here, as in every property of this class.
    ''' </summary>
    Public ReadOnly Property TotalSwapSpaceSize() As Long
        Get
            Return WMIObject.Item("TotalSwapSpaceSize").ToString()
        End Get
    End Property

    Public ReadOnly Property TotalVirtualMemorySize() As Long
        Get
            Return WMIObject.Item("TotalVirtualMemorySize").ToString()
        End Get
    End Property

    Public ReadOnly Property TotalVisibleMemorySize() As Long
        Get
            Return WMIObject.Item("TotalVisibleMemorySize").ToString()
        End Get
    End Property

    ''' <summary>
    ''' Reads the first instance only; values are fetched at construction and not refreshed later.
    ''' </summary>
    Public Sub New()
        MyBase.New(meltalin.WMI.EWMIObject.Win32_OperatingSystem)
    End Sub
End Class
End Namespace
