' Advances a for-each loop at the top of each pass, using the enumerator ForEachInit stored under
' this line's index.
Namespace Commands
Public Class TCodeCommandForEachBegin
    Inherits TCodeCommand
    Implements IEndOfBlock


    Private _VarName As String


    Private _PositionOfEndFor As Integer


    Public Sub New(ByVal Token As meltalin.scripting.Tokenizer.TCodeToken, ByVal VarName As String)
        MyBase.New(Token)

        _VarName = VarName
    End Sub


    Public Property Position() As Integer Implements IEndOfBlock.Position
        Get
            Return Me._PositionOfEndFor
        End Get
        Set(ByVal Value As Integer)
            Me._PositionOfEndFor = Value
        End Set
    End Property


    Public Overrides Sub Process(ByVal Context As TScriptContext)
        Dim storage As TCodeCommandForStorage = Context.InternalStorage(Index)

        ' Each successful MoveNext assigns the current item to the loop variable. Because the
        ' enumerator is fresh, the first call yields the first element.
        If (storage.Enumerator.MoveNext()) Then
            Context.VarStorage.Set(Me._VarName, storage.Enumerator.Current, Context.Output)
        Else
            ' On exhaustion the storage entry is removed and control continues after the
            ' ForEachEnd line.
            Context.InternalStorage.Remove(Index)
            Context.JumpTo(Me._PositionOfEndFor + 1)
        End If
    End Sub
End Class
End Namespace
