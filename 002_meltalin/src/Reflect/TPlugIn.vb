' Loads plug-in types into a separate application domain and lets callers use them only through
' cross-domain proxies. TPlugIn creates or takes an AppDomain and places a TPlugInActivator inside
' it. CreateInstance is forwarded to that activator, which builds the type from an assembly file
' within the domain and returns it wrapped in a TPlugInInstance. Both helpers derive from
' MarshalByRefObject, so members are reached by name inside the plug-in domain until Unload tears
' the domain down.
Imports System.Reflection


Namespace Reflect
Public Class TPlugIn
    ''' <summary>
    ''' This field holds a proxy to the activator living in _Domain, and inside this class its name
    ''' shadows System.Activator.
    ''' </summary>
    Dim Activator As IPlugInActivator
    '''<summary> der Applikationsdomain, auf der die Funktion ausgeführt werden soll </summary>
    Private _Domain As AppDomain


    Public ReadOnly Property Domain() As AppDomain
        Get
            Return Me._Domain
        End Get
    End Property

    Public Sub New()
        Me._Domain = AppDomain.CreateDomain("PlugInDomain")
        Me.Activator = TPlugInActivator.CreatePluginActivator(Me._Domain)
        Me._Loaded = True
    End Sub
    Public Sub New(ByVal Domain As AppDomain)
        Me._Domain = Domain
        Me.Activator = TPlugInActivator.CreatePluginActivator(Domain)
        Me._Loaded = True
    End Sub
    Public Function CreateInstance(ByVal AssemblyFile As String, ByVal TypeName As String, ByVal ConstructArgs() As Object) As IPlugInInstance
        Return Me.Activator.CreateInstance(AssemblyFile, TypeName, ConstructArgs)
    End Function
    Public Sub Unload()
        ' This also unloads a domain that was handed to the second constructor.
        If Me._Domain IsNot Nothing Then AppDomain.Unload(Me._Domain)
        Me._Domain = Nothing
        Me._Loaded = False
    End Sub
    Private _Loaded As Boolean = False
    Public ReadOnly Property Loaded() As Boolean
        Get
            Return Me._Loaded
        End Get
    End Property
End Class
''' <summary>
''' erlaubt es, Objekte in einem anderen Applikationsdomain zu starten und aufzurufen
''' </summary>
''' <remarks></remarks>
Friend Class TPlugInActivator
    Inherits MarshalByRefObject
    Implements IPlugInActivator
    Private Const bfi As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.CreateInstance

    Public Function CreateInstance(ByVal assemblyFile As String, ByVal typeName As String, ByVal constructArgs() As Object) As IPlugInInstance Implements IPlugInActivator.CreateInstance
        ' This runs inside the plug-in domain, so the assembly file is loaded there; only public
        ' instance constructors matching constructArgs are considered.
        Dim obj As Object = Activator.CreateInstanceFrom(assemblyFile, typeName, False, bfi, Nothing, constructArgs, Nothing, Nothing, Nothing).Unwrap
        Return New TPlugInInstance(obj)
    End Function
    Public Shared Function CreatePluginActivator(ByVal Domain As AppDomain) As IPlugInActivator
        ' Naming the assembly and full type name makes the activator run inside Domain; because it
        ' is a MarshalByRefObject, Unwrap yields a proxy, which the CType accepts.
        Return CType(Domain.CreateInstance(GetType(TPlugInActivator).Assembly.GetName.Name, GetType(TPlugInActivator).FullName).Unwrap, TPlugInActivator)
    End Function
End Class
Friend Class TPlugInInstance
    Inherits MarshalByRefObject
    Implements IPlugInInstance
    Private obj As Object
    Friend Sub New(ByVal obj As Object)
        Me.obj = obj
    End Sub
    Public ReadOnly Property Type() As System.Type Implements IPlugInInstance.Type
        Get
            Return obj.GetType
        End Get
    End Property
    Public Function GetValue(ByVal Member As String, ByVal args() As Object) As Object Implements IPlugInInstance.GetValue
        Dim p As New TMemberField(Me.Type, Member)
        Return p.GetValue(Me.obj, args)
    End Function

    ''' <summary>
    ''' Only args(0) is used as the value and no index is passed, so indexed properties cannot be
    ''' set this way.
    ''' </summary>
    Public Sub SetValue(ByVal Member As String, ByVal args() As Object) Implements IPlugInInstance.SetValue
        Dim p As New TMemberField(Me.Type, Member)
        p.SetValue(Me.obj, args(0))
        p = Nothing
    End Sub

    Public Function ExecuteMain() As Object Implements IPlugInInstance.ExecuteMain
        Return ExecuteMain(Nothing)
    End Function

    ''' <summary>
    ''' Main is reached through GetValue, so it must be the only public member named Main, and its
    ''' return value is passed back.
    ''' </summary>
    Public Function ExecuteMain(ByVal args() As Object) As Object Implements IPlugInInstance.ExecuteMain
        Return GetValue("Main", args)
    End Function

End Class
End Namespace
