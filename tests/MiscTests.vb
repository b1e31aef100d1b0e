Imports System.IO
Imports System.Threading
Imports System.Xml
Imports meltalin
Imports meltalin.Reflect
Imports meltalin.Tree

' A plug-in class that TPlugIn loads from this test assembly's file.
Public Class SamplePlugIn
    ''' <summary>
    ''' ExecuteMain calls Main, and GetValue and SetValue reach this field by name inside the
    ''' plug-in domain.
    ''' </summary>
    Public Greeting As String = "Hello"
    Public Function Main(ByVal Name As String) As String
        ' The domain name in the answer shows which domain Main ran in; the test expects
        ' PlugInDomain.
        Return Greeting & " " & Name & " from " & AppDomain.CurrentDomain.FriendlyName
    End Function
End Class

''' <summary>
''' The private field and the property that exposes it both show up in ObjectToHashTable's result.
''' </summary>
Public Class SampleFields
    Public Name As String = "n"
    Public Count As Integer = 3
    Private Hidden As Boolean = True
    Public ReadOnly Property IsHidden As Boolean
        Get
            Return Hidden
        End Get
    End Property
End Class

Public Class SampleCache(Of T)
    ''' <summary>
    ''' The only field is shared and typed by T, so its size depends on the type argument: 4 for
    ''' Integer, none for the open type.
    ''' </summary>
    Public Shared Last As T
End Class

Public Class MiscTests
    <Fact>
    Public Sub TimerFiresAndThreadRunsAndStops()
        ' A one-shot timer fires once and reports itself stopped while its handler runs.
        Dim fired As New ManualResetEvent(False)
        ' The flag starts True, so a False afterwards can only come from the handler.
        Dim enabledInHandler As Boolean = True
        Dim timer As New TTimer(20, False)
        AddHandler timer.Elapsed, Sub(sender, e)
                                      enabledInHandler = timer.Enabled
                                      fired.Set()
                                  End Sub
        timer.Start()
        Assert.True(fired.WaitOne(5000))
        Assert.False(enabledInHandler)
        ' Started again by a handler that still runs, it fires once that handler has ended.
        Dim count As Integer = 0
        Dim again As New ManualResetEvent(False)
        ' Its handler restarts the timer while it is still running and then sleeps; the second
        ' firing must still come once the handler has ended.
        Dim rearmed As New TTimer(20, False)
        AddHandler rearmed.Elapsed, Sub(sender, e)
                                        ' Interlocked keeps the count right if the two firings run
                                        ' on different threads.
                                        If Interlocked.Increment(count) = 1 Then
                                            rearmed.Start()
                                            Thread.Sleep(100)
                                        Else
                                            again.Set()
                                        End If
                                    End Sub
        rearmed.Start()
        Assert.True(again.WaitOne(5000))

        ' A TThread runs its work until aborted, and Start builds a new thread once it has ended.
        Dim counter As Integer = 0
        Dim running As New AutoResetEvent(False)
        Dim worker As New TThread(Sub()
                                      Do
                                          Interlocked.Increment(counter)
                                          running.Set()
                                          Thread.Sleep(5)
                                      Loop
                                  End Sub)
        For round = 1 To 2
            worker.Start()
            Assert.True(running.WaitOne(5000))
            ' The thread is taken before Abort so that the Join waits on this round's thread; in
            ' the second round Start must have built a new one.
            Dim first = worker.Thread
            worker.Abort()
            Assert.True(first.Join(5000))
        Next
        Dim stopped = counter
        Thread.Sleep(50)
        ' An unchanged counter after 50 ms shows that no worker thread is still running.
        Assert.Equal(stopped, counter)
    End Sub

    <Fact>
    Public Sub TreesWriteTheirNodes()
        ' XML menu tree: one level below the root; a node with children names its source.
        Dim menu As New TXMLMenuTree
        Dim a As New TXMLMenuNode(menu.RootNode)
        a.Data.caption = "A" : a.Data.XMLSource = "a.xml" : a.Data.URL = "a.htm"
        Dim a1 As New TXMLMenuNode(a)
        a1.Data.caption = "A1"
        Dim b As New TXMLMenuNode(menu.RootNode)
        b.Data.caption = "B"
        Dim doc As New XmlDocument
        ' With depth 1 only A and B are written; A has a child, so its source goes into src, while
        ' B has none and gets no src.
        doc.LoadXml(New TXMLMenuNodeParser(menu.RootNode).ParseXMLLoadChilds(menu.RootNode, 1))
        Assert.Equal("<tree><tree text=""A"" url=""a.htm"" src=""a.xml"" /><tree text=""B"" /></tree>", doc.DocumentElement.OuterXml)

        ' XML load tree: the whole tree from the root, without a depth limit and so without sources.
        Dim load As New TXMLLoadTree
        load.RootNode.Data.Caption = "R"
        Dim c As New TXMLLoadNode(load.RootNode)
        c.Data.Caption = "C" : c.Data.canDrag = True : c.Data.XMLSource = "c.xml"
        Dim c1 As New TXMLLoadNode(c)
        c1.Data.Caption = "C1" : c1.Data.PopupMenuID = 4
        ' Depth -1 writes the whole tree, and the root itself becomes the first tree element under
        ' the outer one, hence the XPath paths below.
        doc.LoadXml(New TXMLLoadNodeParser(load.RootNode).ParseXMLLoad(load.RootNode, -1))
        Assert.Equal("R", doc.SelectSingleNode("/tree/tree/@text").Value)
        Assert.Equal("1", doc.SelectSingleNode("/tree/tree/tree[@text='C']/@canDrag").Value)
        Assert.Equal("4", doc.SelectSingleNode("/tree/tree/tree/tree[@text='C1']/@PopupMenuID").Value)
        Assert.Null(doc.SelectSingleNode("//@src"))
        ' A removed node leaves the tree with its children and can be added under another node.
        menu.RootNode.Remove(a)
        ' Count includes the root: removing A with A1 leaves root and B, 2; adding A back under B
        ' gives 4.
        Assert.Equal(2, menu.Count)
        Assert.False(a.HasParent)
        b.Add(a)
        Assert.Equal(4, menu.Count)

        ' HTML tree menu: every node's caption, children inside their parent's DIV, open or closed.
        Dim html As New THTMLTree
        Dim h As New THTMLNode(html.RootNode)
        h.Data.Caption = "Alpha" : h.Data.Open = True
        Dim h1 As New THTMLNode(h)
        h1.Data.Caption = "Alpha-1" : h1.Data.URL = "x.htm?a&b"
        Dim h2 As New THTMLNode(html.RootNode)
        h2.Data.Caption = "Beta <i>"
        Dim s = New THTMLNodeParser(html.RootNode).ParseHTML()
        ' An open node's DIV has an empty DISPLAY value; the closed h2 gets DISPLAY none below.
        Dim openDiv = s.IndexOf("<DIV id=TRNA_div" & h.ID & " style=""DISPLAY: "">")
        Assert.True(openDiv > s.IndexOf("Alpha<br>"))
        Assert.True(s.IndexOf("Alpha-1</a>") > openDiv)
        ' The ampersand in the URL is escaped inside the attribute, and the caption's angle
        ' brackets are escaped below.
        Assert.Contains("href=""x.htm?a&amp;b""", s)
        Assert.True(s.IndexOf("Beta &lt;i&gt;<br>") > s.IndexOf("Alpha-1</a>"))
        Assert.Contains("<DIV id=TRNA_div" & h2.ID & " style=""DISPLAY: none"">", s)
    End Sub

    <Fact>
    Public Sub LogFileSplitsAndArgumentsAndTextWidth()
        Dim dir = Path.Combine(Path.GetTempPath(), "meltalin-log-" & Guid.NewGuid.ToString("N"))
        Try
            ' Without time stamps each line is exactly its text and CRLF; the limit of 20 fits the
            ' result below: 13 + 14 characters go in, and only the third line starts a new
            ' app.log.
            Dim log As New TLogFile(Path.Combine(dir, "app.log"), 20)
            log.EnableTimeStamp = False
            log.WriteLine("first entry")
            log.WriteLine("second entry")
            log.WriteLine("third")
            log.Close()
            Dim files = Directory.GetFiles(dir)
            Assert.Equal(2, files.Length)
            Dim older = files.Single(Function(f) Path.GetFileName(f) <> "app.log")
            ' The moved-out file gets the base name plus a timestamp to the second.
            Assert.Matches("^app_\d{4}_\d\d_\d\d__\d\d-\d\d-\d\d\.log$", Path.GetFileName(older))
            Assert.Equal("first entry" & vbCrLf & "second entry" & vbCrLf, File.ReadAllText(older))
            Assert.Equal("third" & vbCrLf, File.ReadAllText(Path.Combine(dir, "app.log")))
            ' A second split within the same second adds to the file of that second.
            log.Open()
            log.WriteLine("fourth entry")
            log.WriteLine("fifth")
            log.Close()
            Assert.Equal("first entry" & vbCrLf & "second entry" & vbCrLf & "third" & vbCrLf & "fourth entry" & vbCrLf,
                         String.Concat(Directory.GetFiles(dir, "app_*").OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f))))
            Assert.Equal("fifth" & vbCrLf, File.ReadAllText(Path.Combine(dir, "app.log")))
            ' A bare file name opens in the current folder.
            Dim cwd = Environment.CurrentDirectory
            ' The working folder is changed only for the bare file name and restored in Finally,
            ' before the file is checked.
            Environment.CurrentDirectory = dir
            Try
                Dim bare As New TLogFile("bare.log") : bare.Close()
            Finally
                Environment.CurrentDirectory = cwd
            End Try
            Assert.True(File.Exists(Path.Combine(dir, "bare.log")))
        Finally
            ' Deleting the temporary folder also removes every split file and bare.log.
            Directory.Delete(dir, True)
        End Try

        ' A value comes after "=", after ":" in quotes, or as the next argument; a switch with no
        ' value gives True, and a value like C:\... or a URL is not taken for a switch.
        Dim args As New TCommandLineArguments(New String() {"-name=Bob", "/out", "file.txt", "--verbose", "-q:'a b'", "/file", "C:\temp\x.txt", "-url", "http://h/x"})
        Assert.Equal("Bob", args("name"))
        Assert.Equal("file.txt", args("out"))
        Assert.Equal(True, args("verbose"))
        Assert.Equal("a b", args("q"))
        Assert.Equal("C:\temp\x.txt", args("file"))
        Assert.Equal("http://h/x", args("url"))
        Assert.Null(args("missing"))
        Assert.Equal("&lt; means <", HttpUtil.HtmlDecode(HttpUtil.HtmlEncode("&lt; means <")))
        ' Backslash, newline, apostrophe and the closing script tag are each escaped for use
        ' inside a script string.
        Assert.Equal("C:\\dir\\\nit&#39;s<\/script>", HttpUtil.JsString("C:\dir\" & vbLf & "it's</script>"))
        Dim culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal(New Object() {"1.50", "-2e3", "1.5", "1234.5", "31", "0"},
                         Array.ConvertAll(New String() {"1.50", "-2e3", "1,5", "1.234,5", "&H1F", "x"}, Function(t) HttpUtil.JsNumber(t)))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try

        Dim narrow = TTextWidth.GetWidth("ii", "DejaVu Sans", "12", 400)
        Dim wide = TTextWidth.GetWidth("ii WWW ii", "DejaVu Sans", "12", 400)
        Assert.True(narrow.X > 0)
        ' Only the relation of the two widths is checked, not a pixel value.
        Assert.True(wide.X > narrow.X)
        ' an empty color text gives the default color
        Assert.Equal(0, meltalinFunctions.GetColorFromExpression("").ToArgb())
    End Sub

    <Fact>
    Public Sub PlugInAndFieldsByName()
        ' Under Mono a domain created without a setup starts in the runner's folder, not in the one
        ' of meltalin.dll, so the test gives TPlugIn a domain based there.
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(TPlugIn).Assembly.Location)}
        Dim domain = AppDomain.CreateDomain("PlugInDomain", Nothing, setup)
        ' TPlugIn uses the domain it is given, which holds the plug-in until Unload in Finally.
        Dim plugIn As New TPlugIn(domain)
        Try
            Dim instance As IPlugInInstance = plugIn.CreateInstance(GetType(SamplePlugIn).Assembly.Location, GetType(SamplePlugIn).FullName, Nothing)
            Assert.Equal("Hello you from PlugInDomain", instance.ExecuteMain(New Object() {"you"}))
            Assert.Equal("Hello", instance.GetValue("Greeting", Nothing))
            instance.SetValue("Greeting", New Object() {"Hi"})
            Assert.Equal("Hi", instance.GetValue("Greeting", Nothing))
        Finally
            plugIn.Unload()
        End Try

        Dim obj As New SampleFields
        Dim values = ObjectConverter.ObjectToHashTable(obj)
        Assert.Equal("n", values("Name"))
        Assert.Equal(3, values("Count"))
        Assert.Equal(True, values("Hidden"))
        Assert.Equal(True, values("IsHidden"))
        ' TMemberField finds the public field Count by name and sets it on the given instance.
        Dim field As New TMemberField(GetType(SampleFields), "Count")
        field.SetValue(obj, 5)
        Assert.Equal(5, obj.Count)

        ' An open generic type's static fields hold no value: only a closed type counts them.
        Assert.Equal(0, New TObjectSize().GetSizeOfType(GetType(SampleCache(Of ))))
        ' Of the closed type, the only field, an Integer, counts 4.
        Assert.Equal(4, New TObjectSize().GetSizeOfType(GetType(SampleCache(Of Integer))))
        ' A filtered object counts as a reference: 8 + (8 + 10 + 4 + 1) + 4.
        Dim sizer As New TObjectSize With {.MaxLevel = 2}
        Dim skipped As New SampleFields
        sizer.AddFilterObject(skipped)
        Assert.Equal(35, sizer.GetSize(New Object() {New SampleFields, skipped}))
    End Sub
End Class
