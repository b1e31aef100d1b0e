''' <summary>
''' Abstract base for dictionaries that store their entries in an inner IDictionary, a new Hashtable
''' unless one is supplied, and forward the IDictionary members to it. Add, Contains and Remove
''' through the interface pass through overridable Base hooks, so a subclass can check keys or
''' values in one place. The interface indexer goes straight to the inner dictionary. AddHash merges
''' another dictionary using the same hooks.
''' </summary>
<Serializable()> _
Public MustInherit Class TDictionaryBase
    Implements System.Collections.IDictionary
  Protected Overridable ReadOnly Property InnerList() As IDictionary
    Get
      Return _InnerList
    End Get
  End Property

    ''' <summary>
    ''' The given dictionary becomes the storage as it is, so the caller and this object share its
    ''' entries.
    ''' </summary>
    Protected Friend Overridable Sub SetInnerList(ByVal Dictionary As IDictionary)
        _InnerList = Dictionary
    End Sub
    Private _InnerList As IDictionary

    Public Sub New()
    _InnerList = New Hashtable
  End Sub

  ''' <summary>
  ''' Same sharing as SetInnerList: entries added through the passed dictionary are visible here,
  ''' and the reverse.
  ''' </summary>
  Public Sub New(ByVal Dictionary As IDictionary)
    _InnerList = Dictionary
  End Sub

  ''' <summary>
  ''' With the default Hashtable, a key already present throws ArgumentException and a Nothing key
  ''' throws ArgumentNullException.
  ''' </summary>
  Protected Overridable Sub BaseAdd(ByVal key As Object, ByVal value As Object)
    InnerList.Add(key, value)
  End Sub

  Private Sub IDictionaryAdd(ByVal key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
    BaseAdd(key, value)
  End Sub

  Public Overridable Sub Clear() Implements System.Collections.IDictionary.Clear
    InnerList.Clear()
  End Sub

  Protected Overridable Function BaseContainsKey(ByVal Key As Object) As Boolean
    Return InnerList.Contains(Key)
  End Function

  Private Function IDictionaryContains(ByVal Key As Object) As Boolean Implements System.Collections.IDictionary.Contains
    Return BaseContainsKey(Key)
  End Function

  Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    InnerList.CopyTo(array, index)
  End Sub

  Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return InnerList.Count
    End Get
  End Property

  Public Overridable Function GetEnumerator() As System.Collections.IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
    Return InnerList.GetEnumerator
  End Function

  ''' <summary>
  ''' Routes For Each through the overridable GetEnumerator, so one override covers both
  ''' enumerators.
  ''' </summary>
  Private Function IEnumerableGetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function

  Public Overridable ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IDictionary.IsFixedSize
    Get
      Return InnerList.IsFixedSize
    End Get
  End Property

  Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IDictionary.IsReadOnly
    Get
      Return InnerList.IsReadOnly
    End Get
  End Property

  Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return InnerList.IsSynchronized
    End Get
  End Property

  ''' <summary>
  ''' No hook here. With a Hashtable, reading a missing key returns Nothing, and setting adds or
  ''' replaces the entry.
  ''' </summary>
  Private Property IDictionaryItem(ByVal key As Object) As Object Implements System.Collections.IDictionary.Item
    Get
      Return InnerList.Item(key)
    End Get
    Set(ByVal Value As Object)
      InnerList.Item(key) = Value
    End Set
  End Property

  Protected Property Item(ByVal key As Object) As Object
    Get
      Return InnerList.Item(key)
    End Get
    Set(ByVal Value As Object)
      InnerList.Item(key) = Value
    End Set
  End Property

  ''' <summary>
  ''' The overridable access to an item by key; by default the same as Item.
  ''' </summary>
  Protected Overridable Property BaseItem(ByVal key As Object) As Object
    Get
      Return Item(key)
    End Get
    Set(ByVal Value As Object)
      Item(key) = Value
    End Set
  End Property

  Public Overridable ReadOnly Property Keys() As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
    Get
      Return InnerList.Keys
    End Get
  End Property

  Protected Overridable Sub BaseRemove(ByVal key As Object)
    InnerList.Remove(key)
  End Sub

  Private Sub IDictionaryRemove(ByVal key As Object) Implements System.Collections.IDictionary.Remove
    BaseRemove(key)
  End Sub

  Public Overridable ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return InnerList.SyncRoot
    End Get
  End Property

  Public Overridable ReadOnly Property Values() As System.Collections.ICollection Implements System.Collections.IDictionary.Values
    Get
      Return InnerList.Values
    End Get
  End Property

  Public Overridable Function IsEmpty() As Boolean
    Return InnerList.Count = 0
  End Function

  Public Overridable Sub AddHash(ByVal HashTable As System.Collections.IDictionary, _
    ByVal OverWriteIfKeyExists As Boolean)
    Dim i As Integer
    ' Takes a snapshot of the keys first, so writes during the loop cannot invalidate an
    ' enumerator over the source, as when the source is this object's own storage.
    Dim Keys As New ArrayList
    Keys.AddRange(HashTable.Keys)
    For i = 0 To Keys.Count - 1
      Dim key As Object = Keys(i)
      Dim Value As Object = HashTable.Item(key)
      ' Not all-or-nothing: when a key already exists and overwriting is off, keys handled earlier
      ' in the loop stay added before the exception is thrown. Keys come in the source's
      ' enumeration order, which for a Hashtable is not defined.
      If BaseContainsKey(Keys(i)) Then
        If OverWriteIfKeyExists Then
          ' Overwrites through the interface indexer, which bypasses the BaseItem hook.
          CType(Me, IDictionary).Item(key) = Value
        Else
          Throw New Exception("THashTableEx.AddHash: Übergebene HashTable enthält " & _
                              "einen Key, der in der ZielHashTable schon vorhanden ist")
        End If
      Else
        BaseAdd(key, Value)
      End If
    Next

  End Sub
End Class
