Imports System.IO

''' <summary>
''' Reads the output messages (type, subtype, bytes) of a stream that TWebChannelReader handed to
''' OnStreamAvailable, in the order TWebChannelOutputWriter wrote them.
''' </summary>
Public Class TWebChannelOutputReader
    Public Delegate Sub DOutput(Type As Integer, SubType As Integer, Data As Byte())
    Private Reader As TSerializationReader
    Private Output As DOutput

    Public Sub New(s As Stream, Output As DOutput)
        Reader = New TSerializationReader(s)
        Me.Output = Output
    End Sub

    Public Sub ReadOutputMessages()
        Do While Reader.BaseStream.Position < Reader.BaseStream.Length
            Dim Type As Integer = Reader.GetInteger
            Dim SubType As Integer = Reader.GetInteger
            Dim Data As Byte() = Reader.GetBytes(Reader.GetInteger)
            Output(Type, SubType, Data)
        Loop
    End Sub
End Class

''' <summary>
''' Writes output messages for TWebChannelOutputReader; the bytes go out with
''' TWebChannelWriter.WriteStream.
''' </summary>
Public Class TWebChannelOutputWriter
    Private Writer As TSerializationWriter

    Public Sub New(s As Stream)
        Writer = New TSerializationWriter(s)
    End Sub

    Public Sub Write(Type As Integer, SubType As Integer, Data As Byte())
        Writer.WriteInteger(Type)
        Writer.WriteInteger(SubType)
        Writer.WriteInteger(Data.Length)
        Writer.WriteByteArray(Data)
    End Sub
End Class
