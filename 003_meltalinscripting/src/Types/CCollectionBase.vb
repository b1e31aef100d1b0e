Namespace Types
''' <summary>
''' Klasse zur Verwaltung von Daten mittels eines Dynamisches Arrays für Werttypen
''' </summary>
<Serializable(), ScriptType()> _
Public MustInherit Class CCollectionBase
    Implements System.Collections.IList, ICloneable

    '''Reference to the members of the object for data manipulation.
    Private _InnerList As System.Collections.ArrayList

    '''<summary>The system collection class used to store information in this instance.</summary>
    '''<seealso cref="CollectionBase.InnerList">System.Collections.CollectionBase.InnerList</seealso>
    Protected Overridable ReadOnly Property InnerList() As System.Collections.ArrayList
        Get
            Return _InnerList
        End Get
    End Property

    '''<summary>Allows a class derived from
    '''CollectionBase to set the internal collection class member.</summary>
    Protected Friend Overridable Sub SetInnerList(ByVal InnerList As System.Collections.ArrayList)
        ' The given list is stored by reference, not copied, so changes made through either side
        ' are seen by both. Every member reads this field, so passing Nothing makes them all
        ' throw.
        _InnerList = InnerList
    End Sub

    '''<summary>Default constructor for the CollectionBase class.</summary>
    '''<seealso cref="System.Collections.CollectionBase.CollectionBase">System.Collections.CollectionBase.CollectionBase</seealso>
    Public Sub New()
        _InnerList = New ArrayList()
    End Sub

    '''<summary>Construction method that allows specifying an object implementing the System.Collections.ICollection interface to be used as the base set of elements for this instance.</summary>
    '''<seealso cref="System.Collections.CollectionBase.CollectionBase">System.Collections.CollectionBase.CollectionBase</seealso>
    Public Sub New(ByVal Collection As System.Collections.ICollection)
        ' The elements are copied into a new ArrayList; later changes to Collection are not
        ' reflected here.
        _InnerList = New ArrayList(Collection)
    End Sub

    '''<summary>Construction method that allows specifying the initial size
    '''of the internal collection class for this instance.</summary>
    '''<seealso cref="System.Collections.CollectionBase.CollectionBase">System.Collections.CollectionBase.CollectionBase</seealso>
    Public Sub New(ByVal Capacity As Integer)
        _InnerList = New ArrayList(Capacity)
    End Sub

    '''<summary>Virtual method for adding items to the data class.</summary>
    '''<param name="Value">An <see langword="Object"/> to add.</param>
    '''<returns>Integer - The index at which the value was inserted.</returns>
    '''<seealso cref="System.Collections.CollectionBase.List">System.Collections.CollectionBase.List</seealso>
    '''<remarks>Subclasses can override this method to change the behavior
    '''of the collection when adding items.</remarks>
    Protected Overridable Function BaseAdd(ByVal Value As [Object]) As Integer
        Return _InnerList.Add(Value)
    End Function

    '''<summary>Implementation of System.Collections.IList.Add.
    '''In CollectionBase, this method calls the virtual method BaseAdd.</summary>
    '''<param>See <see cref="System.Collections.IList.Add">this reference item</see>.</param>
    '''<seealso cref="System.Collections.IList.Add">System.Collections.IList.Add</seealso>
    Private Function IListAdd(ByVal Value As [Object]) As Integer Implements System.Collections.IList.Add
        ' Routing the interface call through BaseAdd lets a subclass override apply to callers
        ' that use IList as well.
        Return Me.BaseAdd(Value)
    End Function

    '''<summary>Removes all items from the data class.</summary>
    Public Overridable Sub Clear() Implements System.Collections.IList.Clear
        _InnerList.Clear()
    End Sub

    '''<summary>Virtual method to identify whether an item is contained
    '''in the data class.</summary>
    '''<param name="value">An object value.</param>
    '''<returns>A boolean value indicating the containment of the value.</returns>
    '''<seealso cref="System.Collections.IList.Contains">System.Collections.IList.Contains</seealso>
    '''<remarks>Subclasses can override this method to change the behavior
    '''of the collection when locating items.</remarks>
    Protected Overridable Function BaseContains(ByVal Value As [Object]) As Boolean
        Return _InnerList.Contains(Value)
    End Function

    '''<summary>Implementation of the System.Collections.IList.Contains method.</summary>
    '''<param>See <see cref="System.Collections.IList.Contains">this reference item</see>.</param>
    '''<seealso cref="System.Collections.IList.Contains">System.Collections.IList.Contains</seealso>
    Private Function IListContains(ByVal Value As [Object]) As Boolean Implements System.Collections.IList.Contains
        Return Me.BaseContains(Value)
    End Function

    '''<summary>Virtual method to copy the members of one indexed data object to another.</summary>
    '''<remarks>Subclasses can override this method to change the behavior
    '''of the collection when copying items.</remarks>
    Public Overridable Sub CopyTo(ByVal Array As System.Array, ByVal Index As Integer) Implements System.Collections.ICollection.CopyTo
        _InnerList.CopyTo(Array, Index)
    End Sub

    '''<summary>Implementation of the System.Collections.IList.Count property.</summary>
    Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _InnerList.Count
        End Get
    End Property

    '''<summary>Returns an IEnumerator object.</summary>
    '''<seealso cref="CollectionBase.GetEnumerator">System.Collections.CollectionBase.GetEnumerator</seealso>
    '''<remarks>The use of this method is the means by which you enumerate the
    '''items of the collection using a for each paradigm.</remarks>
    Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _InnerList.GetEnumerator()
    End Function

    '''<summary>Implementation of System.Collections.IList.IndexOf.
    '''This is implemented directly on the internal ArrayList instance.</summary>
    Private Function IListIndexOf(ByVal value As [Object]) As Integer Implements System.Collections.IList.IndexOf
        ' Unlike Add, Contains, Insert and Remove, this goes straight to the list, so a
        ' BaseContains override does not affect IList.IndexOf.
        Return _InnerList.IndexOf(value)
    End Function

    '''<summary>Virtual method to allow items to be inserted into the data class.</summary>
    '''<seealso cref="System.Collections.CollectionBase.InnerList">System.Collections.CollectionBase.InnerList</seealso>
    '''<remarks>Subclasses can override this method to change the behavior
    '''of the collection when inserting items.</remarks>
    Protected Overridable Sub BaseInsert(ByVal index As Integer, ByVal value As [Object])
        _InnerList.Insert(index, value)
    End Sub

    '''<summary>Implementation of System.Collections.IList.Insert.
    '''The actual work is delegated to the BaseInsert method.</summary>
    Private Sub IListInsert(ByVal index As Integer, ByVal value As [Object]) Implements System.Collections.IList.Insert
        BaseInsert(index, value)
    End Sub

    '''<summary>Implementation of the System.Collections.IList.IsFixedSize property.</summary>
    Public Overridable ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return _InnerList.IsFixedSize
        End Get
    End Property

    '''<summary>Implementation of the System.Collections.IList.IsReadOnly property.</summary>
    Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return _InnerList.IsReadOnly
        End Get
    End Property

    '''<summary>For description of this property, see
    '''System.Collections.ICollection.IsSynchronized.</summary>
    Protected Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return _InnerList.IsSynchronized
        End Get
    End Property

    '''<summary>Implementation of the System.Collections.IList.Item property.</summary>
    Default Protected Property IListItem(ByVal index As Integer) As [Object] Implements System.Collections.IList.Item
        Get
            ' Reads and writes bypass the Base methods; the index must be 0 to Count - 1, and the
            ' setter cannot append.
            Return _InnerList(index)
        End Get
        Set(ByVal Value As [Object])
            _InnerList(index) = Value
        End Set
    End Property

    '''<summary>Virtual method to remove a specific member from the data class.</summary>
    '''<remarks>Subclasses can override this method to change the removal behavior of the collection.</remarks>
    Protected Overridable Sub BaseRemove(ByVal Value As [Object])
        ' Only the first equal element is removed; a missing value is ignored without error.
        _InnerList.Remove(Value)
    End Sub

    '''<summary>Implementation of System.Collections.IList.Remove.
    '''The actual work is delegated to the BaseRemove method.</summary>
    Private Sub IListRemove(ByVal Value As [Object]) Implements System.Collections.IList.Remove
        Me.BaseRemove(Value)
    End Sub

    '''<summary>Removes the object at the given index.</summary>
    '''<param>See <see cref="IList.RemoveAt">this reference item</see>.</param>
    '''<seealso cref="IList.RemoveAt">System.Collections.IList.RemoveAt</seealso>
    '''<remarks>This isimplemented directly on the base ArrayList instance.</remarks>
    Public Overridable Sub RemoveAt(ByVal Index As Integer) Implements System.Collections.IList.RemoveAt
        ' Bypasses BaseRemove, so an override of BaseRemove does not see removals by index.
        _InnerList.RemoveAt(Index)
    End Sub

    '''<summary>For description of this property, see
    '''System.Collections.ICollection.SyncRoot.</summary>
    Protected Overridable ReadOnly Property SyncRoot() As System.Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return _InnerList.SyncRoot
        End Get
    End Property

    '''<summary>Virtual method to create a copy of this object and all its members.</summary>
    '''<remarks>Subclasses can override this method to change the cloning behavior 
    '''of the collection.</remarks>
    Protected Overridable Function BaseClone() As [Object]
        ' The result is an instance of the same class with its own list, and that list holds the
        ' same element references.
        Dim copy As CCollectionBase = DirectCast(Me.MemberwiseClone(), CCollectionBase)
        copy._InnerList = DirectCast(_InnerList.Clone(), System.Collections.ArrayList)
        Return copy
    End Function

    '''<summary>Implementation of System.ICloneable.Clone.
    '''The actual work is delegated to the BaseClone method.</summary>
    Private Function Clone() As [Object] Implements System.ICloneable.Clone
        ' Private, so a clone is only reachable through ICloneable.
        Return Me.BaseClone()
    End Function

    '''<summary>Performs an ArrayList.TrimToSize operation
    '''on the objects contained in this instance.</summary>
    '''<remarks>This effectively sets the capacity of the internal
    '''ArrayList object to the current count.</remarks>
    Public Overridable Sub TrimToSize()
        _InnerList.TrimToSize()
    End Sub

    '''<summary>Performs an ArrayList.Sort() on the contained in this instance.</summary>
    '''<remarks>The objects contained in the ArrayList must support the IComparable 
    '''interface for this type of sort.</remarks>
    Public Overridable Sub Sort()
        ' The sort is not stable, and elements that cannot be compared with each other make it
        ' throw InvalidOperationException.
        _InnerList.Sort()
    End Sub

    '''<summary>Performs an ArrayList.Sort(IComparer) on the with the specified Comparer.</summary>
    '''<remarks>The objects contained in the ArrayList must support the IComparable 
    ''' interface for this type of sort.</remarks>
    Public Overridable Sub Sort(ByVal Comparer As System.Collections.IComparer)
        ' Passing Nothing falls back to each element's IComparable.
        _InnerList.Sort(Comparer)
    End Sub

    '''<summary>Performs an ArrayList.Sort(Integer, Integer, IComparer) on the 
    '''with the specified Comparer between the provided index range.</summary>
    '''<remarks>The objects contained in the ArrayList must support the IComparable 
    ''' interface for this type of sort.</remarks>
    Public Overridable Sub Sort(ByVal Index As Integer, ByVal Count As Integer, ByVal Comparer As System.Collections.IComparer)
        _InnerList.Sort(Index, Count, Comparer)
    End Sub

    '''<summary>Performs an ArrayList.Reverse() on the contained objects.</summary>
    '''<remarks>All objects contained within the ArrayList
    ''' are reversed.</remarks>
    Public Overridable Sub Reverse()
        _InnerList.Reverse()

    End Sub

    '''<summary>Performs an ArrayList.Reverse(Integer, Integer) on the 
    '''with the specified starting location and range.</summary>
    '''<remarks>All objects contained within the range in the ArrayList
    ''' are reversed.</remarks>
    Public Overridable Sub Reverse(ByVal Index As Integer, ByVal Count As Integer)
        _InnerList.Reverse(Index, Count)
    End Sub

    '''<summary>Sets or gets the capacity of the data class.</summary>
    Public Overridable Property Capacity() As Integer
        Get
            Return _InnerList.Capacity
        End Get
        Set(ByVal value As Integer)
            ' A value below Count throws ArgumentOutOfRangeException.
            _InnerList.Capacity = value
        End Set
    End Property

    '''<summary>Allows the copying of values of a collection to
    '''the end of the data class.</summary>
    '''<remarks>No uniqueness check is made for the objects added.</remarks>
    Public Overridable Sub AddRange(ByVal Collection As System.Collections.ICollection)
        _InnerList.AddRange(Collection)
    End Sub

    '''<summary>Allows the insertion of values from a collection to
    '''any location within the data class.</summary>
    Public Overridable Sub InsertRange(ByVal Index As Integer, ByVal Collection As System.Collections.ICollection)
        _InnerList.InsertRange(Index, Collection)
    End Sub

    '''<summary>Allows the setting of the values in a collection within the 
    '''data class starting at the given index location.</summary>
    Public Overridable Sub SetRange(ByVal Index As Integer, ByVal Collection As System.Collections.ICollection)
        ' Overwrites existing elements and never grows the list; Index plus the size of Collection
        ' must not exceed Count.
        _InnerList.SetRange(Index, Collection)
    End Sub

    '''<summary>Allows the removal of a range of values from
    '''data class starting at the given location.</summary>
    Public Overridable Sub RemoveRange(ByVal Index As Integer, ByVal Count As Integer)
        _InnerList.RemoveRange(Index, Count)
    End Sub

    '''<summary>Searches for and removes all objects that equal the
    '''provided object.</summary>
    '''<remarks>Removes one occurrence at a time until the count
    '''no longer changes.</remarks>
    Protected Overridable Sub BaseDeleteItemsWhere(ByVal Value As [Object])
        While True
            Dim intCount As Integer = _InnerList.Count
            ' Each pass removes one occurrence and rescans from the start. For [a, b, a, a] and a,
            ' the count goes 4, 3, 2, 1, and the fourth pass removes nothing, which ends the loop.
            InnerList.Remove(Value)
            ' An unchanged count is the only exit, so the loop stops once no equal element
            ' remains.
            If intCount = _InnerList.Count Then
                Exit Sub
            End If
        End While
    End Sub


    '''<summary>Searches for matching objects in the underlying
    '''ArrayList, based on provided object.</summary>
    '''<remarks>Checks each object for matching equivalence
    '''using the Equals method.</remarks>
    Protected Overridable Function BaseValueCount(ByVal Value As [Object]) As Integer
        Dim intCount As Integer = 0
        For intObject As Integer = 0 To Count - 1
            ' Equals is called on the stored element, not on Value, so the element's own
            ' comparison decides, and every element must be non-Nothing.
            If _InnerList(intObject).Equals(Value) Then
                intCount += 1
            End If
        Next
        Return intCount
    End Function


    '''<summary>
    '''Returns True if the collection contains no elements
    '''</summary>
    Public Overridable Function IsEmpty() As Boolean
        Return _InnerList.Count = 0
    End Function

    '''<summary>
    '''Verschiebt einen Wert von einem Index an einen anderen.
    '''</summary>
    Public Overridable Sub Move(ByVal IndexFrom As Integer, ByVal IndexTo As Integer)
        ' IndexTo counts positions after the item has been taken out. For [A, B, C, D], Move(0, 2)
        ' gives [B, C, A, D].
        Dim tempitem As Object = _InnerList.Item(IndexFrom)
        _InnerList.RemoveAt(IndexFrom)
        ' IndexTo may be 0 to Count - 1 here. If it is outside that range, Insert throws after the
        ' item has already been removed, so the item is lost from the list.
        _InnerList.Insert(IndexTo, tempitem)
    End Sub

    Public Overridable Function CheckIndex(ByVal Index As Integer) As Boolean
        ' An empty list has no valid index, so this returns False for every value.
        If Index >= 0 AndAlso Index <= _InnerList.Count - 1 Then
            Return True
        End If
        Return False
    End Function


    '''<summary>
    ''' Kopiert Werte in das gewünschte Array
    '''</summary>
    Public Overridable Function ToArray(ByVal t As Type) As System.Array
        ' Throws if an element cannot be stored in an array of type t.
        Return _InnerList.ToArray(t)
    End Function

    '''<summary>
    ''' Kopiert Werte in das gewünschte Array
    ''' </summary>
    Public Overridable Function ToArray(ByVal t As Type, ByVal Start As Integer, ByVal Count As Integer) As System.Array
        'Bereich einschränken
        Start = max(Start, 0)
        Start = min(Start, _InnerList.Count)
        Count = min(Count, _InnerList.Count - Start)
        Count = max(Count, 0)

        ' A Count of 0 gives an empty array, and the loop below does not run.
        Dim Result As Array = Array.CreateInstance(t, Count)

        Dim i As Integer
        ' Element Start + k goes to slot k. With Start 2 and Count 3, elements 2, 3 and 4 fill
        ' slots 0, 1 and 2.
        For i = Start To Start + Count - 1
            Result.SetValue(_InnerList(i), i - Start)
        Next

        Return Result
    End Function

End Class
End Namespace
