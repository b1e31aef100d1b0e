' Typed collection templates over CCustomValue elements and CCustomKey keys: a list on
' CCollectionBase, a sorted list on CSortedListBase and a dictionary on CDictionaryBase. Each
' class narrows the base's Object-based members by shadowing Item and overloading Add, Remove and
' the lookups, and forwards to the base's Base* members or straight to InnerList. The sorted list
' and the dictionary reject Nothing keys and values on Add and on the Item setter by throwing a
' plain Exception. Their getters, Remove and the Contains and IndexOf methods make no Nothing
' check.
Namespace Types.CollectionTemplate

Public Class CCollectionTemplate_List
    Inherits CCollectionBase

#Region "Standard-Code"

    Overridable Function Add(ByVal Value As CCustomValue) As Integer
        Return MyBase.BaseAdd(Value)
    End Function

    Overridable Shadows Default Property Item(ByVal Index As Integer) As CCustomValue
        Get
            Return CType(MyBase.Item(Index), CCustomValue)
        End Get
        Set(ByVal Value As CCustomValue)
            MyBase.Item(Index) = Value
        End Set
    End Property

    Overridable Overloads Sub Insert(ByVal Index As Integer, ByVal Value As CCustomValue)
        MyBase.BaseInsert(Index, Value)
    End Sub

    Overridable Overloads Sub Remove(ByVal Value As CCustomValue)
        MyBase.BaseRemove(Value)
    End Sub

    Overridable Overloads Function Contains(ByVal Value As CCustomValue) As Boolean
        Return MyBase.BaseContains(Value)
    End Function

    ''' <summary>
    ''' Builds a typed CCustomValue() array from the inner list, so callers need no cast per
    ''' element.
    ''' </summary>
    Overridable Overloads Function ToArray() As CCustomValue()
        Return CType(Me.InnerList.ToArray(GetType(CCustomValue)), CCustomValue())
    End Function

    Overridable Overloads Function IndexOf(ByVal Value As CCustomValue) As Integer
        Return Me.InnerList.IndexOf(Value)
    End Function

    ''' <summary>
    ''' IndexOf and LastIndexOf search the inner list directly, bypassing the base's Base* members,
    ''' and return -1 when nothing is found. Start is the first index searched: for [a, b, a],
    ''' IndexOf(a, 1) gives 2.
    ''' </summary>
    Overridable Overloads Function IndexOf(ByVal Value As CCustomValue, ByVal Start As Integer) As Integer
        Return Me.InnerList.IndexOf(Value, Start)
    End Function

    Overridable Overloads Function IndexOf(ByVal Value As CCustomValue, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return Me.InnerList.IndexOf(Value, Start, Count)
    End Function

    Overridable Overloads Function LastIndexOf(ByVal Value As CCustomValue) As Integer
        Return Me.InnerList.LastIndexOf(Value)
    End Function

    ''' <summary>
    ''' LastIndexOf searches backwards from Start toward index 0: for [a, b, a], LastIndexOf(a, 1)
    ''' gives 0; with Count, the search covers Count elements ending at Start.
    ''' </summary>
    Overridable Overloads Function LastIndexOf(ByVal Value As CCustomValue, ByVal Start As Integer) As Integer
        Return Me.InnerList.LastIndexOf(Value, Start)
    End Function

    Overridable Overloads Function LastIndexOf(ByVal Value As CCustomValue, ByVal Start As Integer, ByVal Count As Integer) As Integer
        Return Me.InnerList.LastIndexOf(Value, Start, Count)
    End Function

#End Region

End Class

Public Class CCollectionTemplate_SortedList
    Inherits CSortedListBase

#Region "Standard-Code"

    Overridable Overloads Sub Add(ByVal Key As CCustomKey, ByVal Value As CCustomValue)
        If ReferenceEquals(Key, Nothing) Then Throw New Exception("TCustomCollection.Add(): Key darf nicht Nothing sein")
        If ReferenceEquals(Value, Nothing) Then Throw New Exception("TCustomCollection.Add(): Value darf nicht Nothing sein")
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As CCustomKey) As CCustomValue
        Get
            ' Checks presence before reading, so a missing key throws instead of returning
            ' Nothing. A stored Nothing value cannot arise through Add or the setter, because both
            ' reject it.
            If Me.InnerList.IndexOfKey(Key) = -1 Then Throw New Exception("TCustomCollection.Item(): Eintrag nicht gefunden")
            Return CType(MyBase.Item(Key), CCustomValue)
        End Get
        Set(ByVal Value As CCustomValue)
            If ReferenceEquals(Key, Nothing) Then Throw New Exception("TCustomCollection.Item(): Key darf nicht Nothing sein")
            If ReferenceEquals(Value, Nothing) Then Throw New Exception("TCustomCollection.Item(): Value darf nicht Nothing sein")
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As CCustomKey)
        MyBase.BaseRemove(Key)
    End Sub

    ''' <summary>
    ''' KeyByIndex and ItemByIndex read by position in the inner list, so the same index pairs a key
    ''' with its value.
    ''' </summary>
    Overridable ReadOnly Property KeyByIndex(ByVal Index As Integer) As CCustomKey
        Get
            Return CType(Me.InnerList.GetKey(Index), CCustomKey)
        End Get
    End Property

    Overridable ReadOnly Property ItemByIndex(ByVal Index As Integer) As CCustomValue
        Get
            Return CType(Me.InnerList.GetByIndex(Index), CCustomValue)
        End Get
    End Property

    Overridable Overloads Function ContainsKey(ByVal Key As CCustomKey) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function

    ''' <summary>
    ''' A lookup result of -1 means the value is absent, which ContainsValue maps to False.
    ''' </summary>
    Overridable Overloads Function ContainsValue(ByVal Value As CCustomValue) As Boolean
        Return Me.InnerList.IndexOfValue(Value) >= 0
    End Function

    Overloads Function IndexOfKey(ByVal Key As CCustomKey) As Integer
        Return Me.InnerList.GetKeyList.IndexOf(Key)
    End Function

    Overloads Function IndexOfValue(ByVal Value As CCustomValue) As Integer
        Return Me.InnerList.GetValueList.IndexOf(Value)
    End Function

