' Contracts for creating an object from an assembly file and type name with constructor arguments,
' then reading, setting and running it by member name or ExecuteMain.
Namespace Reflect
Friend Interface IPlugInActivator
    Function CreateInstance(ByVal assemblyFile As String, ByVal typeName As String, ByVal constructArgs As Object()) As IPlugInInstance
End Interface

Public Interface IPlugInInstance
    Function GetValue(ByVal Member As String, ByVal args As Object()) As Object
    ReadOnly Property [Type]() As System.Type
    Sub SetValue(ByVal Member As String, ByVal args As Object())
    Function ExecuteMain() As Object
    Function ExecuteMain(ByVal args As Object()) As Object
End Interface
End Namespace
