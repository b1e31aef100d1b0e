' Numbers four WMI class names from 0 to 3.
Namespace WMI
Public Enum EWMIObject As Integer
    win32_processor = 0
    Win32_ComputerSystem = 1
    Win32_LogicalDisk = 2
    Win32_OperatingSystem = 3
End Enum
End Namespace
