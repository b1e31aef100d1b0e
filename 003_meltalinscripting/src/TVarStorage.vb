''' <summary>
''' Stores script variables as named, typed entries in a chain of scopes. Each TVarStorage keeps its
''' entries both in a hashtable by name and in an ordered array, so a variable can be found by name
''' or by a storage-depth and index pair from GetEntryPosition. Name lookups fall back to a
''' case-insensitive search and then to the SubStorage, so an inner scope hides outer names. New
''' declarations are gathered in a temporary list that becomes the array on the next read of list.
''' Set converts values to the entry's declared type and refuses strings over 10000 characters.
''' </summary>
Public Class TVarStorageEntry
    Public Name As String
    Public Value As Object
    Public Type As TScriptObjectClass
    Public ArrayElementType As TScriptObjectClass

    Public Sub New(Name As String, Value As Object, Type As TScriptObjectClass, Optional ArrayElementType As TScriptObjectClass = Nothing)
        Me.Name = Name
        Me.Value = Value
        Me.Type = Type
        Me.ArrayElementType = ArrayElementType
    End Sub

    Public Function Copy() As TVarStorageEntry
        Return New TVarStorageEntry(Name, Value, Type, ArrayElementType)
    End Function

    ''' <summary>
    ''' False for an untyped entry; otherwise follows the type's IsCustom.
    ''' </summary>
    Public ReadOnly Property IsCustom As Boolean
        Get
            If Type Is Nothing Then Return False
            Return Type.IsCustom
        End Get
    End Property
End Class

Public Class TVarStorage
    Implements ICollection

    Private hash As New Hashtable
    ''' <summary>
    ''' Declare collects new entries in tmpList, and the first read afterwards turns them into the
    ''' array. The array therefore keeps declaration order, and existing indexes stay valid.
    ''' </summary>
    Public ReadOnly Property list As TVarStorageEntry()
        Get
            If _list Is Nothing Then
                If tmpList Is Nothing Then
                    _list = New TVarStorageEntry() {}
                Else
                    _list = tmpList.ToArray(GetType(TVarStorageEntry))
                    tmpList = Nothing
                End If
            End If
            Return _list
        End Get
    End Property
    Private _list As TVarStorageEntry() = New TVarStorageEntry() {}
    ''' <summary>
    ''' Next outer scope, where name and depth lookups continue when this storage lacks the entry.
    ''' </summary>
    Private SubStorage As TVarStorage
    Private tmpList As ArrayList
    Private Shared ObjectType As Type = GetType(Object)
    Private Shared StringType As Type = GetType(String)

    ''' <summary>
    ''' Replaces the target's entries with new entry objects that have the same names, values and
    ''' types, in the same order. Assigning a variable in one storage therefore leaves the other's
    ''' entry unchanged. The target's SubStorage is left as it is.
    ''' </summary>
    Public Sub CopyTo(Storage As TVarStorage)
        Storage._list = New TVarStorageEntry(list.Length - 1) {}
        Storage.hash = New Hashtable
        For n As Integer = 0 To list.Length - 1
            Dim newe As TVarStorageEntry = list(n).Copy
            Storage.list(n) = newe
            Storage.hash.Add(newe.Name, newe)
        Next
    End Sub

    Public Function IsDeclared(ByRef Name As String) As Boolean
        Return IsDeclared(Name, True)
    End Function

    ''' <summary>
    ''' The non-recursive check looks only in this storage: first the exact name, then a
    ''' case-insensitive match.
    ''' </summary>
    Public Function IsDeclared(ByRef Name As String, Recursive As Boolean) As Boolean
        If Recursive Then
            Return GetEntry(Name) IsNot Nothing
        End If
        If hash.ContainsKey(Name) Then Return True
        Return hash.Contains(Me.GetKeyCase(Name))
    End Function

    ''' <summary>
    ''' Returns the stored spelling of a case-insensitive match and also writes it back into Name;
    ''' with no match it returns the lowercased name. For example, with key "Count", the name
    ''' "COUNT" becomes "Count".
    ''' </summary>
    Private Function GetKeyCase(ByRef Name As String) As String
        Dim nm As String = Name.ToLower
        For Each nmm As String In hash.Keys
            If nmm.ToLower = nm Then
                Name = nmm
                Return Name
            End If
        Next
        Return nm
    End Function

    ''' <summary>
    ''' A missing name writes a message and returns Nothing rather than throwing.
    ''' </summary>
    Public Function [Get](Name As String, Output As TScriptOutput) As Object
        Dim e As TVarStorageEntry = GetEntry(Name)
        If e Is Nothing Then
            Output.WriteLine("Es exitiert keine Variable mit den Namen '" & Name & "'")
            Return Nothing
        End If
        Return e.Value
    End Function

    Friend Function [Get](StorageIndex As Integer, VarIndex As Integer) As Object
        Return GetEntry(StorageIndex, VarIndex).Value
    End Function

    Friend Function GetEntry(ByVal StorageIndex As Integer, ByVal VarIndex As Integer) As TVarStorageEntry
        Return GetEntry(StorageIndex, VarIndex, 0)
    End Function

    ''' <summary>
    ''' Depth 0 is this storage, and each step down SubStorage adds one. For example, (2, 3) returns
    ''' the fourth entry of the storage two levels out.
    ''' </summary>
    Private Function GetEntry(ByVal StorageIndex As Integer, ByVal VarIndex As Integer, CurrentStorageIndex As Integer) As TVarStorageEntry
        If StorageIndex = CurrentStorageIndex Then Return list(VarIndex)
        If SubStorage Is Nothing Then Throw New Exception("Ungültiger StorageIndex")
        Return SubStorage.GetEntry(StorageIndex, VarIndex, CurrentStorageIndex + 1)
    End Function

    ''' <summary>
    ''' Gives the depth and array index of the nearest entry with this name. VarIndex must come in
    ''' as -1, so that both outputs end as -1 when no entry is found.
    ''' </summary>
    Friend Sub GetEntryPosition(ByVal Name As String, ByRef StorageIndex As Integer, ByRef VarIndex As Integer)
        StorageIndex = 0
        GetEntryPosition2(Name, StorageIndex, VarIndex)
        If VarIndex = -1 Then StorageIndex = -1
    End Sub

    Private Sub GetEntryPosition2(ByVal Name As String, ByRef StorageIndex As Integer, ByRef VarIndex As Integer)
        ' IsDeclared may rewrite Name to its stored spelling, so the exact comparison below also
        ' finds names given in another case.
        If IsDeclared(Name, False) Then
            For n As Integer = 0 To list.Length - 1
                If list(n).Name = Name Then
                    VarIndex = n
                    Exit Sub
                End If
            Next
        Else
            If SubStorage IsNot Nothing Then
                StorageIndex += 1
                SubStorage.GetEntryPosition2(Name, StorageIndex, VarIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries the exact key, then a case-insensitive match, then outer scopes, and returns Nothing
    ''' if all fail. Name may come back rewritten to its stored spelling.
    ''' </summary>
    Public Function GetEntry(ByRef Name As String) As TVarStorageEntry
        Dim e As TVarStorageEntry = hash(Name)
        If e Is Nothing Then e = hash(Me.GetKeyCase(Name))
        If e Is Nothing AndAlso SubStorage IsNot Nothing Then
            e = SubStorage.GetEntry(Name)
        End If
        Return e
    End Function

    ''' <summary>
    ''' Assigns to the nearest entry with this name; a missing name only writes a message.
    ''' </summary>
    Public Sub [Set](Name As String, Value As Object, Output As TScriptOutput)
        Dim e As TVarStorageEntry = GetEntry(Name)
        If e Is Nothing Then
            Output.WriteLine("Es exitiert keine Variable mit den Namen '" & Name & "'")
        Else
            [Set](e, Value, Output)
        End If
    End Sub

    Friend Sub [Set](StorageIndex As Integer, VarIndex As Integer, Value As Object, Output As TScriptOutput)
        [Set](GetEntry(StorageIndex, VarIndex), Value, Output)
    End Sub

    ''' <summary>
    ''' Strings over 10000 characters are not stored. The variable is cleared and a message is
    ''' written instead of throwing. An untyped entry (Type Nothing) takes any value as it is.
    ''' </summary>
    Private Sub [Set](Entry As TVarStorageEntry, Value As Object, Output As TScriptOutput)
        If Value IsNot Nothing AndAlso Value.GetType Is StringType Then
            If CStr(Value).Length > 10000 Then
                Entry.Value = Nothing
                Output.WriteLine("Maximaler Speicherverbrauch überschritten")
                Exit Sub
            End If
        End If
        ' Entries typed as Object also take values unchanged; every other type goes through
        ' ScriptLib.ChangeType.
        If Entry.Type Is Nothing OrElse Entry.Type.TypeNative Is ObjectType Then
            Entry.Value = Value
        Else
            Entry.Value = meltalin.scripting.ScriptLib.ChangeType(Value, Entry.Type)
        End If
    End Sub

    Public Function [Declare](ByVal Name As String) As TVarStorageEntry
        Return [Declare](Name, Nothing, Nothing)
    End Function

    Public Function [Declare](ByVal Name As String, ByVal Value As Object) As TVarStorageEntry
        Return [Declare](Name, Value, Nothing)
    End Function

    ''' <summary>
    ''' The duplicate check is exact-case and covers only this storage, so a variable of the same
    ''' name in an outer scope is hidden. A typed declaration without a value gets that type's zero
    ''' value, for example Integer 0 or Boolean False.
    ''' </summary>
    Public Function [Declare](ByVal Name As String, ByVal Value As Object, Type As TScriptObjectClass) As TVarStorageEntry
        If Name = "" Then
            Throw New Exception("Kein Bezeichner angegeben.")
        End If
        If hash.Contains(Name) Then
            Throw New Exception("Es exitiert schon eine Variable mit den Namen '" & Name & "'")
        End If
        If Value Is Nothing AndAlso Type IsNot Nothing Then
            If Type.TypeNative Is GetType(String) Then Value = ""
            If Type.TypeNative Is GetType(Integer) Then Value = CInt(0)
            If Type.TypeNative Is GetType(Double) Then Value = CDbl(0)
            If Type.TypeNative Is GetType(Date) Then Value = Date.FromOADate(0)
            If Type.TypeNative Is GetType(Boolean) Then Value = CBool(0)
            If Type.TypeNative Is GetType(Byte) Then Value = CByte(0)
            If Type.TypeNative Is GetType(Char) Then Value = ChrW(0)
            If Type.TypeNative Is GetType(Int16) Then Value = CShort(0)
            If Type.TypeNative Is GetType(Int64) Then Value = CLng(0)
        End If
        Dim e As New TVarStorageEntry(Name, Value, Type)
        hash.Add(Name, e)
        ' The first declaration after a read moves the array into tmpList, and later declarations
        ' append to it until list is read again.
        If tmpList Is Nothing Then
            tmpList = New ArrayList(list)
            _list = Nothing
        End If
        tmpList.Add(e)
        Return e
    End Function

    ''' <summary>
    ''' Default property indexed by name; both reading and writing report a missing variable through
    ''' Output.
    ''' </summary>
    Default Public Property Item(Name As String, Output As TScriptOutput) As Object
        Get
            Return [Get](Name, Output)
        End Get
        Set(value As Object)
            [Set](Name, value, Output)
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal SubStorage As TVarStorage)
        Me.SubStorage = SubStorage
    End Sub

    Public Sub SetSubStorage(ByVal SubStorage As TVarStorage)
        Me.SubStorage = SubStorage
    End Sub

    Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo

    End Sub

    ''' <summary>
    ''' Reading Count or enumerating also turns pending declarations into the array.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            Return list.Length
        End Get
    End Property

    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            Return list
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator
    End Function

End Class
