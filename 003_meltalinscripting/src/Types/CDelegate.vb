Namespace Types
''' <summary>
''' A member bound to its context and instance, made by addressof.
''' </summary>
<ScriptType()>
Public Class CDelegate
    Private Member As TScriptObjectMember
    Private Context As TScriptContext
    Private Instance As Object

    Public Shared Function Create(ByVal Member As TScriptObjectMember, ByVal Context As TScriptContext, ByVal Instance As Object) As CDelegate
        Dim d As New CDelegate
        d.Member = Member
        d.Context = Context
        d.Instance = Instance
        Return d
    End Function

    Public Function Invoke(ByVal Args() As Object) As Object
        Return Member.GetValueInternal(Context, Instance, Args)
    End Function
End Class
End Namespace
