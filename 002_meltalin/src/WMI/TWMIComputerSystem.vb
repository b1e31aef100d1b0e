' Reads total physical memory in bytes from the first Win32_ComputerSystem instance, which the
' base constructor fetches.
Imports System.Management
Namespace WMI
Public Class TWMIComputerSystem
    Inherits TAbstractWMIObject

    Public ReadOnly Property TotalPhysicalMemory() As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("TotalPhysicalMemory"))
        End Get
    End Property

    Public Sub New()
        MyBase.New(meltalin.WMI.EWMIObject.Win32_ComputerSystem)
    End Sub

End Class
End Namespace
