' Marks the top of a do loop and, as an IEndOfBlock, records where that loop ends.
Namespace Commands
Public Class TCodeCommandDoBegin
    Inherits TCodeCommand
    Implements IEndOfBlock


    ''' <summary>
    ''' Line of the matching DoEnd, set after construction.
    ''' </summary>
    Private _PositionOfEndDo As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken)
        MyBase.New(Token)
    End Sub


    Public Property Position() As Integer Implements IEndOfBlock.Position
        Get
            Return Me._PositionOfEndDo
        End Get
        Set(ByVal Value As Integer)
            Me._PositionOfEndDo = Value
        End Set
    End Property
End Class
End Namespace
