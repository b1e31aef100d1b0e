' Closes a for-each loop by jumping back to its ForEachBegin line, where MoveNext decides whether
' another pass runs.
Namespace Commands
Public Class TCodeCommandForEachEnd
    Inherits TCodeCommand


    ''' <summary>
    ''' Line of the ForEachBegin, fixed at construction.
    ''' </summary>
    Private _PositionOfBeginFor As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal PositionOfBeginFor As Integer)
        MyBase.New(Token)

        _PositionOfBeginFor = PositionOfBeginFor
    End Sub


    Public ReadOnly Property PositionOfBeginFor() As Integer
        Get
            Return Me._PositionOfBeginFor
        End Get
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Context.JumpTo(_PositionOfBeginFor)
    End Sub
End Class
End Namespace
