' Script-exposed dictionary wrappers over CDictionaryBase that narrow keys and values to Object,
' String or Integer. Each public Add, Item, Remove and ContainsKey forwards to the base through
' MyBase, so the base instance owns the one store that all members share. The hash tables get
' their store from the constructor: a caller's IDictionary, a new Hashtable, or a
' CKeyMustExistsHashTable chosen by a flag. The string and integer tables also override the
' protected Base* members to convert keys and values, and they convert to and from text through
' CVert.
Namespace Types

<ScriptType()> _
Public Class CObjectHashTable
    Inherits CDictionaryBase

    Sub New()
        MyBase.New(New Hashtable)
    End Sub

    ''' <summary>
    ''' MyBase.New must be the constructor's first statement, so the base is built with Nothing and
    ''' the real store is installed right after through SetInnerList: a CKeyMustExistsHashTable for
    ''' True, a plain Hashtable for False.
    ''' </summary>
    Sub New(ByVal KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists = True Then
            SetInnerList(New CKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Overloads Sub Add(ByVal Key As Object, ByVal Value As Object)
        MyBase.BaseAdd(Key, Value)
    End Sub

    ''' <summary>
    ''' Shadows hides the base default property rather than overriding it, so callers holding a
    ''' CDictionaryBase reference still reach the base Item, not this one.
    ''' </summary>
    Overridable Shadows Default Property Item(ByVal Key As Object) As Object
        Get
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As Object)
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As Object)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As Object) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

End Class

<ScriptType()> _
Public Class CStringObjectHashTable
    Inherits CDictionaryBase

    Sub New()
        MyBase.New(New Hashtable)
    End Sub

    Sub New(ByVal KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists = True Then
            SetInnerList(New CKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Overloads Sub Add(ByVal Key As String, ByVal Value As Object)
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As String) As Object
        Get
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As Object)
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As String)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As String) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

End Class

<ScriptType()> _
Public Class CStringHashTable
    Inherits CDictionaryBase

#Region "Standard-Code"

    Sub New()
        MyBase.New(New Hashtable)
    End Sub

    Sub New(ByVal KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists = True Then
            SetInnerList(New CKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    ''' <summary>
    ''' Add calls MyBase.BaseAdd, which runs the base implementation and skips this class's BaseAdd
    ''' override below; here the String parameter already fixes the key type.
    ''' </summary>
    Overridable Overloads Sub Add(ByVal Key As String, ByVal Value As String)
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As String) As String
        Get
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As String)
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As String)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As String) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

#End Region

#Region "ToString/FromString"

    ''' <summary>
    ''' Uses ';' between entries and '=' between key and value; the one-argument overload keeps '='
    ''' and replaces only the entry separator. All three overloads end in CVert.DictionaryToString.
    ''' </summary>
    Overrides Function ToString() As String
        Return ToString(";", "=")
    End Function

    Overridable Overloads Function ToString(ByVal SeperatorBetweenKeyItems As String) As String
        Return ToString(SeperatorBetweenKeyItems, "=")
    End Function

    Overridable Overloads Function ToString(ByVal SeperatorBetweenKeyItems As String, ByVal SeperatorBetweenKeyAndItem As String) As String
        Return CVert.DictionaryToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    ''' <summary>
    ''' Shared factory that builds an empty table and lets CVert.DictionaryFromString fill it, with
    ''' the same default separators as ToString.
    ''' </summary>
    Overloads Shared Function FromString(ByRef Expression As String, Optional ByVal SeperatorBetweenKeyItems As String = ";", _
                                         Optional ByVal SeperatorBetweenKeyAndItem As String = "=") As CStringHashTable

        Dim l As New CStringHashTable
        CVert.DictionaryFromString(l, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
        Return l

    End Function

#End Region

#Region "DictionaryBase.BaseXXX - Overrides"

    ''' <summary>
    ''' These overrides convert Object arguments with CType before delegating, so they apply
    ''' wherever BaseAdd, BaseContainsKey, BaseItem or BaseRemove is reached by a virtual call
    ''' rather than through MyBase. CType turns an Integer key 5 into "5", so 5 and "5" address the
    ''' same entry; a Nothing key stays Nothing.
    ''' </summary>
    Protected Overloads Overrides Sub BaseAdd(ByVal key As Object, ByVal value As Object)
        MyBase.BaseAdd(CType(key, String), value)
    End Sub

    Protected Overloads Overrides Function BaseContainsKey(ByVal Key As Object) As Boolean
        Return MyBase.BaseContainsKey(CType(Key, String))
    End Function

    Protected Overloads Overrides Property BaseItem(ByVal key As Object) As Object
        Get
            Return MyBase.BaseItem(CType(key, String))
        End Get
        Set(ByVal Value As Object)
            ' Values are converted as well, so storing the Integer 7 keeps the String "7".
            MyBase.BaseItem(CType(key, String)) = CType(Value, String)
        End Set
    End Property

    Protected Overloads Overrides Sub BaseRemove(ByVal key As Object)
        MyBase.BaseRemove(CType(key, String))
    End Sub

#End Region


End Class


<ScriptType()> _
Public Class CIntegerHashTable
    Inherits CDictionaryBase

#Region "Standard-Code"

    Sub New()
        MyBase.New(New Hashtable)
    End Sub

    Sub New(ByVal KeyMustExists As Boolean)
        MyBase.New(Nothing)
        If KeyMustExists = True Then
            SetInnerList(New CKeyMustExistsHashTable)
        Else
            SetInnerList(New Hashtable)
        End If
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Overloads Sub Add(ByVal Key As Integer, ByVal Value As Integer)
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As Integer) As Integer
        Get
            ' The base returns Object, and the Integer return type converts it implicitly; if the
            ' base yields Nothing for a key, the result is 0 rather than Nothing.
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As Integer)
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As Integer)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As Integer) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

#End Region

#Region "ToString/FromString"

    Overrides Function ToString() As String
        Return ToString(";", "=")
    End Function

    Overridable Overloads Function ToString(ByVal SeperatorBetweenKeyItems As String) As String
        Return ToString(SeperatorBetweenKeyItems, "=")
    End Function

    Overridable Overloads Function ToString(ByVal SeperatorBetweenKeyItems As String, ByVal SeperatorBetweenKeyAndItem As String) As String
        Return CVert.DictionaryToString(Me, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)
    End Function

    ''' <summary>
    ''' The text is parsed into a TEntryList first, and each entry goes through Add(Integer,
    ''' Integer). Key and value are converted there: text "3" becomes 3, while non-numeric text
    ''' throws InvalidCastException.
    ''' </summary>
    Overloads Shared Function FromString(ByRef Expression As String, Optional ByVal SeperatorBetweenKeyItems As String = ";", _
                                         Optional ByVal SeperatorBetweenKeyAndItem As String = "=") As CIntegerHashTable

        Dim l As New TEntryList
        Dim Entry As DictionaryEntry

        CVert.EntryListFromString(l, Expression, SeperatorBetweenKeyItems, SeperatorBetweenKeyAndItem)

        Dim d As New CIntegerHashTable

        For Each Entry In l
            d.Add(Entry.Key, Entry.Value)
        Next

        Return d

    End Function

