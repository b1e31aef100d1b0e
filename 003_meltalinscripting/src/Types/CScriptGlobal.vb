Namespace Types
''' <summary>
''' The global functions of a script, one instance per TScriptContext.
''' </summary>
<ScriptType()>
Public Class CScriptGlobal
    Private Context As TScriptContext

    Public Sub New(ByVal Context As TScriptContext)
        Me.Context = Context
    End Sub

    Public Sub WriteLine(ByVal Text As String)
        Context.WriteOutputLine(Text)
    End Sub

    Public Sub Write(ByVal Text As String)
        Context.WriteOutput(Text)
    End Sub
End Class
End Namespace
