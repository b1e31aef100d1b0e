Imports System.IO
Imports meltalin
Imports lanmedor.ScriptEditor

' Jobs of the editor (004) through its own non-WPF classes; no test constructs a window.
' Each test runs in its own temporary working directory, as the editor uses relative paths.
Public Class EditorTests
    Implements IDisposable

    Private ReadOnly OldDir As String = Environment.CurrentDirectory
    ''' <summary>
    ''' GetRandomFileName gives each test instance its own folder, and xUnit builds a new instance
    ''' for every test, so New and Dispose bracket exactly one test.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' The current directory is process-wide, so relative paths such as "config\config.dnl" and
        ' "x.zip" used below resolve inside Dir.
        Environment.CurrentDirectory = Dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = OldDir
        ' The old directory is set back before Dir and every file a test wrote into it are removed
        ' recursively.
        Directory.Delete(Dir, True)
    End Sub

    ' What InitApplication sets for these classes: an empty storage and the settings.
    Private Sub InitGlobals()
        ' Fresh objects on each call keep values saved by an earlier test out of the shared
        ' GlobalModule fields.
        GlobalModule.Storage = New TDataNodeList
        GlobalModule.Config = New TConfig With {.ServerAcronym = "Local"}
    End Sub

    <EditorFact>
    Public Sub ScriptsAndListsSaveAndReopen()
        InitGlobals()
        Dim file As String = Path.Combine(Dir, "hello.ls")
        Dim list As New TScriptDataObjectList From {
            New TScriptDataObject With {.LocalPath = file, .Name = "hello", .Source = "WriteLine('Hello universe!');", .OpenIndex = 1},
            New TScriptDataObject With {.ScriptID = 7, .Name = "online: one", .Source = "WriteLine(7);", .OpenIndex = 0},
            New TScriptDataObject With {.Name = "Unnamed", .Source = "temp"}}
        ' The local and the online list are saved by separate calls, and each is loaded back below
        ' by the Load call with the same flag.
        list.Save(False)
        list.Save(True)
        ' The file holds exactly the Source text of the entry that has a LocalPath.
        Assert.Equal("WriteLine('Hello universe!');", CVert.BufferToString(System.IO.File.ReadAllBytes(file)))

        ' the next start: both lists come back with their open index, the temp script does not
        Dim local As New TScriptDataObjectList, online As New TScriptDataObjectList
        ' The third entry has neither LocalPath nor ScriptID, and the Single calls below show it
        ' does not come back.
        local.Load(False)
        online.Load(True)
        ' Single throws unless the list holds exactly one entry, so this also proves the "Unnamed"
        ' script was dropped. OpenIndex is compared as text so that all three values fit one
        ' String array.
        Assert.Equal({"hello", "1", file}, {local.Single.Name, CStr(local.Single.OpenIndex), local.Single.FullFileName})
        ' ItemByID finds the online entry by its ScriptID 7, and its Source comes back even though
        ' it never had a LocalPath.
        Assert.Equal({"online: one", "0", "WriteLine(7);"}, {online.ItemByID(7).Name, CStr(online.Single.OpenIndex), online.Single.Source})

        ' An object with only LocalPath set gets its Source from that file when Load is called.
        Dim opened As New TScriptDataObject With {.LocalPath = file}
        opened.Load()
        Assert.Equal("WriteLine('Hello universe!');", opened.Source)
    End Sub

    <EditorFact>
    Public Sub ListLoadSkipsMissingFilesAndTryAddKeepsOneEntryPerFile()
        InitGlobals()
        Dim gone As String = Path.Combine(Dir, "gone.ls")
        Dim kept As String = Path.Combine(Dir, "kept.ls")
        Dim list As New TScriptDataObjectList From {
            New TScriptDataObject With {.LocalPath = gone, .Name = "gone", .Source = "a"},
            New TScriptDataObject With {.LocalPath = kept, .Name = "kept", .Source = "b"}}
        list.Save(False)
        ' The saved list now names a file that no longer exists.
        System.IO.File.Delete(gone)

        Dim reopened As New TScriptDataObjectList
        ' Load leaves out the entry whose file is gone, so only kept remains; the Single calls
        ' below depend on that.
        reopened.Load(False)
        ' TryAdd with the LocalPath of an entry already in the list adds no second entry: the name
        ' is taken from the new object, while Source stays "b", as read from the file.
        reopened.TryAdd(New TScriptDataObject With {.LocalPath = kept, .Name = "renamed"})
        Assert.Equal("renamed", reopened.Single.Name)
        Assert.Equal("b", reopened.Single.Source)
    End Sub

    <EditorFact>
    Public Sub ConfigRoundTripsThroughStorageFile()
        InitGlobals()
        GlobalModule.Config.Username = "user"
        GlobalModule.Config.Password = "secret"
        ' Config.Save writes into GlobalModule.Storage and SaveStorage writes Storage to disk, so
        ' they must run in this order.
        GlobalModule.Config.Save()
        GlobalModule.SaveStorage()

        ' as InitApplication loads it at the next start
        GlobalModule.Storage = TDataNodeList.FromFile("config\config.dnl")
        ' The password is not kept as plain text in the storage, yet the TConfig loaded below gets
        ' "secret" back.
        Assert.NotEqual("secret", GlobalModule.Storage.GetValue("Password"))
        Dim loaded As New TConfig
        ' Load reads GlobalModule.Storage, which was just replaced by the file's contents, so the
        ' values really pass through the disk.
        loaded.Load()
        Assert.Equal({"Local", "user", "secret"}, {loaded.ServerAcronym, loaded.Username, loaded.Password})
    End Sub

    <EditorFact>
    Public Sub BackgroundCompileAndTokenAtOffset()
        InitGlobals()
        meltalin.scripting.ScriptLib.Init()
        Dim s As New TScript
        ' The dummy output takes whatever the script writes, so compiling needs no window.
        s.SetOutput(New TBackgroundCompiler.TDummyScriptOutput())
        s.Source = "if(1<2){" & vbCrLf & "WriteLine('Hello universe!');" & vbCrLf & "}"
        ' After formatting, the text still has three lines and the middle line is indented.
        s.FormatSource()
        s.Compile()
        s.WriteTokens()
        Assert.False(s.HasParseError)
        Dim lines As New TStringList
        lines.FromString(s.Source, vbCrLf)
        Assert.Equal(3, lines.Count)
        Assert.True(lines(1).StartsWith(" ") AndAlso lines(1).Trim() = "WriteLine('Hello universe!');", lines(1))

        ' as GetTokenAtCaret: the first token that matches the caret offset
        Dim offset As Integer = s.Source.IndexOf("WriteLine") + 3
        ' The offset points three characters into "WriteLine"; MatchOffset accepts that token
        ' because the offset lies inside it, even though it is not the start.
        Dim token = s.Tokens.First(Function(t) t.MatchOffset(offset))
        Assert.Equal("WriteLine", token.Value)
        ' Index is where the token starts, which is why it equals offset minus 3.
        Assert.Equal(offset - 3, token.Index)

        Dim bad As New TScript
        bad.SetOutput(New TBackgroundCompiler.TDummyScriptOutput())
        ' An assignment with nothing after "="; the error is reported through HasParseError rather
        ' than thrown out of Compile.
        bad.Source = "var x as Integer = ;"
        bad.Compile()
        Assert.True(bad.HasParseError)
    End Sub

    ''' <summary>
    ''' A plain Fact, because this test does not touch GlobalModule.
    ''' </summary>
    <Fact>
    Public Sub ZipPacksAndExtracts()
        System.IO.File.WriteAllText(Path.Combine(Dir, "readme.txt"), "alpha")
        System.IO.File.WriteAllText(Path.Combine(Dir, "lib.dll"), "beta")
        Using zip = lanmedor.ScriptEditor.TZipArchive.Create("x.zip")
            zip.BeginUpdate()
            zip.AddFile(Path.Combine(Dir, "readme.txt"))
            ' The second argument is the name inside the archive; it is given with backslashes,
            ' and GetFiles lists it with "/".
            zip.AddFile(Path.Combine(Dir, "lib.dll"), "system\lib\lib.dll")
            zip.EndUpdate()
        End Using

        Dim target As String = Path.Combine(Dir, "out")
        Using zip As New lanmedor.ScriptEditor.TZipArchive("x.zip")
            ' The entries are listed in the order they were added.
            Assert.Equal({"readme.txt", "system/lib/lib.dll"}, zip.GetFiles())
            For Each entry In zip.GetFiles()
                ' Extraction recreates the entry's folders under target, e.g.
                ' out\system\lib\lib.dll.
                zip.ExtractFile(entry, target)
            Next
        End Using
        Assert.Equal("alpha", System.IO.File.ReadAllText(Path.Combine(target, "readme.txt")))
        Assert.Equal("beta", System.IO.File.ReadAllText(Path.Combine(target, "system", "lib", "lib.dll")))
        ' a stored entry whose stream gives a few bytes a Read
        Using zip As New lanmedor.ScriptEditor.TZipArchive(MeltalinCollectionsTests.StoredZipInPieces("c.txt", "gamma, in pieces"))
            ' The source stream returns at most 4 bytes per Read, so the whole text arrives only
            ' if extraction keeps reading until the end.
            zip.ExtractFile("c.txt", target)
        End Using
        Assert.Equal("gamma, in pieces", System.IO.File.ReadAllText(Path.Combine(target, "c.txt")))
    End Sub

    ' The first start installs the libraries, meltalin among them, from the archive it extracts.
    <Fact>
    Public Sub ZipExtractsWithoutMeltalinBesideTheEditor()
        ' Everything beside the test assembly except files whose names start with "meltalin" is
        ' copied into Dir, which becomes the base folder of the new domain.
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not Path.GetFileName(file).StartsWith("meltalin") Then System.IO.File.Copy(file, Path.Combine(Dir, Path.GetFileName(file)))
        Next
        Using zip = lanmedor.ScriptEditor.TZipArchive.Create("x.zip")
            zip.BeginUpdate()
            ' The test assembly itself serves as the packed library; only its presence after
            ' extraction is checked.
            zip.AddFile("Tests.dll", "system\lib\a.dll")
            zip.EndUpdate()
        End Using
        ' Assemblies in the new domain are probed from Dir, which holds no meltalin files.
        Dim domain As AppDomain = AppDomain.CreateDomain("install", Nothing, New AppDomainSetup With {.ApplicationBase = Dir})
        Try
            ' The callback is Shared, so no instance of the test class has to cross into the other
            ' domain.
            domain.DoCallBack(AddressOf ExtractInstallZip)
        Finally
            ' Unloading in Finally removes the domain even if extraction throws.
            AppDomain.Unload(domain)
        End Try
        ' The relative "out" resolves against Dir inside the domain too, because the current
        ' directory is process-wide.
        Assert.True(System.IO.File.Exists(Path.Combine(Dir, "out", "system", "lib", "a.dll")))
    End Sub

    Private Shared Sub ExtractInstallZip()
        Using zip As New lanmedor.ScriptEditor.TZipArchive("x.zip")
            zip.ExtractFile("system/lib/a.dll", "out")
        End Using
    End Sub
End Class

''' <summary>
''' A test that goes through GlobalModule. GlobalModule's field MainForm is a TMainWin, a WPF Window:
''' where PresentationFramework cannot be loaded (Mono has none) the runtime cannot set up
''' GlobalModule's fields (MissingFieldException), so the test is skipped there.
''' </summary>
Public Class EditorFactAttribute
    Inherits FactAttribute
    Public Sub New()
        ' Type.GetType with an assembly-qualified name returns Nothing when it cannot load the
        ' type, so this check does not throw.
        If Type.GetType("System.Windows.Window, PresentationFramework, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35") Is Nothing Then
            ' A non-empty Skip makes xUnit report the test as skipped instead of running it.
            Skip = "PresentationFramework (WPF) is not available: GlobalModule.MainForm As TMainWin cannot be loaded"
        End If
    End Sub
End Class
