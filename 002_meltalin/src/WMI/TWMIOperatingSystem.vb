' Reads memory and paging figures from the first Win32_OperatingSystem instance, which the base
' constructor fetches once. Each property reads a single WMI value and converts it to Long. WMI
' defines these counts in kilobytes, unlike the byte total in TWMIComputerSystem, so the two must
' be scaled before they are compared.
Imports System.Management
Namespace WMI
Public Class TWMIOperatingSystem
    Inherits TAbstractWMIObject

    Public ReadOnly Property FreePhysicalMemory() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("FreePhysicalMemory"))
        End Get
    End Property

    Public ReadOnly Property FreeSpaceInPagingFiles() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("FreeSpaceInPagingFiles"))
        End Get
    End Property

    Public ReadOnly Property FreeVirtualMemory() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("FreeVirtualMemory"))
        End Get
    End Property

    Public ReadOnly Property TotalSwapSpaceSize() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("TotalSwapSpaceSize"))
        End Get
    End Property

    Public ReadOnly Property TotalVirtualMemorySize() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("TotalVirtualMemorySize"))
        End Get
    End Property

    Public ReadOnly Property TotalVisibleMemorySize() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("TotalVisibleMemorySize"))
        End Get
    End Property

    Public Sub New()
        MyBase.New(meltalin.WMI.EWMIObject.Win32_OperatingSystem)
    End Sub
End Class
End Namespace
