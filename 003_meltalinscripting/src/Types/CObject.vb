' Runtime instance of a script-defined class; the class-bound constructor copies the class's
' declared variables into the object's own VarStorage, which field access uses.
Namespace Types
<ScriptType()> _
Public Class CObject
    Friend VarStorage As New TVarStorage

    Sub New()

    End Sub

    Friend Sub New(ByVal sc As TScriptObjectClassCustom)
        _ScriptObjectClass = sc
        sc.DefindedVariables.CopyTo(VarStorage)
    End Sub

    Dim _ScriptObjectClass As TScriptObjectClassCustom

    Friend ReadOnly Property ScriptObjectClass As TScriptObjectClassCustom
        Get
            Return _ScriptObjectClass
        End Get
    End Property
End Class
End Namespace
