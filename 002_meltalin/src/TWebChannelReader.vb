Imports System.IO

''' <summary>
''' Reads what TWebChannelWriter wrote, up to its End message.
''' </summary>
Public Class TWebChannelReader
    Public Delegate Sub DStreamAvailable(Name As String, s As Stream)
    Public Delegate Sub DDataAvailable(Reader As TWebChannelReader)
    Private Reader As TSerializationReader
    Public Headers As IDictionary = New Hashtable
    Public Arguments As IDictionary = New Hashtable
    Public CustomArguments As IDictionary = New Hashtable
    Public Method As String
    Public OnStreamAvailable As DStreamAvailable
    Public OnDataAvailable As DDataAvailable

    Public Sub New(s As Stream)
        Reader = New TSerializationReader(s)
    End Sub

    ''' <summary>
    ''' A name is read first, then its object. A name that arrives twice overwrites the earlier
    ''' value in the dictionary.
    ''' </summary>
    Private Sub ReadValue(Values As IDictionary)
        Dim Name As String = Reader.GetString
        Values(Name) = Reader.GetObject
    End Sub

    ''' <summary>
    ''' Messages are read one type byte at a time until End. Begin carries no data and is skipped,
    ''' and any unknown byte throws.
    ''' </summary>
    Public Sub Read()
        Do
            Dim m As EWebChannelMessage = Reader.GetByte
            Select Case m
                Case EWebChannelMessage.Begin
                Case EWebChannelMessage.Header : ReadValue(Headers)
                Case EWebChannelMessage.Argument : ReadValue(Arguments)
                Case EWebChannelMessage.CustomArgument : ReadValue(CustomArguments)
                Case EWebChannelMessage.Method : Method = Reader.GetString
                Case EWebChannelMessage.Stream
                    Dim Name As String = Reader.GetString
                    ' A Stream message holds a name, a length and that many bytes. The bytes are
                    ' wrapped in a new MemoryStream and are dropped if no handler is set.
                    Dim Data As Byte() = Reader.GetBytes(Reader.GetInteger)
                    If OnStreamAvailable IsNot Nothing Then OnStreamAvailable(Name, New MemoryStream(Data))
                Case EWebChannelMessage.DataAvailable
                    ' The handler gets the reader itself, with the Headers, Arguments and Method
                    ' read up to this point.
                    If OnDataAvailable IsNot Nothing Then OnDataAvailable(Me)
                ' Bytes after End stay unread in the stream.
                Case EWebChannelMessage.End : Return
                Case Else : Throw New Exception("Unknown web channel message " & m.ToString)
            End Select
        Loop
    End Sub
End Class
