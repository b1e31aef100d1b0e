' Typed wrappers over three base collections: a positional list on TCollectionBase, a keyed list
' on TSortedListBase and a keyed dictionary on TDictionaryBase, each exposing TCustomValue (and
' TCustomKey) members. Values are cast on the way out and handed to the base as objects on the way
' in. Writes go through the base helpers BaseAdd, BaseInsert and BaseRemove, while the search and
' copy members call InnerList directly. The two keyed classes reject Nothing keys and values in
' Add and in the Item setter before the base sees them. The list class performs no such check.
Option Explicit On
Option Infer Off

Imports meltalin.meltalinFunctions

Namespace CollectionTemplate
    ''' <summary>
    ''' Template as custom collection class with property Value As TCustomValue
    ''' </summary>
    ''' <remarks>Do not add this class to the project!</remarks>
    Partial Public Class TCollectionTemplate_List : Inherits TCollectionBase

        Public Overridable Function Add(ByVal Value As TCustomValue) As Integer
            ' Returns whatever index BaseAdd reports for the new element.
            Return (BaseAdd(Value))
        End Function

        Default Public Overridable Property Item(ByVal Index As Integer) As TCustomValue
            Get
                ' The CType throws if the slot holds an object that is not a TCustomValue.
                Return CType(MyBase.Item(Index), TCustomValue)
            End Get
            Set(ByVal Value As TCustomValue)
                MyBase.Item(Index) = Value
            End Set
        End Property

        Public Overridable Property LastItem() As TCustomValue
            Get
                ' Cast on read like Item. Which element counts as last, and what an empty list
                ' yields, is decided by BaseLastItem.
                Return CType(BaseLastItem, TCustomValue)
            End Get
            Set(ByVal Value As TCustomValue)
                BaseLastItem = Value
            End Set
        End Property

        Public Overridable Sub Insert(ByVal Index As Integer, ByVal Value As TCustomValue)
            BaseInsert(Index, Value)
        End Sub

        Public Overridable Sub Remove(ByVal Value As TCustomValue)
            BaseRemove(Value)
        End Sub

        Public Overridable Function Contains(ByVal Value As TCustomValue) As Boolean
            Return BaseContains(Value)
        End Function

        Public Overridable Function ToArray() As TCustomValue()
            ' Passing the element type asks InnerList for an array typed as TCustomValue(), which
            ' the outer CType then casts.
            Return CType(InnerList.ToArray(GetType(TCustomValue)), TCustomValue())
        End Function

        Public Overridable Function IndexOf(ByVal Value As TCustomValue) As Integer
            ' The search and copy members call InnerList directly, bypassing the base helpers used
            ' by Add, Insert and Remove.
            Return InnerList.IndexOf(Value)
        End Function

        Public Overridable Function IndexOf(ByVal Value As TCustomValue, ByVal Start As Integer) As Integer
            ' Start and Count are passed straight through, so any range checks on them come from
            ' InnerList.
            Return InnerList.IndexOf(Value, Start)
        End Function

        Public Overridable Function IndexOf(ByVal Value As TCustomValue, ByVal Start As Integer, ByVal Count As Integer) As Integer
            Return InnerList.IndexOf(Value, Start, Count)
        End Function

        Public Overridable Function LastIndexOf(ByVal Value As TCustomValue) As Integer
            Return InnerList.LastIndexOf(Value)
        End Function

        Public Overridable Function LastIndexOf(ByVal Value As TCustomValue, ByVal Start As Integer) As Integer
            Return InnerList.LastIndexOf(Value, Start)
        End Function

        Public Overridable Function LastIndexOf(ByVal Value As TCustomValue, ByVal Start As Integer, ByVal Count As Integer) As Integer
            Return InnerList.LastIndexOf(Value, Start, Count)
        End Function
    End Class

    ''' <summary>
    ''' Template as custom collection class with properties Key As TCustomKey and Value As TCustomValue
    ''' </summary>
    ''' <remarks>Do not add this class to the project!</remarks>
    Public Class TCollectionTemplate_SortedList : Inherits TSortedListBase

        Public Overridable Sub Add(ByVal Key As TCustomKey, ByVal Value As TCustomValue)
            ' Both arguments are checked before BaseAdd, so a Nothing key or value raises this
            ' exception instead of reaching the base. The key is tested first, so when both are
            ' Nothing the key message is the one raised.
            If Key Is Nothing Then Throw New Exception("TCustomCollection.Add(): Key darf nicht Nothing sein")
            If Value Is Nothing Then Throw New Exception("TCustomCollection.Add(): Value darf nicht Nothing sein")
            BaseAdd(Key, Value)
        End Sub

        Default Public Overridable Property Item(ByVal Key As TCustomKey) As TCustomValue
            Get
                ' The explicit IndexOfKey test turns a missing key into this named exception
                ' instead of leaving the outcome to MyBase.Item. For example, Item(k) on an empty
                ' list throws here. Unlike the setter, the getter does not test Key for Nothing,
                ' so a Nothing key goes straight to IndexOfKey.
                If InnerList.IndexOfKey(Key) = -1 Then Throw New Exception("TCustomCollection.Item(): Eintrag nicht gefunden")
                Return CType(MyBase.Item(Key), TCustomValue)
            End Get
            Set(ByVal Value As TCustomValue)
                If Key Is Nothing Then Throw New Exception("TCustomCollection.Item(): Key darf nicht Nothing sein")
                If Value Is Nothing Then Throw New Exception("TCustomCollection.Item(): Value darf nicht Nothing sein")
                ' Runs only after both Nothing checks have passed. Whether an absent key is added
                ' or rejected is decided by the base.
                MyBase.Item(Key) = Value
            End Set
        End Property
        Public Overridable Sub Remove(ByVal Key As TCustomKey)
            BaseRemove(Key)
        End Sub

        Public Overridable ReadOnly Property KeyByIndex(ByVal Index As Integer) As TCustomKey
            Get
                ' Index is a position in InnerList, not a key. KeyByIndex(i) and ItemByIndex(i)
                ' refer to the same entry.
                Return CType(InnerList.GetKey(Index), TCustomKey)
            End Get
        End Property

        Public Overridable ReadOnly Property ItemByIndex(ByVal Index As Integer) As TCustomValue
            Get
                Return CType(InnerList.GetByIndex(Index), TCustomValue)
            End Get
        End Property
        Public Overridable Function ContainsKey(ByVal Key As TCustomKey) As Boolean
            Return BaseContainsKey(Key)
        End Function
        Public Overridable Function ContainsValue(ByVal Value As TCustomValue) As Boolean
            ' ContainsValue uses InnerList.IndexOfValue, while IndexOfValue below goes through
            ' GetValueList. Both look entries up by value, not by key.
            Return InnerList.IndexOfValue(Value) >= 0
        End Function
        ''' <summary>
        ''' These two are not Overridable, unlike the rest of the class, so derived classes can only
        ''' shadow them.
        ''' </summary>
        Public Function IndexOfKey(ByVal Key As TCustomKey) As Integer
            Return InnerList.GetKeyList.IndexOf(Key)
        End Function
        Public Function IndexOfValue(ByVal Value As TCustomValue) As Integer
            Return InnerList.GetValueList.IndexOf(Value)
        End Function
    End Class

    ''' <summary>
    ''' Template as custom dictionary class with properties Key As TCustomKey and Value As TCustomValue
    ''' </summary>
    ''' <remarks>Do not add this class to the project!</remarks>
    Public Class CollectionTemplate_Dictionary : Inherits TDictionaryBase

        Public Overridable Sub Add(ByVal Key As TCustomKey, ByVal Value As TCustomValue)
            If Key Is Nothing Then Throw New Exception("TCustomDictionaryBase.Add(): Key darf nicht Nothing sein")
            If Value Is Nothing Then Throw New Exception("TCustomDictionaryBase.Add(): Value darf nicht Nothing sein")
            BaseAdd(Key, Value)
        End Sub

        Default Public Overridable Property Item(ByVal Key As TCustomKey) As TCustomValue
            Get
                ' Unlike the sorted-list variant, the getter has no presence check. A missing key
                ' yields whatever MyBase.Item returns rather than a named exception.
                Return CType(MyBase.Item(Key), TCustomValue)
            End Get
            Set(ByVal Value As TCustomValue)
                ' Same Nothing checks as in Add, in the same order.
                If Key Is Nothing Then Throw New Exception("TCustomDictionaryBase.Item(): Key darf nicht Nothing sein")
                If Value Is Nothing Then Throw New Exception("TCustomDictionaryBase.Item(): Value darf nicht Nothing sein")
                MyBase.Item(Key) = Value
            End Set
        End Property
        Public Overridable Sub Remove(ByVal Key As TCustomKey)
            BaseRemove(Key)
        End Sub

        Public Overridable Function ContainsKey(ByVal Key As TCustomKey) As Boolean
            Return BaseContainsKey(Key)
        End Function
    End Class
End Namespace
