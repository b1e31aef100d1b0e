''' <summary>
''' Message kinds stored as one byte each, from Begin through End, plus Exception.
''' </summary>
Public Enum EWebChannelMessage As Byte
    Begin
    Header
    Method
    Result
    Argument
    CustomArgument
    DataAvailable
    Stream
    Custom
    [End]
    Exception
End Enum
