Imports System.IO
Imports meltalin

Public Class MeltalinCollectionsTests
    ''' <summary>
    ''' Every call makes a new folder named by a GUID, so the files of different tests never
    ''' collide.
    ''' </summary>
    Private Shared Function TempFile(ByVal Name As String) As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "meltalin-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Path.Combine(Dir, Name)
    End Function

    <Fact>
    Public Sub DataNodeTextRoundTrip()
        ' The text mixes comment lines, nested blocks, a quoted value with a space, a doubled
        ' quote, prefixed values such as "2#8081" that read back as "8081", a block whose last
        ' value has no ";", and a bare name with no value.
        Dim Text As String = "// server list" & vbCrLf & "// two lines" & vbCrLf &
                             "servers {" & vbCrLf &
                             "  main { host='example host'; port=2#8080; } " & vbCrLf &
                             "  backup { host=backup; port=2#8081 }" & vbCrLf &
                             "}" & vbCrLf & "name='it''s'; flag;"
        Dim List As TDataNodeList = TDataNodeList.FromString(Text)
        ' A dotted path walks down through the nested blocks, one name at each level.
        Assert.Equal("example host", List.GetValue("servers.main.host"))
        Assert.Equal("8081", List.FindNode("servers.backup.port").Value)
        ' Two single quotes inside a quoted value read back as one.
        Assert.Equal("it's", List("name").Value)
        Assert.True(List.ContainsKey("flag"))
        ' FindNode gives Nothing for a missing path, while GetValue returns the default it is
        ' given.
        Assert.Null(List.FindNode("servers.none"))
        Assert.Equal("x", List.GetValue("servers.none", "x"))

        List.SetValue("servers.backup.port", "9090")
        ' CreateNode makes the missing "third" node on the way to "host".
        List.CreateNode("servers.third.host").Value = "third"
        List.FindNode("servers.main").Rename("primary")
        List.Remove("flag")
        ' After Rename, GetPath reports the new name, so the rename changes the key under which
        ' the node is found.
        Assert.Equal("servers.primary.host", List.FindNode("servers.primary.host").GetPath())

        ' Both the plain and the formatted text must parse back to the same plain text, with
        ' children kept in insertion order: primary, backup, third.
        For Each Format As Boolean In {False, True}
            Dim Again As TDataNodeList = TDataNodeList.FromString(List.ToString(Format))
            Assert.Equal(List.ToString(False), Again.ToString(False))
            Assert.Equal(New String() {"primary", "backup", "third"}, Again("servers").Items.Keys.Cast(Of String).ToArray())
        Next

        Dim File As String = TempFile("nodes.dnl")
        ' a larger temp file left behind by an earlier save that failed
        System.IO.File.WriteAllText(Path.ChangeExtension(File, ".tmp"), New String("x"c, 5000))
        meltalinFunctions.StringSaveToFileSecure(File, List.ToString(True))
        Assert.Equal(List.ToString(False), TDataNodeList.FromFile(File).ToString(False))
        ' the file is free again once read, so it can be written over
        System.IO.File.WriteAllText(File, "name='new';")
        Assert.Equal("new", TDataNodeList.FromFile(File)("name").Value)
        ' Adding an existing key throws, and so does renaming a node onto the key of a sibling.
        Assert.Throws(Of Exception)(Sub() List.Add("name"))
        Assert.Throws(Of Exception)(Sub() List("servers").Items.Rename("backup", "primary"))
    End Sub

    <Fact>
    Public Sub StringListAndSortedListAndHashTables()
        Dim l As New TStringList
        l.Add("a")
        l.Add("b c")
        l.Add("a")
        ' Text joins the items with CRLF, and Text(";") below joins them with a chosen separator;
        ' duplicates and inner spaces come back unchanged through FromString with the same
        ' separator.
        Assert.Equal("a" & vbCrLf & "b c" & vbCrLf & "a", l.Text)
        Dim r As New TStringList
        r.FromString(l.Text(";"), ";")
        Assert.Equal(l.ToArray(), r.ToArray())
        Dim File As String = TempFile("list.txt")
        l.SaveToFile(File, True)
        r.LoadFromFile(File)
        Assert.Equal(l.ToArray(), r.ToArray())
        ' Both "a" items go, so every equal item is removed, not only the first.
        r.DeleteItemsWhere("a")
        Assert.Equal(New String() {"b c"}, r.ToArray())

        Dim a As New TArray From {5, Nothing}
        ' Two calls give the same text even with a Nothing element, and ValueCount counts only the
        ' single 5.
        Assert.Equal(a.getXMLString(), a.getXMLString())
        Assert.Equal(1, a.ValueCount(5))

        Dim s As New TSortedList
        s.Add("b", 2)
        s.Add("c", 3)
        s.Add("a", 1)
        ' Keys stay sorted whatever the insertion order, a, b, c, so "c" is at index 2.
        Assert.Equal("a", s.KeyByIndex(0))
        Assert.Equal(3, s("c"))
        Assert.Equal(2, s.IndexOfKey("c"))
        ' A missing key throws until ShowExceptionIfKeyNotExists is set to False; after that it
        ' reads as Nothing.
        Assert.Throws(Of Exception)(Function() s("x"))
        s.ShowExceptionIfKeyNotExists = False
        Assert.Null(s("x"))

        Dim h As New THashTable
        h.Add("k", 5)
        Assert.Equal(5, h("k"))
        Dim sh As TStringHashTable = TStringHashTable.FromString("a=1;b=2;")
        sh("c") = "3"
        ' The trailing ";" adds no empty entry: "a" and "b" plus the "c" set afterwards make 3.
        Assert.Equal(3, sh.Count)
        Assert.Equal("2", sh("b"))
        Assert.Equal("3", sh("c"))
        Dim ih As New TIntegerHashTable
        ih.Add(3, 7)
        ih(3) = 8
        Assert.Equal(8, ih(3))
        ' A key never added reads as 0 instead of throwing.
        Assert.Equal(0, ih(4))
        ' 5000000000 is beyond Integer range, so it is kept as a Long; DeleteItemsWhere(5) removes
        ' only the exact 5, and ToString joins the rest with ";".
        Dim ll = TLongList.CreateFromString("5000000000;5;6")
        ll.DeleteItemsWhere(5)
        Assert.Equal("5000000000;6", ll.ToString())
    End Sub

    <Fact>
    Public Sub DoublesAndDatesReadBackInAnyCulture()
        Dim old As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' "" is the invariant culture, while de-DE writes a comma as the decimal separator, so
            ' both runs show values are stored in a form that reads back in either culture.
            For Each Culture As String In {"", "de-DE"}
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(Culture)
                Dim n As TDataNode = New TDataNodeList().Add("n")
                n.asDouble = 12.5
                Assert.Equal(12.5, n.asDouble)
                n.asDate = #3/1/2024 12:00:00 PM#
                Assert.Equal(#3/1/2024 12:00:00 PM#, n.asDate)
                Dim Ini As New TIniFile
                Ini.WriteDouble("s", "d", 2.5)
                Assert.Equal(2.5, Ini.ReadDouble("s", "d", 0))
                ' Key "t" was never written, so this returns the given default; the call must not
                ' throw in either culture.
                Assert.Equal(#3/1/2024 12:00:00 PM#, Ini.ReadDate("s", "t", #3/1/2024 12:00:00 PM#))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    <Fact>
    Public Sub IniFileSaveAndLoad()
        Dim Ini As New TIniFile
        ' Add returns the new section or key, so the calls can be chained.
        Ini.Add("main").Add("server").Value = "localhost"
        Ini("main").Add("port").asInteger = 8080
        Ini.Add("user").Add("name").Value = "anna"
        Dim File As String = TempFile("settings.ini")
        Ini.SaveToFile(File)

        Dim Loaded As New TIniFile(File)
        Assert.Equal("localhost", Loaded("main")("server").Value)
        Assert.Equal(8080, Loaded("main")("port").asInteger)
        Assert.Equal("anna", Loaded("user")("name").Value)

        ' A line without "=", such as a comment, is skipped.
        System.IO.File.WriteAllText(File, "[main]" & vbCrLf & "; the server" & vbCrLf & "server=localhost" & vbCrLf)
        Assert.Equal("localhost", New TIniFile(File).ReadString("main", "server", ""))
    End Sub

    <Fact>
    Public Sub HtmlTemplateBlocksAndConstants()
        ' The const block defines title for {const:title} and is itself left out of the output.
        ' The row block is printed once per NewLine call, so the "empty" block, never started,
        ' prints nothing.
        Dim Template As New THtmlTemplate("<const>title='My list'</const><h1>{const:title}</h1><ul>" &
                                          "<!-- BEGIN row --><li>{name}</li><!-- END row --></ul>" &
                                          "<!-- BEGIN empty -->none<!-- END empty -->")
        For Each Name As String In {"a", "b"}
            Template.NewLine("row").SetVar("name", Name)
        Next
        Assert.Equal("<h1>My list</h1><ul><li>a</li><li>b</li></ul>", Template.ToString())
        ' A placeholder with a quoted value is replaced by that value in place.
        Assert.Equal("<p>x and y</p>", New THtmlTemplate("<p>{a='x'} and {b='y'}</p>").ToString())
    End Sub

    <Fact>
    Public Sub CVertConversionsAndRandomString()
        Dim Bytes As Byte() = {0, 1, 2, 127, 128, 255}
        ' The round trip includes both ends of the byte range, 0 and 255.
        Assert.Equal(Bytes, CVert.FromAlphaNumeric(CVert.ToAlphaNumeric(Bytes)))
        ' A string literal gets the N prefix and a doubled single quote.
        Assert.Equal("N'O''Neil'", CVert.ToDBValue("O'Neil", db.ESQLVarType.vtString))
        ' With both flags False there is no N prefix, "%" is escaped as "[%]", and "*" becomes the
        ' "%" wildcard.
        Assert.Equal("'a[%]b%'", CVert.ToDBValue("a%b*", db.ESQLVarType.vtString, False, False))
        Assert.Equal("42", CVert.ToDBValue(42, db.ESQLVarType.vtInteger))
        ' a separator inside the value stays in it
        Assert.Equal("b=c", TStringHashTable.FromString("a=b=c")("a"))

        Dim s As String = TRandomString.Create(20)
        Assert.Equal(20, s.Length)
        ' With no alphabet given, the string consists of ASCII letters and digits.
        Assert.Matches("^[A-Za-z0-9]+$", s)
        Dim Lengths As New HashSet(Of Integer), Chars As New HashSet(Of Char)
        ' 200 draws between lengths 1 and 3 over "xy" are expected to produce every length and
        ' both characters; a minimum above the maximum throws.
        For i As Integer = 1 To 200
            s = TRandomString.Create(1, 3, "xy")
            Lengths.Add(s.Length)
            Chars.UnionWith(s)
        Next
        Assert.Equal(New HashSet(Of Integer)({1, 2, 3}), Lengths)
        Assert.Equal(New HashSet(Of Char)({"x"c, "y"c}), Chars)
        Assert.Throws(Of Exception)(Function() TRandomString.Create(3, 1))
    End Sub

    <Fact>
    Public Sub PointToRadianStraightUpAndDown()
        ' The y axis grows downward here, so (0, -1) is straight up at π/2 and (0, 1) straight
        ' down at 3π/2; the last argument sets 10 decimal places of precision.
        Assert.Equal(Math.PI / 2, MathEx.PointToRadian(0, 0, 0, -1), 10)
        Assert.Equal(Math.PI * 3 / 2, MathEx.PointToRadian(0, 0, 0, 1), 10)
    End Sub

    <Fact>
    Public Sub StringObjectAcrossBlocks()
        ' Index 40000 is the first appended character, so IndexOf and Replace must find "XY" right
        ' after the long initial text.
        Dim so As New TStringObject(New String("a"c, 40000))
        so.Add("XYcc")
        Assert.Equal("X"c, so(40000))
        Assert.Equal(40000, so.IndexOf("XY"))
        so.Replace("XY", "d")
        Assert.Equal(New String("a"c, 40000) & "dcc", so.ToString())
        ' An object over a property that nothing has read yet
        Assert.Equal("key=value", String.Concat(TStringObject.FromProperty(New TPropertyString("key=value")).Cast(Of Char)))
        ' A second new object, so that IndexOf is tested on an object that nothing has enumerated
        ' yet.
        Dim p As TStringObject = TStringObject.FromProperty(New TPropertyString("key=value"))
        Assert.Equal(3, p.IndexOf("="))
    End Sub

    ''' <summary>A zip of one stored entry in a stream that gives 4 bytes a Read, as a slow stream may.</summary>
    Friend Shared Function StoredZipInPieces(ByVal Name As String, ByVal Text As String) As Stream
        Dim ms As New MemoryStream
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(ms)
            ' Without this, disposing the ZipOutputStream would also close ms, and ms.ToArray must
            ' still read it afterwards.
            z.IsStreamOwner = False
            ' A stored entry is not compressed, so its raw bytes pass straight through the piece
            ' stream.
            z.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(Name) With {.CompressionMethod = ICSharpCode.SharpZipLib.Zip.CompressionMethod.Stored})
            Dim b As Byte() = System.Text.Encoding.ASCII.GetBytes(Text)
            z.Write(b, 0, b.Length)
        End Using
        Return New TPieceStream(ms.ToArray)
    End Function

    Private Class TPieceStream
        Inherits MemoryStream
        Public Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub
        Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            ' Each Read returns at most 4 bytes, so a reader has to loop until Read returns 0.
            Return MyBase.Read(buffer, offset, Math.Min(count, 4))
        End Function
    End Class

    <Fact>
    Public Sub ZipExtractsAnEntryReadInPieces()
        Dim File As String = TempFile("c.txt")
        Using zip As New TZipArchive(StoredZipInPieces("c.txt", "stored, read in pieces"))
            zip.ExtractFile("c.txt", Path.GetDirectoryName(File))
        End Using
        Assert.Equal("stored, read in pieces", System.IO.File.ReadAllText(File))
    End Sub

    <Fact>
    Public Sub ZipWriterOpenAppendKeepsTheEntries()
        Dim File As String = TempFile("two.zip")
        ' The second OpenAppend must keep entry "a", whose text is longer than that of "b".
        Using w = TZipWriter.OpenAppend(File)
            w.AddString("a", "first entry, somewhat longer than the second")
        End Using
        Using w = TZipWriter.OpenAppend(File)
            w.AddString("b", "second")
        End Using
        Using zip As New TZipArchive(File)
            ' Both entries survive the two separate writes, in the order they were added.
            Assert.Equal(New String() {"a", "b"}, zip.GetFiles())
        End Using
        Using r As New TZipReader(File)
            Assert.Equal("first entry, somewhat longer than the second", r.ExtractString("a"))
        End Using
    End Sub

    <Fact>
    Public Sub ZipExtractsIntoTheCurrentFolder()
        Dim File As String = TempFile("a.zip"), old As String = Environment.CurrentDirectory
        System.IO.File.WriteAllText(File & ".bin", "b")
        Using zip = TZipArchive.Create(File)
            zip.BeginUpdate()
            zip.AddFile(File & ".bin", "sub/b.bin")
            zip.EndUpdate()
        End Using
        Environment.CurrentDirectory = Path.GetDirectoryName(File)
        Try
            Using zip As New TZipArchive(File)
                ' An empty target extracts into the current directory and creates the "sub" folder
                ' there.
                zip.ExtractFile("sub/b.bin", "")
            End Using
            Assert.Equal("b", System.IO.File.ReadAllText(Path.Combine("sub", "b.bin")))
        Finally
            Environment.CurrentDirectory = old
        End Try
    End Sub
End Class
