' Base class that wraps one WMI ManagementObject; subclasses read their properties from it. An
' instance can be built from an EWMIObject value's name, from a WMI class name, or from an
' existing object. Dispose releases the object and clears the reference.
Imports System.Management

Namespace WMI
Public MustInherit Class TAbstractWMIObject
    Protected _WMIObject As ManagementObject
    Public ReadOnly Property WMIObject() As ManagementObject
        Get
            Return _WMIObject
        End Get
    End Property

    Public Sub New(WMIObject As EWMIObject)
        Create(WMIObject.ToString())
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return WMIObject("Name")
        End Get
    End Property

    Public Sub New(Name As String)
        Create(Name)
    End Sub

    Public Sub NEw(WMIObject As ManagementObject)
        _WMIObject = WMIObject
    End Sub

    Protected Sub New()

    End Sub

    Public Sub Dispose()
        Try : WMIObject.Dispose() : Catch : End Try
        Try : _WMIObject = Nothing : Catch : End Try

    End Sub

    Private Sub Create(Name As String)
        Dim query As New ManagementClass(Name)
        ' Only the first instance the class returns is kept. If the class returns no instances,
        ' _WMIObject stays Nothing.
        For Each vInstance As ManagementObject In query.GetInstances()
            Me._WMIObject = vInstance
            query.Dispose()
            query = Nothing
            Return
        Next
    End Sub
End Class

End Namespace