#End Region

#Region "DictionaryBase.BaseXXX - Overrides"

    ''' <summary>
    ''' Both key and value pass through CType(..., Integer): the string "12" becomes 12, and a
    ''' Double 2.5 rounds to even, giving 2 (3.5 gives 4). These overrides take effect only for
    ''' virtual calls, because Add and the other public members go through MyBase.
    ''' </summary>
    Protected Overloads Overrides Sub BaseAdd(ByVal key As Object, ByVal value As Object)
        MyBase.BaseAdd(CType(key, Integer), CType(value, Integer))
    End Sub

    Protected Overloads Overrides Function BaseContainsKey(ByVal Key As Object) As Boolean
        Return MyBase.BaseContainsKey(CType(Key, Integer))
    End Function

    Protected Overloads Overrides Property BaseItem(ByVal key As Object) As Object
        Get
            Return MyBase.BaseItem(CType(key, Integer))
        End Get
        Set(ByVal Value As Object)
            MyBase.BaseItem(CType(key, Integer)) = CType(Value, Integer)
        End Set
    End Property

    Protected Overloads Overrides Sub BaseRemove(ByVal key As Object)
        MyBase.BaseRemove(CType(key, Integer))
    End Sub

#End Region


End Class

<ScriptType()> _
Public Class CSortedStringObjectList
    Inherits CDictionaryBase

#Region "Standard-Code"

    ''' <summary>
    ''' Uses the base's parameterless constructor, which leaves the choice of inner store to
    ''' CDictionaryBase.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal Dictionary As IDictionary)
        MyBase.New(Dictionary)
    End Sub

    Overridable Overloads Sub Add(ByVal Key As String, ByVal Value As Object)
        ' Only Add and the Item setter reject a Nothing key, throwing a plain Exception; the
        ' getter, Remove and ContainsKey pass Nothing on to the base unchecked.
        If ReferenceEquals(Key, Nothing) Then Throw New Exception("CStringObjectList.Add(): Key darf nicht Nothing sein")
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As String) As Object
        Get
            Return MyBase.Item(Key)
        End Get
        Set(ByVal Value As Object)
            If ReferenceEquals(Key, Nothing) Then Throw New Exception("CStringObjectList.Item(): Key darf nicht Nothing sein")
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As String)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As String) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

#End Region

End Class

End Namespace
