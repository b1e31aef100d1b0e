' Wraps a script record held in a data row and turns its source into runnable code. Source is
' tokenized into a TCodeTokenFile, which is cached in a shared table keyed by ScriptID, and the
' compiled TScriptCode is stored on that token file so instances with the same ScriptID reuse it.
' The expected order is EnsureCompiled (tokenize, declare variables, compile) followed by context
' creation in InitScript, which the Parameter indexer triggers on demand. A thread-static Current
' pointer, chained through each instance's _OldCurrent, marks which script is executing on the
' thread. Include bookkeeping lives in TScriptIncludeItemList and TstneCodeTokenFileState, and
' TEditorScriptOutput forwards script output as bytes to the main form.
Imports meltalin.scripting.Tokenizer
Imports meltalin.scripting

Public Class TScript
    ''' <summary>
    ''' Backing record for every persisted property below; each property reads or writes one named
    ''' column and relies on implicit conversion from the column's Object value.
    ''' </summary>
    Protected Row As meltalin.db.IDataRowRecord
    Private _Output As TScriptOutput
    Private _ConfigTokens As TCodeToken()
    Private _TokenFile As TCodeTokenFile
    ''' <summary>
    ''' Set from the tokenizer's HasError only when GetTokenFile runs on this instance; a token file
    ''' taken from CodeHash leaves it at its previous value, False by default. CreateCode folds it
    ''' into HasParseError.
    ''' </summary>
    Protected __TokenError As Boolean = False
    Private _TokensIncluded As TCodeToken()
    Public RequestCustomArguments As IDictionary

    Property ExtensionEnabledInternal() As Boolean
        Get
            Return Row("script_extension_enabled")
        End Get
        Set(ByVal value As Boolean)
            Row("script_extension_enabled") = value
        End Set
    End Property

    Property RefScriptID() As Integer
        Get
            Return Row("script_ref_script_id")
        End Get
        Set(ByVal value As Integer)
            Row("script_ref_script_id") = value
        End Set
    End Property

    Property RefName() As String
        Get
            Return Row("script_ref_name")
        End Get
        Set(ByVal value As String)
            Row("script_ref_name") = value
        End Set
    End Property

    Property RefUserID() As Integer
        Get
            Return Row("script_ref_user_id")
        End Get
        Set(ByVal value As Integer)
            Row("script_ref_user_id") = value
        End Set
    End Property

    Property RefServerID() As Integer
        Get
            Return Row("script_ref_server_id")
        End Get
        Set(ByVal value As Integer)
            Row("script_ref_server_id") = value
        End Set
    End Property

    Property IsPublic() As Boolean
        Get
            Return Row("script_is_public")
        End Get
        Set(ByVal value As Boolean)
            Row("script_is_public") = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances and guarded by its SyncRoot: maps ScriptID to the tokenized
    ''' TCodeTokenFile, so every instance for one script sees the same token file and the compiled
    ''' code stored on it.
    ''' </summary>
    Private Shared CodeHash As New Hashtable

    Public Sub New()
        ' Starts from a dynamic record over an empty Hashtable; callers fill the columns through
        ' the properties.
        Me.New(meltalin.db.TDataRowRecordDynamic.Create(New Hashtable))
    End Sub

    ''' <summary>
    ''' Rebuilds Source by concatenating each token's Value in order; assigning Source also removes
    ''' this ScriptID from CodeHash.
    ''' </summary>
    Public Sub WriteTokens()
        Dim tmp As New meltalin.TStringObject
        For Each t As meltalin.scripting.Tokenizer.TCodeToken In TokenFile.Tokens
            tmp.Add(t.Value)
        Next
        Source = tmp.ToString
    End Sub

    Public Shared Function GetByName(ByVal OwnerID As Integer, ByVal Name As String) As TScript

    End Function

    Public Shared Function GetByRef(ByVal OwnerID As Integer, _
                                   ByVal RefServerID As Integer, _
                                   ByVal RefUserID As Integer, _
                                   ByVal RefName As String, _
                                   ByVal RefScriptID As Integer) As TScript

    End Function

    Public ReadOnly Property DataRow() As meltalin.db.IDataRowRecord
        Get
            Return Row
        End Get
    End Property

    Protected Sub New(ByVal Row As meltalin.db.IDataRowRecord)

        Me.Row = meltalin.meltalinFunctions.CheckRowIsNothingException(Row)

    End Sub

    Public ReadOnly Property ScriptID() As Integer
        Get
            Return Row("script_id")
        End Get
    End Property
    Property UserID() As Integer
        Get
            Return Row("script_user_id")
        End Get
        Set(ByVal value As Integer)
            Row("script_user_id") = value
        End Set
    End Property
    Property HtmlName() As String
        Get
            Return Row("script_name")
        End Get
        Set(ByVal value As String)
            Row("script_name") = value
        End Set
    End Property

    Property Source() As String
        Get
            Return Row("script_source")
        End Get
        Set(ByVal value As String)
            Row("script_source") = value
            ' Dropping the shared entry makes the next GetCachedTokenFile call re-tokenize; this
            ' instance's own _TokenFile field is not cleared here, which Compile and FormatSource
            ' do.
            DeleteCachedTokenFile()
        End Set
    End Property

    Property ConfigSource() As String
        Get
            Return Row("script_config_source")
        End Get
        Set(ByVal value As String)
            Row("script_config_source") = value
        End Set
    End Property

    Property Description() As String
        Get
            Return Row("script_description")
        End Get
        Set(ByVal value As String)
            Row("script_description") = value
        End Set
    End Property

    Property HasParseError() As Boolean
        Get
            Return Row("script_parse_error")
        End Get
        Set(ByVal value As Boolean)
            Row("script_parse_error") = value
        End Set
    End Property

    ''' <summary>
    ''' Shares the script_user_id column with UserID, so setting either changes both.
    ''' </summary>
    Property OwnerID() As Integer
        Get
            Return Row("script_user_id")
        End Get
        Set(ByVal value As Integer)
            Row("script_user_id") = value
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return HtmlName
        End Get
    End Property

    ''' <summary>
    ''' Compiles at most once per token file: the result is stored on TokenFile.Code, which is
    ''' shared through CodeHash, until DeleteCachedCode clears it.
    ''' </summary>
    Protected Function GetCachedCode() As meltalin.scripting.TScriptCode
        If TokenFile.Code Is Nothing Then
            TokenFile.Code = CreateCode()
        End If
        Return TokenFile.Code
    End Function

    ''' <summary>
    ''' Looks up ScriptID under the CodeHash lock and tokenizes only when the key is absent, storing
    ''' the new file before returning it. A key present with a Nothing value returns Nothing without
    ''' tokenizing, and a Nothing result from GetTokenFile is not stored.
    ''' </summary>
    Protected Overridable Function GetCachedTokenFile() As TCodeTokenFile
        SyncLock CodeHash.SyncRoot
            Dim code As TCodeTokenFile = CodeHash.Item(ScriptID)
            ' For ScriptID 7 not yet in the table, the second lookup is still Nothing,
            ' GetTokenFile(Nothing) builds the file and it is stored under 7; a later call finds
            ' it at the first lookup and skips this block.
            If code Is Nothing AndAlso Not CodeHash.ContainsKey(ScriptID) Then
                code = CodeHash.Item(ScriptID)
                If Not code Is Nothing Then
                    Return code
                End If
                code = GetTokenFile(Nothing)

                If code Is Nothing Then
                    Return Nothing
                End If

                CodeHash.Item(ScriptID) = code
            End If
            Return code
        End SyncLock
    End Function

    Protected Sub DeleteCachedCode()
        TokenFile.Code = Nothing
    End Sub

    Protected Sub DeleteCachedTokenFile()
        SyncLock CodeHash.SyncRoot
            CodeHash.Remove(ScriptID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Requires Code to be compiled already, since it is passed to the context constructor. Init
    ''' runs with this script as Current so code executed during initialization sees it, and the
    ''' Finally restores the previous Current even if Init throws.
    ''' </summary>
    Protected Function CreateContext() As meltalin.scripting.TScriptContext
        Dim ctx As New meltalin.scripting.TScriptContext(Code, Output)
        SetCurrent()
        Try
            ctx.Init
        Finally
            DetachCurrent()
        End Try
        Return ctx
    End Function


    Public ReadOnly Property Output() As meltalin.scripting.TScriptOutput
        Get

            ' Created on first read unless SetOutput supplied an output first.
            If _Output Is Nothing Then
                _Output = New TEditorScriptOutput
            End If
            Return _Output
        End Get
    End Property

    ''' <summary>
    ''' Builds a string key from the id, e.g. ScriptID 42 gives "S42".
    ''' </summary>
    Public ReadOnly Property LockKey() As String
        Get
            Return "S" & ScriptID
        End Get
    End Property

    ''' <summary>
    ''' -1 in script_ref_user_id marks a script that is not a reference; any other value, including
    ''' 0, counts as referenced.
    ''' </summary>
    Public ReadOnly Property IsReferenced() As Boolean
        Get
            Return RefUserID <> -1
        End Get
    End Property

    Public Function GetIncludeSource(ByVal Name As String, ByVal TokenFile As meltalin.scripting.Tokenizer.TCodeTokenFile) As meltalin.scripting.Tokenizer.TCodeToken()
        Return Nothing
    End Function

    ''' <summary>
    ''' Reformats both sources with one formatter; the Source setter drops the shared cache entry
    ''' and clearing _TokenFile makes the next TokenFile access reload, so tokens and code follow
    ''' the formatted text.
    ''' </summary>
    Public Sub FormatSource()
        Dim f As New meltalin.scripting.TFormatScriptSource
        Source = f.Format(Source)
        ConfigSource = f.Format(ConfigSource)
        _TokensIncluded = Nothing
        _TokenFile = Nothing
    End Sub

    ''' <summary>
    ''' Reads through TokenFile, so it triggers tokenizing on first access; IncludedFiles, HasConfig
    ''' and HasForeignIncludes all depend on it.
    ''' </summary>
    Protected ReadOnly Property TokenFileState() As TstneCodeTokenFileState
        Get
            Return TokenFile.State
        End Get
    End Property

    Public ReadOnly Property IncludedFiles() As TScriptIncludeItemList
        Get
            Return TokenFileState.IncludedFiles
        End Get
    End Property

    Public ReadOnly Property HasConfig() As Boolean
        Get
            Return IncludedFiles.ContainsName("Config")
        End Get
    End Property

    ''' <summary>
    ''' True when any included file belongs to a user other than the owner or to a server other than
    ''' the configured one; the script's own entry, added by GetTokenFile with owner and local
    ''' server, never counts.
    ''' </summary>
    Public ReadOnly Property HasForeignIncludes() As Boolean
        Get
            Return IncludedFiles.ContainsForeign(GlobalModule.Config.ServerID, OwnerID)
        End Get
    End Property

    Public ReadOnly Property ConfigTokens() As meltalin.scripting.Tokenizer.TCodeToken()
        Get
            ' Tokenized once per instance with no state and no include callback, under the file
            ' name "Config"; the array is kept in _ConfigTokens afterwards.
            If _ConfigTokens Is Nothing Then
                Dim tok As New meltalin.scripting.Tokenizer.TScriptTokenizer(ConfigSource, Nothing, Nothing)
                tok.FileName = "Config"
                _ConfigTokens = tok.GetTokenFile().Tokens
            End If

            Return _ConfigTokens
        End Get
    End Property

    ''' <summary>
    ''' First access per instance pulls from the shared cache; afterwards the field is reused until
    ''' Compile or FormatSource clears it.
    ''' </summary>
    Public ReadOnly Property TokenFile() As meltalin.scripting.Tokenizer.TCodeTokenFile
        Get
            If _TokenFile Is Nothing Then
                _TokenFile = GetCachedTokenFile()
            End If

            Return _TokenFile
        End Get
    End Property

    Public ReadOnly Property Tokens() As meltalin.scripting.Tokenizer.TCodeToken()
        Get
            Return TokenFile.Tokens
        End Get
    End Property

    ''' <summary>
    ''' With State Nothing, builds a fresh state whose include list starts with this script itself
    ''' (owner, local server) and whose viewer is the owner on the local server. GetIncludeSource is
    ''' passed as the callback the tokenizer uses to fetch named includes.
    ''' </summary>
    Function GetTokenFile(ByVal State As TstneCodeTokenFileState) As TCodeTokenFile
        If State Is Nothing Then
            State = New TstneCodeTokenFileState
            Dim item As New TScriptIncludeItem
            With item
                .Name = HtmlName
                .UserID = OwnerID
                .ServerID = GlobalModule.Config.ServerID

                State.IncludedFiles.Add(item)
            End With
            State.ViewUserID = OwnerID
            State.ViewServerID = GlobalModule.Config.ServerID
        End If

        Dim tokenizer As New TScriptTokenizer( _
                                               Source, _
                                               State, _
                                               AddressOf GetIncludeSource)
        Dim file As TCodeTokenFile = tokenizer.GetTokenFile()
        file.Name = HtmlName
        __TokenError = tokenizer.HasError
        Return file
    End Function

    ''' <summary>
    ''' Returns the token file's IncludeTokens, which is what CreateCode compiles, rather than
    ''' Tokens.
    ''' </summary>
    Public ReadOnly Property TokensIncluded() As meltalin.scripting.Tokenizer.TCodeToken()
        Get
            Return TokenFile.IncludeTokens
        End Get
    End Property

    Public Shared ReadOnly Property Current() As TScript
        Get
            Return _Current
        End Get
    End Property

    ''' <summary>
    ''' True whenever Current is set, since TypeOf succeeds for TScript and any subclass and fails
    ''' only for Nothing; it matches IsRunning.
    ''' </summary>
    Public Shared ReadOnly Property IsUserScript() As Boolean
        Get
            Return TypeOf Current Is TScript
        End Get
    End Property

    ''' <summary>
    ''' Value of Current just before this instance called SetCurrent; DetachCurrent restores it.
    ''' </summary>
    Private _OldCurrent As TScript

    Public Sub SetCurrent()
        _OldCurrent = _Current
        _Current = Me
    End Sub

    ''' <summary>
    ''' Pops through whichever script is current, not necessarily Me: after A.SetCurrent then
    ''' B.SetCurrent, B._OldCurrent is A, so one DetachCurrent makes A current and a second restores
    ''' whatever was current before A.
    ''' </summary>
    Public Sub DetachCurrent()
        If Not _Current Is Nothing Then
            _Current = _Current._OldCurrent
        End If
    End Sub


    Public Shared ReadOnly Property IsRunning() As Boolean
        Get
            Return Not _Current Is Nothing
        End Get
    End Property

    Private _Code As meltalin.scripting.TScriptCode
    Public ReadOnly Property Code() As meltalin.scripting.TScriptCode
        Get
            Return _Code
        End Get
    End Property

    Private _Context As meltalin.scripting.TScriptContext
    Public ReadOnly Property Context() As meltalin.scripting.TScriptContext
        Get
            Return _Context
        End Get
    End Property

    ''' <summary>
    ''' ThreadStatic, so each thread keeps its own current script and chain, starting as Nothing.
    ''' </summary>
    <ThreadStatic()> Private Shared _Current As TScript

    ''' <summary>
    ''' Also redirects an already created context, so a script initialized earlier writes to the new
    ''' output; before InitScript only the field changes and CreateContext picks it up.
    ''' </summary>
    Public Overridable Sub SetOutput(ByVal Output As meltalin.scripting.TScriptOutput)
        _Output = Output
        If Not _Context Is Nothing Then
            _Context.SetOutput(Output)
        End If
    End Sub

    Private _Compiler As meltalin.scripting.TCodeCompiler
    Public ReadOnly Property Compiler() As meltalin.scripting.TCodeCompiler
        Get
            Return _Compiler
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a new compiler, re-runs DeclareVariables, declares every DefinedVariables
    ''' entry on it, then compiles TokensIncluded. HasParseError is written back to the row as
    ''' compiler error OR tokenizer error.
    ''' </summary>
    Protected Function CreateCode() As meltalin.scripting.TScriptCode

        _Compiler = New meltalin.scripting.TCodeCompiler
        DeclareVariables()

        For Each v As meltalin.scripting.TVarStorageEntry In DefinedVariables
            Compiler.DefinedVariables.Declare(v.Name, v.Value, v.Type)
        Next

        CreateCode = Compiler.CreateCode(TokensIncluded, Output)

        HasParseError = Compiler.HasError OrElse __TokenError

    End Function

    ''' <summary>
    ''' Order matters: CreateContext needs Code from EnsureCompiled, and UpdateServiceName reads
    ''' PreProcessorLines from that Code.
    ''' </summary>
    Overridable Sub InitScript()
        EnsureCompiled()
        _Context = CreateContext()
        UpdateServiceName()
    End Sub

    ''' <summary>
    ''' Clears this instance's token file so TokenFile re-reads CodeHash; if the cached file already
    ''' carries Code, GetCachedCode returns it without recompiling.
    ''' </summary>
    Sub Compile()

        _TokenFile = Nothing
        _TokenFile = Nothing
        _TokensIncluded = Nothing

        _Code = GetCachedCode()
    End Sub

    Public Sub EnsureCompiled()
        If _Code Is Nothing Then
            Compile()
        End If
    End Sub

    Public Sub EnsureInitialized()
        If _Context Is Nothing Then
            InitScript()
        End If
    End Sub

    Private _DefinedVariables As New meltalin.scripting.TVarStorage()
    Public ReadOnly Property DefinedVariables() As meltalin.scripting.TVarStorage
        Get
            Return _DefinedVariables
        End Get
    End Property
    Protected Overridable Sub DeclareVariables()
        DeclareVariable("Account", GetType(CAccount))
        DeclareVariable("ScriptContext", GetType(CScriptContext))
        DeclareVariable("Response", GetType(CWebResponse))
        DeclareVariable("Request", GetType(CWebRequest))
        DeclareVariable("MyShip", GetType(CMyShip))
        DeclareVariable("MyColonie", GetType(CMyKolonie))
        DeclareVariable("GuestShip", GetType(CShip))
        DeclareVariable("GuestColonie", GetType(CKolonie))
        DeclareVariable("GuestUser", GetType(CUser))
    End Sub

    ''' <summary>
    ''' Runs InitScript on first use, then reads or writes the named variable in the context's
    ''' VarStorage, passing Output along.
    ''' </summary>
    Default Public Property Parameter(ByVal VarName As String) As Object
        Get
            EnsureInitialized()
            Return Context.VarStorage.Item(VarName, Output)
        End Get
        Set(ByVal value As Object)
            EnsureInitialized()
            Context.VarStorage.Item(VarName, Output) = value
        End Set
    End Property

    ''' <summary>
    ''' First declaration of a name wins; later calls with the same name, e.g. from repeated
    ''' CreateCode runs, leave the existing type and value untouched. A subclass overriding
    ''' DeclareVariables can declare a name before calling the base to keep its own type.
    ''' </summary>
    Public Sub DeclareVariable(ByVal Name As String, ByVal t As meltalin.scripting.TScriptObjectClass, Optional ByVal Value As Object = Nothing)
        If Not DefinedVariables.IsDeclared(Name) Then
            DefinedVariables.Declare(Name, Value, t)
        End If
    End Sub

    ''' <summary>
    ''' Converts the CLR type to a script class through ScriptLib.GetScriptObjectClass and delegates
    ''' to the overload above.
    ''' </summary>
    Public Sub DeclareVariable(ByVal Name As String, ByVal t As Type, Optional ByVal Value As Object = Nothing)
        DeclareVariable(Name, meltalin.scripting.ScriptLib.GetScriptObjectClass(t), Value)
    End Sub

    Public ReadOnly Property PreProcessorLines() As meltalin.scripting.Commands.TCodeCommandPreProcessorItem()
        Get
            Return Code.PreProcessorLines
        End Get
    End Property

    ''' <summary>
    ''' Matches preprocessor lines named servicename in any letter case and stores the first token's
    ''' unquoted value in the row; if several lines match, the last one wins.
    ''' </summary>
    Sub UpdateServiceName()
        For Each i As meltalin.scripting.Commands.TCodeCommandPreProcessorItem In PreProcessorLines
            If i.Name.ToLower = "servicename" Then
                ServiceName = i.Tokens(0).ValueUnquoted
            End If
        Next
    End Sub

    Public Property ServiceName() As String
        Get
            Return Row("script_service_name")
        End Get
        Set(ByVal value As String)
            Row("script_service_name") = value
        End Set
    End Property

    Public Property ServiceEnabled() As Boolean
        Get
            Return Row("script_service_enabled")
        End Get
        Set(ByVal value As Boolean)
            Row("script_service_enabled") = value
        End Set
    End Property
End Class

''' <summary>
''' Typed wrapper over TCollectionBase whose members forward to the base helpers or InnerList, plus
''' searches by name and by ownership.
''' </summary>
Public Class TScriptIncludeItemList
    Inherits meltalin.TCollectionBase

    Public Overridable Function Add(ByVal Value As TScriptIncludeItem) As Integer
        Return BaseAdd(Value)
    End Function

    Default Public Overridable Property Item(ByVal Index As Integer) As TScriptIncludeItem
        Get
            Return BaseItem(Index)
        End Get
        Set(ByVal Value As TScriptIncludeItem)
            BaseItem(Index) = Value
        End Set
    End Property

    Public Overridable Property LastItem() As TScriptIncludeItem
        Get
            Return BaseLastItem()
        End Get
        Set(ByVal Value As TScriptIncludeItem)
            BaseLastItem() = Value
        End Set
    End Property

    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TScriptIncludeItem)
        BaseInsert(Index, Value)
    End Sub

    Public Overridable Sub Remove(ByVal Value As TScriptIncludeItem)
        BaseRemove(Value)
    End Sub

    Public Overridable Function Contains(ByVal Value As TScriptIncludeItem) As Boolean
        Return BaseContains(Value)
    End Function

    Public Overridable Function ToArray() As TScriptIncludeItem()
        Return InnerList.ToArray(GetType(TScriptIncludeItem))
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptIncludeItem) As Integer
        Return InnerList.IndexOf(Value)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptIncludeItem, ByVal Start As Integer) As Integer
        Return InnerList.IndexOf(Value, Start)
    End Function

    Public Overridable Function IndexOf(ByVal Value As TScriptIncludeItem, ByVal Start As Integer, ByVal Count As Integer) As Integer

        Return InnerList.IndexOf(Value, Start, Count)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptIncludeItem) As Integer

        Return InnerList.LastIndexOf(Value)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptIncludeItem, ByVal Start As Integer) As Integer

        Return InnerList.LastIndexOf(Value, Start)
    End Function

    Public Overridable Function LastIndexOf(ByVal Value As TScriptIncludeItem, ByVal Start As Integer, _
            ByVal Count As Integer) As Integer

        Return InnerList.LastIndexOf(Value, Start, Count)
    End Function

    ''' <summary>
    ''' Linear scan comparing names with the VB = operator; an empty list returns False.
    ''' </summary>
    Public Function ContainsName(ByVal Name As String) As Boolean
        For Each i As TScriptIncludeItem In Me
            If i.Name = Name Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' An item counts as foreign if its user differs from ViewerID or its server differs from
    ''' ServerID. With ServerID 1 and ViewerID 5, an item (user 5, server 1) is local, while (user
    ''' 5, server 2) or (user 6, server 1) returns True. An empty list returns False.
    ''' </summary>
    Public Function ContainsForeign(ByVal ServerID As Integer, ByVal ViewerID As Integer) As Boolean
        For Each i As TScriptIncludeItem In Me
            If (Not i.UserID = ViewerID) OrElse ServerID <> i.ServerID Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

Public Class TScriptIncludeItem
    Public Name As String
    Public UserID As Integer
    Public ServerID As Integer
    Public IsConfig As Boolean
End Class

''' <summary>
''' Carries include tracking into the tokenizer; both View fields default to -1 and GetTokenFile
''' sets them to the owner and local server when it creates the state.
''' </summary>
Public Class TstneCodeTokenFileState
    Public IncludedFiles As New TScriptIncludeItemList
    Public ViewUserID As Integer = -1
    Public ViewServerID As Integer = -1
    Public UpdateFiles As Boolean = False
End Class


#Region "Class defs"
''' <summary>
''' Empty classes whose Type objects DeclareVariables converts into script object classes for the
''' predeclared variables.
''' </summary>
Public Class CAccount

End Class

Public Class CScriptContext

End Class

Public Class CWebResponse

End Class

Public Class CWebRequest

End Class


Public Class CMyShip

End Class

Public Class CMyKolonie

End Class

Public Class CShip

End Class

Public Class CKolonie

End Class

Public Class CUser

End Class

#End Region

''' <summary>
''' Editor output sink: InternalWrite encodes each message with CVert.DefaultEncoding and hands the
''' bytes to the main form's OnOutPutAvailable.
''' </summary>
Public Class TEditorScriptOutput
    Inherits meltalin.scripting.TScriptOutput

    Protected Overrides Sub InternalWrite(ByVal msg As String)
        GlobalModule.MainForm.OnOutPutAvailable(0, 0, meltalin.CVert.DefaultEncoding.GetBytes(msg))
    End Sub

End Class
