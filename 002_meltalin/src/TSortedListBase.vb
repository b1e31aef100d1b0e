Imports System
Imports System.Collections

''' <summary>
''' Entries are kept ordered by key through the SortedList comparer, so all keys must be
''' comparable with each other.
''' </summary>
<Serializable()> _
    Public MustInherit Class TSortedListBase
    Implements IDictionary, ICloneable


    ''' <summary>
    ''' _InnerList is the backing field of the read-only InnerList auto-property, so the
    ''' constructors set it directly.
    ''' </summary>
    Public Sub New()
        _InnerList = New SortedList
    End Sub

    Public Sub New(initialCapacity As Integer)
        _InnerList = New SortedList(initialCapacity)
    End Sub

    Public Sub New(Comparer As IComparer)
        _InnerList = New SortedList(Comparer)
    End Sub

    Public Sub New(Comparer As IComparer, Capacity As Integer)
        _InnerList = New SortedList(Comparer, Capacity)
    End Sub

    Public Sub New(Dictionary As IDictionary)
        _InnerList = New SortedList(Dictionary)
    End Sub
    Public Sub New(Dictionary As IDictionary, Comparer As IComparer)
        _InnerList = New SortedList(Dictionary, Comparer)
    End Sub

    Protected Overridable ReadOnly Property InnerList As SortedList

#Region "BaseAdd, add, item, remove"
    Protected Overridable Sub BaseAdd(key As Object, value As Object)
        '  Adds an element with the specified key and value into the SortedList.
        _InnerList.Add(key, value)
    End Sub

    ''' <summary>
    ''' The IDictionary members are private and forward to the overridable Base methods. A
    ''' subclass that converts keys in BaseAdd, BaseContainsKey or BaseRemove therefore also
    ''' applies that conversion to calls made through IDictionary.
    ''' </summary>
    Private Sub Add(key As Object, value As Object) Implements IDictionary.Add
        ' wrappter
        BaseAdd(key, value)
    End Sub

    Public Overridable Sub Clear() Implements IDictionary.Clear
        ' Removes all elements from the SortedList.
        _InnerList.Clear()
    End Sub

    ''' <summary>
    ''' SortedList throws for a Nothing key here instead of returning False.
    ''' </summary>
    Protected Overridable Function BaseContainsKey(key As Object) As Boolean
        '  Determines whether the SortedList contains a specific key.
        Return _InnerList.IndexOfKey(key) >= 0
    End Function

    Private Function Contains(key As Object) As Boolean Implements IDictionary.Contains
        ' wrapper
        Return BaseContainsKey(key)
    End Function

    Public Overridable Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
        ' Copies the SortedList elements to a one-dimensional Array object.
        _InnerList.CopyTo(array, index)
    End Sub

    Public Overridable ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            ' Gets the number of elements contained in the SortedList.
            Return _InnerList.Count
        End Get
    End Property

    Public Overridable Function GetEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
        ' Returns an IDictionaryEnumerator for the SortedList.
        Return _InnerList.GetEnumerator()
    End Function

    Private Function GetEnumerator_IEnumerable() As IEnumerator Implements IEnumerable.GetEnumerator
        '  Returns an IDictionaryEnumerator for the SortedList.
        Return _InnerList.GetEnumerator()
    End Function

    Public Overridable ReadOnly Property IsFixedSize As Boolean Implements IDictionary.IsFixedSize

        Get
            '  Gets a value indicating whether the SortedList has a fixed size.
            Return _InnerList.IsFixedSize
        End Get
    End Property

    Public Overridable ReadOnly Property IsReadOnly As Boolean Implements IDictionary.IsReadOnly

        Get
            ' Gets a value indicating whether the SortedList is read-only.
            Return _InnerList.IsReadOnly
        End Get
    End Property

    Public Overridable ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized

        Get
            ' Gets a value indicating whether access to the SortedList is synchronized (thread safe).
            Return _InnerList.IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Unlike Add, Contains and Remove, this goes straight to the SortedList without passing
    ''' through an overridable Base member.
    ''' </summary>
    Protected Property Item(key As Object) As Object Implements IDictionary.Item
        Get
            Return _InnerList.Item(key)
            ' Gets or sets the value associated with a specific key in the SortedList.

        End Get
        Set
            'Gets or sets the value associated with a specific key in the SortedList.
            _InnerList.Item(key) = value
        End Set
    End Property

    Public Overridable ReadOnly Property Keys As ICollection Implements IDictionary.Keys
        Get
            ' Gets the keys in the SortedList.
            Return _InnerList.Keys
        End Get
    End Property

    Protected Overridable Sub BaseRemove(key As Object)
        ' Removes the element with the specified key from the SortedList.
        _InnerList.Remove(key)
    End Sub

    Private Sub Remove(key As Object) Implements IDictionary.Remove
        ' wrapper
        BaseRemove(key)
    End Sub
    Public Overridable ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            '  Gets an object that can be used to synchronize access to the SortedList.
            Return _InnerList.SyncRoot
        End Get
    End Property

    Public Overridable ReadOnly Property Values As ICollection Implements IDictionary.Values
        Get
            '  Gets the values in the SortedList.
            Return _InnerList.Values
        End Get
    End Property
