' Wraps one Win32_LogicalDisk selected by drive letter and exposes its free, total and used space.
' Belegt is Size minus FreeSpace; for example, 100 GB total with 30 GB free gives 70 GB.
Imports System.Management
Namespace WMI
Public Class TWMILogicalDisk
    Inherits TAbstractWMIObject

    Public ReadOnly Property FreeSpace As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("FreeSpace"))
        End Get
    End Property

    Public ReadOnly Property Size As Long
        Get
            Return Convert.ToInt64(WMIObject.Item("Size"))
        End Get
    End Property

    Public ReadOnly Property Belegt As Long
        Get
            Return Size - FreeSpace
        End Get
    End Property

    Public Sub New(Letter As Char)
        Letter = UCase(Letter)
        ' A letter such as "c" is upper-cased into the key path Win32_logicaldisk='C:', and Get()
        ' then loads that disk's properties.
        _WMIObject = New ManagementObject("Win32_logicaldisk='" & Letter & ":'")
        _WMIObject.Get()
        If _WMIObject Is Nothing Then Throw New Exception("TWMILogicalDisk.New(" & Letter & "): Laufwerksbuchstabe nicht gefunden")
    End Sub



End Class
End Namespace
