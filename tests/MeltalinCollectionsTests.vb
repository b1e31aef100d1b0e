Imports meltalin

Public Class MeltalinCollectionsTests
    <Fact>
    Public Sub StringListTextRoundTrip()
        Dim l As New TStringList
        l.Add("a")
        l.Add("b c")
        Assert.Equal("a" & vbCrLf & "b c", l.Text)
        Dim r As New TStringList
        r.FromString(l.Text(";"), ";")
        Assert.Equal(New String() {"a", "b c"}, r.ToArray())
    End Sub
End Class
