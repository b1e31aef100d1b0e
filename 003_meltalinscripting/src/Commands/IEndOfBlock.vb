Namespace Commands
''' <summary>
''' A block that exit can leave: Position is the index of its last line.
''' </summary>
Public Interface IEndOfBlock
    Property Position() As Integer
End Interface
End Namespace
