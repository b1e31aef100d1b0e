Imports System.CodeDom.Compiler
Imports meltalin
Imports lanmedor.ScriptClient

Public Module GlobalModule
    Public MainForm As TMainWin
    Public EditorClient As TScriptClient
    Public Auth As TAuthentification
    Public CommandLineArgs As TCommandLineArguments
    Public Config As TConfig
    Private _ScriptDataObjectList As New TScriptDataObjectList
    Public ScriptDataObjectListOnline As New TScriptDataObjectList
    Public ScriptDataObjectListLocal As New TScriptDataObjectList
    Public ScriptDataObjectListTemp As New TScriptDataObjectList
    Public IsDebug As Boolean = False
    Public Storage As New TDataNodeList
    Public App As New TApp

    Public ReadOnly Property ScriptDataObjectList As TScriptDataObjectList
        Get
            Return _ScriptDataObjectList
        End Get
    End Property

    ''' <summary>
    ''' Called by the main window before it loads: folders, stored settings, login, clients,
    ''' the script library and the script lists.
    ''' </summary>
    Public Sub InitApplication()
        ' Creates the working folders relative to the current directory; CreateDirectory leaves
        ' existing folders alone, and the cache, script and temp paths used further down all
        ' assume these folders exist.
        For Each dir As String In New String() {"config", "cache", "cache\scripts", "temp"}
            System.IO.Directory.CreateDirectory(dir)
        Next
        ' Stored settings must be in Storage before Config.Load reads from it; without a config
        ' file Storage stays an empty list and every setting falls back to its default.
        If System.IO.File.Exists("config\config.dnl") Then Storage = TDataNodeList.FromFile("config\config.dnl")
        CommandLineArgs = New TCommandLineArguments(Environment.GetCommandLineArgs())
        ' The debug flag is set before Config is created so that ServerUrl already picks the debug
        ' fallback address when host or path are missing.
        IsDebug = CommandLineArgs("debug") IsNot Nothing
        Config = New TConfig
        Config.Load()
        Auth = New TAuthentification
        Auth.ServerUrl = Config.ServerUrl
        Auth.Username = Config.Username
        Auth.Password = Config.Password
        EditorClient = New TScriptClient(Auth)
        ' AddressOf binds to the MainForm instance that exists at this moment, so MainForm has to
        ' be assigned before InitApplication runs.
        EditorClient.OnOutputAvailable = AddressOf MainForm.OnOutPutAvailable
        meltalin.scripting.ScriptLib.Init()
        ' Passing True reuses the cached script lists and only contacts the server when no online
        ' scripts were cached.
        LoadScripts(True)
    End Sub

    ''' <summary>
    ''' Loads the local list from cache\LocalScritps.dnl and the online list from the per-server
    ''' index. With LoadFromCache False the server is always queried; with True only an empty online
    ''' list triggers the download, for example on the first start with a new server acronym. The
    ''' combined list is rebuilt last so it reflects the downloaded items.
    ''' </summary>
    Public Sub LoadScripts(ByVal LoadFromCache As Boolean)
        ScriptDataObjectListLocal.Load(False)
        ScriptDataObjectListOnline.Load(True)
        If Not LoadFromCache OrElse ScriptDataObjectListOnline.Count = 0 Then DownloadScritps()
        UpdateScriptListCollection()
    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated calls from duplicating entries. The combined list holds the
    ''' same objects as the three source lists, in the order local, online, temp.
    ''' </summary>
    Public Sub UpdateScriptListCollection()
        ScriptDataObjectList.Clear()
        ScriptDataObjectList.AddRange(ScriptDataObjectListLocal)
        ScriptDataObjectList.AddRange(ScriptDataObjectListOnline)
        ScriptDataObjectList.AddRange(ScriptDataObjectListTemp)
    End Sub

    Public Sub SaveStorage()
        ' Writes all of Storage, including values put there by TConfig.Save and
        ' SaveWindowPosition, so those are only kept on disk after this call.
        StringSaveToFileSecure("config\config.dnl", Storage.ToString(True))
    End Sub

    Public Sub SaveWindowPosition(ByVal Win As System.Windows.Window)
        ' One node per window, keyed by the window's Name, so windows sharing a Name overwrite
        ' each other's saved position. WindowState is stored as its integer value.
        Dim node As TDataNode = Storage.CreateNode("WindowsPositions." & Win.Name)
        node.Items.CreateNode("x").Value = CStr(Win.Left)
        node.Items.CreateNode("y").Value = CStr(Win.Top)
        node.Items.CreateNode("width").Value = CStr(Win.Width)
        node.Items.CreateNode("height").Value = CStr(Win.Height)
        node.Items.CreateNode("state").Value = CStr(CInt(Win.WindowState))
    End Sub

    Public Sub LoadWindowPosition(ByVal Win As System.Windows.Window)
        ' Without a saved node the window keeps its current placement; a missing sub-key falls
        ' back to the window's current value for that item alone.
        Dim node As TDataNode = Storage.FindNode("WindowsPositions." & Win.Name)
        If node IsNot Nothing Then
            Win.Left = CDbl(node.Items.GetValue("x", CStr(Win.Left)))
            Win.Top = CDbl(node.Items.GetValue("y", CStr(Win.Top)))
            Win.Width = CDbl(node.Items.GetValue("width", CStr(Win.Width)))
            Win.Height = CDbl(node.Items.GetValue("height", CStr(Win.Height)))
            Win.WindowState = CType(CInt(node.Items.GetValue("state", CStr(CInt(Win.WindowState)))), System.Windows.WindowState)
        End If
    End Sub

    ''' <summary>
    ''' Shows the output window first so that any error written in the Catch block is visible. Each
    ''' server entry is keyed by script ID: known IDs are updated in place, unknown ones are added
    ''' to the online list. An entry with empty code leaves Source and Name of the item unchanged.
    ''' Setting Source marks the item as modified, so a later save writes it to the cache.
    ''' </summary>
    Public Sub DownloadScritps()
        Try
            OutputWindow.Current.Show()
            OutputWindow.Current.BringIntoView()
            Dim result As TExecuteResult = EditorClient.InvokeMethod("GetScripts")
            If result IsNot Nothing Then
                Dim scripts As TDataNodeList = result.CustomResult
                For Each node As TDataNode In scripts.Values
                    ' A non-numeric key throws here; the Catch writes it out in red and the loop
                    ' stops, keeping the items processed so far.
                    Dim id As Integer = CInt(node.Key)
                    Dim script As TScriptDataObject = ScriptDataObjectListOnline.ItemByID(id)
                    If script Is Nothing Then
                        script = New TScriptDataObject
                        script.ScriptID = id
                        ScriptDataObjectListOnline.Add(script)
                    End If
                    Dim code As String = node("code").Value
                    If code <> "" Then
                        script.Source = code
                        script.Name = node("name").Value
                    End If
                Next
            End If
        Catch ex As Exception
            OutputWindow.Current.WriteLine(ex.ToString, System.Windows.Media.Colors.Red, False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the System.Drawing color from the expression into a WPF color, keeping the alpha
    ''' channel.
    ''' </summary>
    Public Function GetColor(ByVal Expression As String) As System.Windows.Media.Color
        Dim c As System.Drawing.Color = GetColorFromExpression(Expression)
        Return System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function

    Public Sub ShowException(ByVal ex As Exception)
        MsgBox(ex.ToString, MsgBoxStyle.Critical, ex.Message)
    End Sub
End Module

''' <summary>
''' Builds the script class assembly: source fetched from the server is compiled into temp, moved
''' into cache and loaded from there.
''' </summary>
Public Class TApp
    Public LastCompilerResult As CompilerResults

    Public Sub DownloadClientAssembly(ByVal LoadFromCache As Boolean)
        ' With LoadFromCache, a DLL in either cache or temp is enough to skip the download,
        ' because LoadClientAssembly promotes a temp DLL into cache.
        If LoadFromCache AndAlso (System.IO.File.Exists("cache\lanmedor.ScriptEditor.ScriptClasses.dll") OrElse System.IO.File.Exists("temp\lanmedor.ScriptEditor.ScriptClasses.dll")) Then Return

        Dim win As New UpdateWin
        win.tbStatus.Text = "Downloading type definitions..."
        win.Show()
        ' Lets the status window paint before the blocking server request starts.
        My.Application.DoEvents()
        Try
            Using request As TRequest = EditorClient.CreateRequest("GetScriptClasses")
                Dim response As TExecuteResult = request.GetResponse()
                If response.OK Then
                    Dim code As String = CStr(response.Result)
                    Dim lines As New TStringList
                    lines.FromString(code, vbCrLf)
                    ' MakeFile puts the Imports lines in front of the downloaded code; only real
                    ' errors are listed in the output window, warnings are dropped.
                    Dim results As CompilerResults = CompileAssembly(MakeFile(lines))
                    If results.Errors.Count <> 0 Then
                        Dim errors As New TStringList
                        For Each err As CompilerError In results.Errors
                            If Not err.IsWarning Then errors.Add(err.ToString)
                        Next
                        OutputWindow.Current.WriteLine(errors.ToString(vbCrLf))
                    End If
                End If
            End Using
        Finally
            ' Closes the status window even when the request or the compile throws; the exception
            ' itself still reaches the caller.
            win.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Downloads only if neither DLL exists, then moves a freshly compiled temp DLL over the cached
    ''' one. Assembly.LoadFile needs an absolute path, so the current directory is prefixed.
    ''' </summary>
    Public Sub LoadClientAssembly()
        DownloadClientAssembly(True)
        If System.IO.File.Exists("temp\lanmedor.ScriptEditor.ScriptClasses.dll") Then
            If System.IO.File.Exists("cache\lanmedor.ScriptEditor.ScriptClasses.dll") Then System.IO.File.Delete("cache\lanmedor.ScriptEditor.ScriptClasses.dll")
            System.IO.File.Move("temp\lanmedor.ScriptEditor.ScriptClasses.dll", "cache\lanmedor.ScriptEditor.ScriptClasses.dll")
        End If
        If System.IO.File.Exists("cache\lanmedor.ScriptEditor.ScriptClasses.dll") Then ScriptClassesAssembly = System.Reflection.Assembly.LoadFile(Environment.CurrentDirectory & "\cache\lanmedor.ScriptEditor.ScriptClasses.dll")
    End Sub

    Public Property ScriptClassesAssembly As System.Reflection.Assembly

    ''' <summary>
    ''' With two code lines the result has eleven Imports lines, one blank line and the two code
    ''' lines, fourteen in all.
    ''' </summary>
    Public Function MakeFile(ByVal Code As TStringList) As TStringList
        Dim result As New TStringList
        For Each imp As String In GetImports()
            result.Add("Imports " & imp)
        Next
        result.Add("")
        result.AddRange(Code)
        Return result
    End Function

    Public Function CompileAssembly(ByVal Code As TStringList) As CompilerResults
        Using provider As New VBCodeProvider
            Dim compiler As ICodeCompiler = provider.CreateCompiler()
            Dim params As New CompilerParameters(GetReferencedAssemblies())
            params.GenerateInMemory = False
            ' Removing the old output first means a failed compile leaves no temp DLL that
            ' LoadClientAssembly would move into cache.
            If System.IO.File.Exists("temp\lanmedor.ScriptEditor.ScriptClasses.dll") Then System.IO.File.Delete("temp\lanmedor.ScriptEditor.ScriptClasses.dll")
            params.OutputAssembly = "temp\lanmedor.ScriptEditor.ScriptClasses"
            params.IncludeDebugInformation = False
            Dim source As String = Code.ToString(vbCrLf)
            ' The full generated source is kept in temp\ScriptClasses.vb so compile errors can be
            ' matched to lines.
            StringSaveToFile("temp\ScriptClasses.vb", source)
            Dim results As CompilerResults = compiler.CompileAssemblyFromSource(params, source)
            ' Errors also holds warnings, so LastCompilerResult is only replaced by a result with
            ' no entries at all.
            If results.Errors.Count = 0 Then LastCompilerResult = results
            Return results
        End Using
    End Function

    Private Function GetImports() As String()
        Dim list As New TStringList
        list.Add("System")
        list.Add("System.Collections")
        list.Add("System.Xml")
        list.Add("System.Text")
        list.Add("meltalin")
        list.Add("meltalin.db")
        list.Add("meltalin.CVert")
        list.Add("meltalin.csharp")
        list.Add("System.Data")
        list.Add("Microsoft.VisualBasic")
        list.Add("meltalin.Scripting.Types")
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Each reference is the file location of the assembly that defines the given type, so the
    ''' generated code compiles against the same assemblies the editor has loaded.
    ''' </summary>
    Private Function GetReferencedAssemblies() As String()
        Dim list As New TStringList
        AddReferencedAssembly(list, GetType(Exception))
        AddReferencedAssembly(list, GetType(ArrayList))
        AddReferencedAssembly(list, GetType(THashTable))
        AddReferencedAssembly(list, GetType(DataRow))
        AddReferencedAssembly(list, GetType(System.Xml.XmlNode))
        AddReferencedAssembly(list, GetType(meltalin.scripting.TCodeCompiler))
        Return list.ToArray
    End Function

    Public Sub AddReferencedAssembly(ByVal st As TStringList, ByVal AssemblyByType As Type)
        st.Add(AssemblyByType.Assembly.Location)
    End Sub
End Class

''' <summary>
''' Settings live in the global Storage: Load reads them, Save writes them back, and SaveStorage has
''' to follow Save to reach the disk.
''' </summary>
Public Class TConfig
    Public Property ServerAcronym As String
    Public Property Username As String
    Public Property Password As String
    Public Property HttpHost As String
    Public Property HttpPath As String
    Public Property ServerID As Integer

    ''' <summary>
    ''' If host or path is empty, a fixed address is used, chosen by IsDebug. Otherwise the path is
    ''' placed between the host and "ws/wsScriptClient.aspx", so it needs a leading and a trailing
    ''' slash.
    ''' </summary>
    Public ReadOnly Property ServerUrl As String
        Get
            If IsDebug Then
                If HttpHost = "" OrElse HttpPath = "" Then Return "http://localhost/lanmedor.game/ws/wsScriptClient.aspx"
            Else
                If HttpHost = "" OrElse HttpPath = "" Then Return "http://game.example/ws/wsScriptClient.aspx"
            End If
            Return "http://" & HttpHost & HttpPath & "ws/wsScriptClient.aspx"
        End Get
    End Property

    Public Sub Load()
        ServerAcronym = CStr(Storage.GetValue("Server", ""))
        Username = CStr(Storage.GetValue("Username", ""))
        Password = CStr(Storage.GetValue("Password", ""))
        HttpHost = CStr(Storage.GetValue("HttpHost", ""))
        HttpPath = CStr(Storage.GetValue("HttpPath", ""))
        ' A missing ServerID becomes -1.
        ServerID = CInt(Storage.GetValue("ServerID", CStr(-1)))
        ' The password is stored encrypted; this overwrites the raw value assigned above with its
        ' decrypted form.
        Password = TAuthentification.DeCrypt(CStr(Storage.GetValue("Password", "")))
    End Sub

    Public Sub Save()
        Storage.SetValue("Server", ServerAcronym, "", True)
        Storage.SetValue("Username", Username, "", True)
        ' Encrypted before storing, the reverse of DeCrypt in Load.
        Storage.SetValue("Password", TAuthentification.EnCrypt(Password), "", True)
        Storage.SetValue("HttpHost", HttpHost, "", True)
        Storage.SetValue("HttpPath", HttpPath, "", True)
        Storage.SetValue("ServerID", CStr(ServerID), "", True)
    End Sub
End Class
