Imports System.Management
Namespace WMI
Public Class TWMIProcessor
    Inherits TAbstractWMIObject

    ''' <summary>
    ''' The value passes through text and an implicit conversion; a null WMI value makes ToString
    ''' throw.
    ''' </summary>
    Public ReadOnly Property CurrentClockSpeed() As Integer
        Get
            Return WMIObject.Item("CurrentClockSpeed").ToString()
        End Get
    End Property


    Public ReadOnly Property LoadPercentage() As Short
        Get
            Return WMIObject.Item("LoadPercentage").ToString()
        End Get
    End Property

    ''' <summary>
    ''' Binds to the first Win32_Processor instance only.
    ''' </summary>
    Public Sub New()
        MyBase.New(meltalin.WMI.EWMIObject.win32_processor)
    End Sub

End Class
End Namespace