#End Region


#Region "TSortedListBase"
    Protected Overridable Function BaseClone() As Object
        Return _InnerList.Clone
    End Function

    ''' <summary>
    ''' Returns a shallow SortedList copy, not an instance of this class, and the stored values
    ''' are shared with the original.
    ''' </summary>
    Private Function Clone() As Object Implements ICloneable.Clone
        ' Creates a shallow copy of the SortedList.
        Return BaseClone()
    End Function

    ''' <summary>
    ''' Index is the position in key order, not in insertion order.
    ''' </summary>
    Public Overridable Sub RemoveAt(Index As Integer)
        ' Removes the element at the specified index of the SortedList.
        _InnerList.RemoveAt(Index)
    End Sub

    ''' <summary>
    ''' SortedList rejects a capacity below Count.
    ''' </summary>
    Overridable Property Capacity As Integer
        ' Gets or sets the capacity of the SortedList.
        Get
            Return _InnerList.Capacity
        End Get
        Set
            _InnerList.Capacity = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a live view in key order that reflects later changes to the list.
    ''' </summary>
    Overridable Function GetKeyList() As IList
        ' Gets the keys in the SortedList.
        Return _InnerList.GetKeyList()
    End Function

    Overridable Function GetValueList() As IList
        ' Gets the values in the SortedList.
        Return _InnerList.GetValueList()
    End Function

    Overridable Sub TrimToSize()
        ' Sets the capacity to the actual number of elements.
        _InnerList.TrimToSize()
    End Sub

    Overridable Function IsEmpty() As Boolean
        ' ob Liste keine Items hat
        Return _InnerList.Count = 0
    End Function

    ''' <summary>
    ''' Keys are copied into an ArrayList first, so the loop does not enumerate HashTable.Keys
    ''' while entries are written; this also allows the list itself to be passed in.
    ''' </summary>
    Overridable Overloads Sub AddHash(HashTable As IDictionary, OverWriteIfKeyExists As Boolean)
        'HashTable-Werte zu neuer oder bereits belegter Liste hinzufügen
        Dim i As Integer
        Dim liste As New ArrayList
        liste.AddRange(HashTable.Keys)
        Dim key As Object
        Dim Value As Object

        For i = 0 To liste.Count - 1
            key = liste.Item(i)
            Value = HashTable.Item(key)
            ' Existing keys are overwritten through Item, so BaseAdd runs only for new keys.
            ' Without OverWriteIfKeyExists, the first existing key throws and the entries
            ' copied before it stay in the list.
            If BaseContainsKey(liste.Item(i)) Then
                If OverWriteIfKeyExists Then
                    Me.Item(key) = Value
                Else
                    Throw New Exception("THashTableEx.AddHash: Übergebene HashTable enthält einen Key, der in der ZielHashTable schon vorhanden ist")
                End If
            Else
                BaseAdd(key, Value)
            End If
        Next

    End Sub
#End Region

End Class
