Namespace Types
''' <summary>
''' Klasse zur Verwaltung von Daten mittels einer Hashtable
''' </summary>
<Serializable(), ScriptType()> _
Public MustInherit Class CDictionaryBase
    Implements System.Collections.IDictionary

    '''Internal hashtable for storing values. You don't have direct access 
    '''to this hashtable.
    Private _InnerList As System.Collections.IDictionary

    '''<summary>Gets the internal hashtable for storing the collection of values.</summary>
    '''<note>Eine Indiziereung wie bei ArrayList ist bei HashTables natürlich nicht möglich,
    ''' aber den Index kann man ja über die Keys abfragen, muss man nicht in eine Hashtable reinschreiben
    ''' Daher keine Getlist-Methode implementiert.</note>
    '''<seealso cref="CollectionBase.InnerList">System.Collections.CollectionBase.InnerList</seealso>
    Protected Overridable ReadOnly Property InnerList() As System.Collections.IDictionary
        Get
            Return _InnerList
        End Get
    End Property

    '''<summary>Allows the user to set the internal hashtable instance variable.</summary>
    '''<note>Wird hier nur zur Vollständigkeit aufgeführt, denn es wird ja nur die Refernez auf die Hashtable übergeben
    '''</note>
    Protected Friend Overridable Sub SetInnerList(ByVal Dictionary As System.Collections.IDictionary)
        ' Stored by reference, not copied. Every member reads this field, so passing Nothing makes
        ' them all throw.
        _InnerList = Dictionary
    End Sub

    '''<summary>Default constructor.</summary>
    Public Sub New()
        ' Hashtable keys are matched by Equals and GetHashCode and must not be Nothing.
        _InnerList = New Hashtable()
    End Sub

    '''<summary>Construction method that allows passing a Dictionary object as the
    '''internal storage collection for data.</summary>
    Public Sub New(ByVal Dictionary As System.Collections.IDictionary)
        ' Unlike the list base, the given dictionary is used directly rather than copied, so
        ' changes made through either side show up in both.
        _InnerList = Dictionary
    End Sub

    '''<summary>Virtual method for inserting values into the internal Hashtable instance.</summary>
    Protected Overridable Sub BaseAdd(ByVal key As Object, ByVal value As [Object])
        ' Throws ArgumentException for a key already present, whereas the item setter overwrites.
        _InnerList.Add(key, value)
    End Sub

    '''<summary>Implementation of System.Collections.IDictionary.Add.
    '''The work is delegated to the BaseAdd method.</summary>
    Private Sub IDictionaryAdd(ByVal key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
        BaseAdd(key, value)
    End Sub

    '''<summary>Removes all values from the Hashtable instance.</summary>
    Public Overridable Sub Clear() Implements System.Collections.IDictionary.Clear
        _InnerList.Clear()
    End Sub

    '''<summary>Internal method for determining if a key is contained in the Hashtable.</summary>
    Protected Overridable Function BaseContainsKey(ByVal Key As Object) As Boolean
        Return _InnerList.Contains(Key)
    End Function

    '''<summary>Implementation for System.Collections.IDictionary.Contains.
    '''The work for this is delegated to the BaseContainsKey method.</summary>
    Private Function IDictionaryContains(ByVal Key As Object) As Boolean Implements System.Collections.IDictionary.Contains
        Return BaseContainsKey(Key)
    End Function

    '''<summary>For descriptionof this method, seethe System.Collections.ICollection.CopyTo method.</summary>
    '''<note>only one Object (Value or Key)!</note>
    Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        _InnerList.CopyTo(array, index)
    End Sub

    '''<summary>Implementation for System.Collections.IDictionary.Count.
    '''This is implemented directly on the internal Hashtable.</summary>
    Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _InnerList.Count
        End Get
    End Property

    '''<summary>Implementation for System.Collections.IDictionary.GetEnumerator.
    '''For more information on thismethod, seethe internal Hashtable.GetEnumerator method.</summary>
    Public Overridable Function GetEnumerator() As System.Collections.IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
        ' With a Hashtable the order is unspecified, and changing the dictionary while enumerating
        ' makes the enumerator throw.
        Return _InnerList.GetEnumerator()
    End Function

    '''<summary>Implementation for System.Collections.IEnumerable.GetEnumerator.
    '''For more information on thismethod, see the internal Hashtable.GetEnumerator method.</summary>
    Private Function IEnumerableGetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _InnerList.GetEnumerator()
    End Function

    '''<summary>Implementation of System.Collections.IDictionary.IsFixedSize property. 
    '''For more information on thismember, see the internal Hashtable.IsFixedSize property.</summary>
    Public Overridable ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IDictionary.IsFixedSize
        Get
            Return _InnerList.IsFixedSize
        End Get
    End Property

    '''<summary>Implementation of System.Collections.IDictionary.IsReadOnly property. 
    '''For more information on thismember, see the internal Hashtable.IsReadOnly property.</summary>
    Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IDictionary.IsReadOnly
        Get
            Return _InnerList.IsReadOnly
        End Get
    End Property

    '''<summary>
    '''For description of this property, see System.Collections.ICollection.IsSynchronized.
    '''</summary>
    '''<seealso cref="System.Collections.ICollection.IsSynchronized">System.Collections.ICollection.IsSynchronized</seealso>
    Protected Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return _InnerList.IsSynchronized
        End Get
    End Property

    '''<summary>Implementation of System.Collections.IDictionary.Item property. 
    '''For more information on thismember, see the internal Hashtable.Item property.</summary>
    Default Protected Property IDictionaryitem(ByVal key As Object) As Object Implements System.Collections.IDictionary.Item
        Get
            ' A Hashtable returns Nothing for a missing key rather than throwing. The setter adds
            ' or overwrites and bypasses BaseAdd.
            Return _InnerList(key)
        End Get
        Set(ByVal Value As Object)
            _InnerList(key) = Value
        End Set
    End Property

    Protected Property Item(ByVal key As Object) As Object
        Get
            Return _InnerList(key)
        End Get
        Set(ByVal Value As Object)
            _InnerList(key) = Value
        End Set
    End Property

    '''<summary>The overridable access to an item by key; by default the same as Item.</summary>
    Protected Overridable Property BaseItem(ByVal key As Object) As Object
        Get
            Return Item(key)
        End Get
        Set(ByVal Value As Object)
            Item(key) = Value
        End Set
    End Property

    '''<summary>Implementation of System.Collections.IDictionary.Keys. 
    '''Returns the keys of the internal Hashtable.</summary>
    '''<seealso cref = "System.Collections.IDictionary.Keys">System.Collections.IDictionary.Keys</seealso>
    Public Overridable ReadOnly Property Keys() As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
        Get
            Return _InnerList.Keys
        End Get
    End Property

    '''<summary>Virtual method for removing elements from the internal Hashtable.</summary>
    Protected Overridable Sub BaseRemove(ByVal key As Object)
        ' A key that is not present is ignored.
        _InnerList.Remove(key)
    End Sub

    '''<summary>Implementation of System.Collections.IDictionary.Remove method.
    '''The bulk of the work is delegated to the BaseRemove method.</summary>
    Private Sub IDictionaryRemove(ByVal key As Object) Implements System.Collections.IDictionary.Remove
        BaseRemove(key)
    End Sub

    '''<summary>
    '''For description of this property, see ICollection.SyncRoot.
    '''</summary>
    '''<seealso cref="ICollection.SyncRoot">System.Collections.ICollection.SyncRoot</seealso>
    Protected Overridable ReadOnly Property SyncRoot() As System.Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return _InnerList.SyncRoot
        End Get
    End Property

    '''<summary>Implementation of System.Collections.IDictionary.Values. 
    '''For more information on thismember, see the internal Hashtable.Values property.</summary>
    Public Overridable ReadOnly Property Values() As System.Collections.ICollection Implements System.Collections.IDictionary.Values
        Get
            Return _InnerList.Values
        End Get
    End Property

    '''<summary>Returns True if the collection contains no elements</summary>
    Public Overridable Function IsEmpty() As Boolean
        Return _InnerList.Count = 0
    End Function

    Public Overridable Sub AddHash(ByVal HashTable As Collections.IDictionary, ByVal OverWriteIfKeyExists As Boolean)
        Dim KeyList As New ArrayList
        ' Keys are copied first so the loop does not enumerate a live key collection while this
        ' dictionary is being written. This matters when HashTable is this instance or shares its
        ' storage. Passing Nothing for HashTable throws here.
        KeyList.AddRange(HashTable.Keys)

        Dim i As Integer
        For i = 0 To KeyList.Count - 1
            Dim Key As Object = KeyList(i)
            Dim Value As Object = HashTable(Key)

            ' There is no rollback: keys handled before a conflicting one stay merged when the
            ' exception is thrown, and which keys came first depends on the source's key order.
            If Me.BaseContainsKey(KeyList(i)) Then
                If OverWriteIfKeyExists Then
                    ' Overwrites go through the default property straight to the storage, while
                    ' new keys go through BaseAdd, so a BaseAdd override sees only the new ones.
                    Me(Key) = Value
                Else
                    Throw New System.Exception("THashTableEx.AddHash: Übergebene HashTable enthält einen Key, der in der ZielHashTable schon vorhanden ist")
                End If
            Else
                Me.BaseAdd(Key, Value)
            End If
        Next
    End Sub


End Class
End Namespace
