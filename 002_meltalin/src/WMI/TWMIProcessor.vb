Imports System.Management
Namespace WMI
Public Class TWMIProcessor
    Inherits TAbstractWMIObject

    Public ReadOnly Property CurrentClockSpeed() As Integer
        Get
            ' Convert.ToInt32 returns 0 when the item is Nothing, so a missing clock-speed value
            ' reads as 0 rather than throwing.
            Return Convert.ToInt32(WMIObject.Item("CurrentClockSpeed"))
        End Get
    End Property


    Public ReadOnly Property LoadPercentage() As Short
        Get
            ' Convert.ToInt16 throws OverflowException for values outside the Short range, and
            ' returns 0 for Nothing.
            Return Convert.ToInt16(WMIObject.Item("LoadPercentage"))
        End Get
    End Property

    ''' <summary>
    ''' Binds to the first Win32_Processor instance only.
    ''' </summary>
    Public Sub New()
        ' The enum value passed to the base constructor selects which WMI class backs WMIObject.
        MyBase.New(meltalin.WMI.EWMIObject.win32_processor)
    End Sub

End Class
End Namespace
