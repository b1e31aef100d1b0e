''' <summary>
''' Eine allgemeine Collection.
''' </summary>
<Serializable()> _
Public MustInherit Class TCollectionBase
    Implements System.Collections.IList, ICloneable, ICollectionBaseManagement

    ''' <summary>
    ''' Holds every element, and nearly all members forward to it through InnerList. SetInnerList
    ''' and the ICollectionBaseManagement property replace it with the list they are given, without
    ''' copying, so the caller and this collection then share one list.
    ''' </summary>
    Private _InnerList As ArrayList

    ''' <summary>
    ''' Private, so the list can be read or swapped only by code that casts the collection to
    ''' ICollectionBaseManagement. It uses the field directly and so ignores an override of
    ''' InnerList.
    ''' </summary>
    Private Property ICollectionBaseManagementInnerList() As ArrayList Implements ICollectionBaseManagement.InnerList
        Get
            Return _InnerList
        End Get
        Set(ByVal value As ArrayList)
            _InnerList = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable, so a subclass can point the forwarding members at another list. BaseClone
    ''' copies whatever this returns.
    ''' </summary>
    Protected Overridable ReadOnly Property InnerList() As ArrayList
        Get
            Return _InnerList
        End Get
    End Property

    Protected Friend Overridable Sub SetInnerList(ByVal InnerList As ArrayList)
        _InnerList = InnerList
    End Sub

    Public Sub New()
        _InnerList = New ArrayList
    End Sub


    ''' <summary>
    ''' Copies the elements of Collection into a new list, so later changes to the source are not
    ''' seen here.
    ''' </summary>
    Public Sub New(ByVal Collection As ICollection)
        _InnerList = New ArrayList(Collection)
    End Sub

    Public Sub New(ByVal Capacity As Integer)
        _InnerList = New ArrayList(Capacity)
    End Sub

    ''' <summary>
    ''' IList.Add routes here, so overriding it lets a subclass check or convert values added
    ''' through the interface. AddRange, InsertRange and SetRange write to the list directly and
    ''' skip this hook.
    ''' </summary>
    Protected Overridable Function BaseAdd(ByVal Value As Object) As Integer
        Return InnerList.Add(Value)
    End Function

    Private Function IListAdd(ByVal Value As Object) As Integer Implements System.Collections.IList.Add
        Return BaseAdd(Value)
    End Function

    Public Overridable Sub Clear() Implements System.Collections.IList.Clear
        InnerList.Clear()
    End Sub

    Protected Overridable Function BaseContains(ByVal Value As Object) As Boolean
        Return InnerList.Contains(Value)
    End Function

    Private Function IListContains(ByVal Value As Object) As Boolean Implements System.Collections.IList.Contains
        Return BaseContains(Value)
    End Function

    Public Overridable Sub CopyTo(ByVal Array As System.Array, ByVal Index As Integer) Implements System.Collections.ICollection.CopyTo
        InnerList.CopyTo(Array, Index)
    End Sub

    Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return InnerList.Count
        End Get
    End Property

    Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return InnerList.GetEnumerator
    End Function

    ''' <summary>
    ''' Unlike Add, Contains, Insert and Remove, IndexOf and the interface indexer below go straight
    ''' to the list with no overridable hook.
    ''' </summary>
    Private Function IListIndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return InnerList.IndexOf(value)
    End Function

    Protected Overridable Sub BaseInsert(ByVal index As Integer, ByVal value As Object)
        InnerList.Insert(index, value)
    End Sub

    Private Sub IListInsert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        BaseInsert(index, value)
    End Sub

    Public Overridable ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return InnerList.IsFixedSize
        End Get
    End Property

    Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return InnerList.IsReadOnly
        End Get
    End Property

    Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return InnerList.IsSynchronized
        End Get
    End Property

    Private Property IListItem(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return InnerList.Item(index)
        End Get
        Set(ByVal Value As Object)
            InnerList.Item(index) = Value
        End Set
    End Property


    Protected Property Item(ByVal Index As Integer) As Object
        Get
            Return InnerList.Item(Index)
        End Get
        Set(ByVal Value As Object)
            InnerList.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' The overridable access to an item by index; by default the same as Item.
    ''' </summary>
    Protected Overridable Property BaseItem(ByVal Index As Integer) As Object
        Get
            Return Item(Index)
        End Get
        Set(ByVal Value As Object)
            Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads or writes index Count - 1. On an empty list that is -1, and the ArrayList throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Protected Property BaseLastItem() As Object
        Get
            Return InnerList.Item(InnerList.Count - 1)
        End Get
        Set(ByVal Value As Object)
            InnerList.Item(InnerList.Count - 1) = Value
        End Set
    End Property

    ''' <summary>
    ''' Removes only the first element equal to Value; an absent value is ignored without error.
    ''' </summary>
    Protected Overridable Sub BaseRemove(ByVal Value As Object)
        InnerList.Remove(Value)
    End Sub

    Private Sub IListRemove(ByVal Value As Object) Implements System.Collections.IList.Remove
        BaseRemove(Value)
    End Sub

    Public Overridable Sub RemoveAt(ByVal Index As Integer) Implements System.Collections.IList.RemoveAt
        InnerList.RemoveAt(Index)
    End Sub

    Public Overridable ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return InnerList.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' The clone is an instance of the same class with its own list, and the elements are shared.
    ''' </summary>
    Protected Overridable Function BaseClone() As Object
        ' MemberwiseClone copies every field, including those of a subclass, as shallow
        ' references, so the copy starts out sharing the original's list.
        Dim copy As TCollectionBase = DirectCast(Me.MemberwiseClone(), TCollectionBase)
        ' Gives the copy a list of its own; without this, adding to the clone would also change
        ' the original.
        copy._InnerList = DirectCast(InnerList.Clone(), ArrayList)
        Return copy
    End Function

    Private Function ICloneableClone() As Object Implements System.ICloneable.Clone
        Return BaseClone()
    End Function

    Public Overridable Sub TrimToSize()
        InnerList.TrimToSize()
    End Sub

    Public Overridable Sub Sort()
        InnerList.Sort()
    End Sub

    Public Overridable Sub Sort(ByVal Comparer As System.Collections.IComparer)
        InnerList.Sort(Comparer)
    End Sub

    Public Overridable Sub Sort(ByVal Index As Integer, ByVal Count As Integer, ByVal Comparer As System.Collections.IComparer)
        InnerList.Sort(Index, Count, Comparer)
    End Sub


    Public Overridable Sub Reverse()
        InnerList.Reverse()
    End Sub

    Public Overridable Sub Reverse(ByVal Index As Integer, ByVal Count As Integer)
        InnerList.Reverse(Index, Count)
    End Sub

    Public Overridable Property Capacity() As Integer
        Get
            Return InnerList.Capacity
        End Get
        Set(ByVal Value As Integer)
            InnerList.Capacity = Value
        End Set
    End Property

    Public Overridable Sub AddRange(ByVal Collection As ICollection)
        InnerList.AddRange(Collection)
    End Sub

    Public Overridable Sub InsertRange(ByVal Index As Integer, ByVal Collection As ICollection)
        InnerList.InsertRange(Index, Collection)
    End Sub

    Public Overridable Sub SetRange(ByVal Index As Integer, ByVal Collection As ICollection)
        InnerList.SetRange(Index, Collection)
    End Sub

    Public Overridable Sub RemoveRange(ByVal Index As Integer, ByVal Count As Integer)
        InnerList.RemoveRange(Index, Count)
    End Sub

    ''' <summary>
    ''' Removes every element equal to Value by calling Remove until the count stops falling or the
    ''' list is empty. For [a, b, a] and a, the count goes from 3 to 2, then from 2 to 1, then stays
    ''' the same, and the loop ends with [b]. Each pass scans from the start again.
    ''' </summary>
    Protected Overridable Sub BaseDeleteItemsWhere(ByVal _
                                                              Value As Object)
        Do
            Dim i As Integer = InnerList.Count
            InnerList.Remove(Value)
            If i = InnerList.Count Then Exit Do
        Loop Until InnerList.Count = 0
    End Sub

    ''' <summary>
    ''' Counts the elements for which element.Equals(Value) is true. A Nothing element throws
    ''' NullReferenceException because Equals is called on the element.
    ''' </summary>
    Protected Overridable Function BaseValueCount(ByVal Value As Object) As Integer
        Dim _Count As Integer
        For _i As Integer = 0 To Count - 1
            If InnerList.Item(_i).Equals(Value) Then _Count += 1
        Next

        Return _Count
    End Function

    Public Overridable Function IsEmpty() As Boolean
        IsEmpty = (InnerList.Count = 0)
    End Function

    ''' <summary>
    ''' IndexTo is a position in the list after the element is taken out. For [a, b, c, d], Move(0,
    ''' 2) removes a, giving [b, c, d], and inserts it at 2, giving [b, c, a, d]. IndexTo may be at
    ''' most Count - 1.
    ''' </summary>
    Public Overridable Sub Move(ByVal IndexFrom As Integer, ByVal IndexTo As Integer)
        Dim xFrom As Object = InnerList.Item(IndexFrom)
        InnerList.RemoveAt(IndexFrom)
        InnerList.Insert(IndexTo, xFrom)
    End Sub

    ''' <summary>
    ''' True only for 0 to Count - 1, so it is always False on an empty list.
    ''' </summary>
    Public Overridable Function CheckIndex(ByVal Index As Integer) As Boolean
        Return Index >= 0 AndAlso Index <= InnerList.Count - 1
    End Function

    Public Overridable Function ToArray(ByVal t As Type) As System.Array
        Return InnerList.ToArray(t)
    End Function

    Public Overridable Function ToArray(ByVal t As Type, ByVal Start As Integer, ByVal Count As Integer) As System.Array
        ' Start is bounded to 0..Count and Count to what remains after Start, so bad arguments
        ' give a shorter or empty array instead of an exception. With 5 elements, Start 3 and
        ' Count 10 become 3 and 2, returning elements 3 and 4.
        Start = meltalinFunctions.Max(Start, 0)
        Start = meltalinFunctions.Min(Start, InnerList.Count)
        Count = meltalinFunctions.Min(Count, InnerList.Count - Start)
        Count = meltalinFunctions.Max(Count, 0)

        ' The array has element type t, and SetValue throws InvalidCastException when an element
        ' cannot be stored as t.
        ToArray = System.Array.CreateInstance(t, Count)

        For _i As Integer = Start To Start + Count - 1
            ToArray.SetValue(InnerList.Item(_i), _i - Start)
        Next
    End Function


    ''' <summary>
    ''' Keeps only the window of Count elements starting at Start, with the same bounding as
    ''' ToArray. The tail is removed first so that Start still indexes the same element. With 10
    ''' elements, Start 2 and Count 3 give Bis 5: 5 items are removed at 5, then 2 at 0, leaving the
    ''' original elements 2, 3 and 4.
    ''' </summary>
    Public Sub SelectLimit(ByVal Start As Integer, ByVal Count As Integer)
        Start = meltalinFunctions.Max(Start, 0)
        Start = meltalinFunctions.Min(Start, InnerList.Count)
        Count = meltalinFunctions.Min(Count, InnerList.Count - Start)
        Count = meltalinFunctions.Max(Count, 0)

        Dim Bis As Integer = Start + Count
        InnerList.RemoveRange(Bis, InnerList.Count - Bis)
        InnerList.RemoveRange(0, Start)
    End Sub

End Class