#End Region

End Class

Public Class CCollectionTemplate_Dictionary
    Inherits CDictionaryBase

#Region "Standard-Code"

    Overridable Overloads Sub Add(ByVal Key As CCustomKey, ByVal Value As CCustomValue)
        If ReferenceEquals(Key, Nothing) Then Throw New Exception("TCustomDictionaryBase.Add(): Key darf nicht Nothing sein")
        If ReferenceEquals(Value, Nothing) Then Throw New Exception("TCustomDictionaryBase.Add(): Value darf nicht Nothing sein")
        MyBase.BaseAdd(Key, Value)
    End Sub

    Overridable Shadows Default Property Item(ByVal Key As CCustomKey) As CCustomValue
        Get
            ' The cast returns Nothing if the base yields Nothing for a missing key; unlike the
            ' sorted list's getter, this one makes no presence check.
            Return CType(MyBase.Item(Key), CCustomValue)
        End Get
        Set(ByVal Value As CCustomValue)
            If ReferenceEquals(Key, Nothing) Then Throw New Exception("TCustomDictionaryBase.Item(): Key darf nicht Nothing sein")
            If ReferenceEquals(Value, Nothing) Then Throw New Exception("TCustomDictionaryBase.Item(): Value darf nicht Nothing sein")
            MyBase.Item(Key) = Value
        End Set
    End Property

    Overridable Overloads Sub Remove(ByVal Key As CCustomKey)
        MyBase.BaseRemove(Key)
    End Sub

    Overridable Overloads Function ContainsKey(ByVal Key As CCustomKey) As Boolean
        Return MyBase.BaseContainsKey(Key)
    End Function


#End Region

End Class

End Namespace
