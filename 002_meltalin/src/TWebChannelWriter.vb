Imports System.IO

''' <summary>
''' Writes a call (client) or a reply (server) of the web channel. Every message starts with its
''' EWebChannelMessage byte; names and values follow, written with TSerializationWriter.
''' A call: Begin, Header*, Argument*, CustomArgument*, Method, End.
''' A reply: Begin, Stream* (any time before End), Header*, Argument*, CustomArgument*, End.
''' </summary>
Public Class TWebChannelWriter
    Private Writer As TSerializationWriter
    Private ValuesWritten As Boolean
    Public Headers As IDictionary = New Hashtable
    Public Arguments As IDictionary = New Hashtable
    Public CustomArguments As IDictionary = New Hashtable

    Public Sub New(s As Stream)
        Writer = New TSerializationWriter(s)
        Writer.WriteByte(EWebChannelMessage.Begin)
    End Sub

    Private Sub WriteValues()
        If ValuesWritten Then Return
        ValuesWritten = True
        WriteValues(EWebChannelMessage.Header, Headers)
        WriteValues(EWebChannelMessage.Argument, Arguments)
        WriteValues(EWebChannelMessage.CustomArgument, CustomArguments)
    End Sub

    Private Sub WriteValues(Message As EWebChannelMessage, Values As IDictionary)
        For Each e As DictionaryEntry In Values
            Writer.WriteByte(Message)
            Writer.WriteString(CStr(e.Key))
            Writer.WriteObject(e.Value)
        Next
    End Sub

    Public Sub WriteCall(Method As String)
        WriteValues()
        Writer.WriteByte(EWebChannelMessage.Method)
        Writer.WriteString(Method)
    End Sub

    ''' <summary>
    ''' Writes a named block of bytes; the reader hands it to OnStreamAvailable.
    ''' </summary>
    Public Sub WriteStream(Name As String, Data As Byte())
        Writer.WriteByte(EWebChannelMessage.Stream)
        Writer.WriteString(Name)
        Writer.WriteInteger(Data.Length)
        Writer.WriteByteArray(Data)
        Writer.BaseStream.Flush()
    End Sub

    ''' <summary>
    ''' Writes the headers and arguments if WriteCall has not, then the End message.
    ''' </summary>
    Public Sub [End]()
        WriteValues()
        Writer.WriteByte(EWebChannelMessage.End)
        Writer.BaseStream.Flush()
    End Sub
End Class
