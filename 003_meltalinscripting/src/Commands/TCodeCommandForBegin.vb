' Tests a numeric for loop's bound at the top of each pass, using the To and Step stored by
' ForInit.
Namespace Commands
Public Class TCodeCommandForBegin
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
        ' ForInit keyed the storage at its own Index + 1, so this line must directly follow it.
        Dim storage As TCodeCommandForStorage = Context.InternalStorage(Index)
        Dim v As Double = CDbl(Context.VarStorage.Get(_VarName, Context.Output))

        Dim jump As Boolean = False
        ' A positive step leaves once v exceeds To, and a negative step leaves once v falls below
        ' it. Example: To 3 with Step 1 runs v = 1, 2, 3 and leaves at 4.
        If (storage.Step > 0) Then
            If (storage.To < v) Then jump = True
        Else
            If (storage.To > v) Then jump = True
        End If

        If (jump) Then
            ' The storage entry is dropped on leaving, and control continues after the ForEnd
            ' line.
            Context.InternalStorage.Remove(Index)
            Context.JumpTo(_PositionOfEndFor + 1)
        End If
    End Sub
End Class
End Namespace
