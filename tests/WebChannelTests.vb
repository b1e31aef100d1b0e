Imports System.IO
Imports meltalin
Imports lanmedor.ScriptClient

Public Class WebChannelTests
    <Fact>
    Public Sub CallAndReplyRoundTrip()
        Dim ms As New MemoryStream
        Dim w As New TWebChannelWriter(ms)
        w.Headers("Username") = "anna"
        w.Arguments("Code") = "WriteLine(1);"
        w.Arguments("0") = 7
        w.CustomArguments("Mode") = True
        ' The call's headers, arguments and custom arguments are written, then End closes it. The
        ' stream is rewound before reading.
        w.WriteCall("ExecuteCode")
        w.End()
        ms.Position = 0
        Dim r As New TWebChannelReader(ms)
        r.Read()
        Assert.Equal("ExecuteCode", r.Method)
        Assert.Equal("anna", r.Headers("Username"))
        Assert.Equal("WriteLine(1);", r.Arguments("Code"))
        ' The reader gives back the Integer 7 and the Boolean True as typed values, not as text.
        Assert.Equal(7, r.Arguments("0"))
        Assert.Equal(True, r.CustomArguments("Mode"))

        ' the reply: an output stream of two messages, then a Result and a TDataNodeList
        ms = New MemoryStream
        w = New TWebChannelWriter(ms)
        Dim output As New MemoryStream
        ' Each output message carries a type and a subtype with its bytes. The packed messages
        ' travel as one named stream.
        Dim ow As New TWebChannelOutputWriter(output)
        ow.Write(0, 0, CVert.StringToBuffer("one"))
        ow.Write(0, 2, CVert.StringToBuffer("two"))
        w.WriteStream("Output", output.ToArray)
        Dim l As New TDataNodeList
        l.Add("1").Items.Add("Host", "127.0.0.1:8080")
        w.Arguments("Result") = 42
        w.CustomArguments("Result") = l
        w.End()
        ms.Position = 0
        r = New TWebChannelReader(ms)
        Dim seen As New List(Of String)
        ' The handler has to be set before Read. The list shows that the stream name comes first,
        ' followed by each message in the order it was written.
        r.OnStreamAvailable = Sub(Name, s)
                                  seen.Add(Name)
                                  Call New TWebChannelOutputReader(s, Sub(t, st, d) seen.Add(t & "," & st & "," & CVert.BufferToString(d))).ReadOutputMessages()
                              End Sub
        r.Read()
        Assert.Equal(New String() {"Output", "0,0,one", "0,2,two"}, seen.ToArray)
        Assert.Equal(42, r.Arguments("Result"))
        Assert.Equal("127.0.0.1:8080", DirectCast(r.CustomArguments("Result"), TDataNodeList)("1")("Host").Value)
    End Sub

    <Fact>
    Public Sub PasswordEnCryptDeCrypt()
        Dim c = TAuthentification.EnCrypt("geheim Ä")
        Assert.NotEqual("geheim Ä", c)
        Assert.Equal("geheim Ä", TAuthentification.DeCrypt(c))
        ' An empty string stays empty both ways.
        Assert.Equal("", TAuthentification.EnCrypt(""))
        Assert.Equal("", TAuthentification.DeCrypt(""))
        ' Rijndael derives key and IV the way Crypt_Rijndael does
        Dim b = CVert.StringToBuffer("text")
        Assert.Equal(Crypt_Rijndael(b, "k", "iv"), New TCrypter(ECryptoAlgorithm.Rijndael, "k", "iv").EnCrypt(b))
    End Sub

    <Fact>
    Public Sub SerializationRoundTripsProtocolValues()
        ' Integer 5 and Long 5 are both listed. Boxed values of different types are not Equal, so
        ' the round trip must keep each type. Arrays are compared element by element.
        Dim values As Object() = {"text", 5, 5L, 2.5, True, CByte(3), New Date(2024, 2, 29, 13, 5, 0), Nothing, DBNull.Value,
                                  New Byte() {1, 2}, New String() {"a", "b"}, New Object() {1, "x", Nothing}}
        Dim ms As New MemoryStream
        Dim w As New TSerializationWriter(ms)
        For Each v In values
            w.WriteObject(v)
        Next
        ' The reader returns the values in the order they were written.
        Dim r As New TSerializationReader(ms.ToArray)
        For Each v In values
            Assert.Equal(v, r.GetObject)
        Next
    End Sub
End Class
