''' <summary>
''' Declares three attribute classes: ScriptType carries no data, ScriptAlias stores a UseName and
''' an optional Alias2, and ScriptHint's constructors accept text and an EScriptHint but keep
''' neither.
''' </summary>
Public Class ScriptType
    Inherits System.Attribute
End Class

Public Class ScriptAlias
    Inherits System.Attribute
    Public UseName As String
    Public Alias2 As String
    Sub New(ByVal UseName As String)
        Me.UseName = UseName
    End Sub
    Sub New(ByVal UseName As String, ByVal Alias2 As String)
        Me.UseName = UseName
        Me.Alias2 = Alias2
    End Sub
End Class

Public Class ScriptHint
    Inherits System.Attribute
    Sub New(ByVal Text As String)

    End Sub

    Sub New(ByVal Text As String, ByVal Attr As EScriptHint)

    End Sub
End Class
