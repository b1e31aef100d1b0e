''' <summary>
''' Replaces TScriptCode's class lookup at compile time.
''' </summary>
Public Interface IScriptFindClass
    Function GetClass(ByVal ClassName As String) As TScriptObjectClass
End Interface

''' <summary>
''' Replaces TScriptCode's lookup of global members.
''' </summary>
Public Interface IScriptFindMember
    Function GetMember(ByVal MethodName As String) As TScriptObjectMember
End Interface

''' <summary>
''' Factories a host can set in ScriptLib to build its own class, member and parameter objects.
''' </summary>
Public Delegate Function DCreateScriptObject(ByVal t As Type) As TScriptObjectClass
Public Delegate Function DCreateScriptMember(ByVal mi As System.Reflection.MemberInfo, ByVal soc As TScriptObjectClassNative) As TScriptObjectMember
Public Delegate Function DCreateScriptParam(ByVal Name As String, ByVal Type As TScriptObjectClass, ByVal [ByRef] As Boolean, ByVal Ordinal As Integer) As TScriptParameterInfo

''' <summary>
''' Kind of a ScriptHint.
''' </summary>
Public Enum EScriptHint
    None
End Enum
