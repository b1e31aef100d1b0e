' Wraps a TArray so that every add, insert, remove, item set and sort raises a cancellable Before
' event and, if nothing cancelled it, matching After events. Each Before event carries a fresh
' TBoolVar that starts False; a handler cancels the change by setting its var to True. Add, insert
' and remove calls pass through up to three gates in a fixed order: BeforeCountChange, then
' BeforeAddInsert or BeforeDeleting, then the operation's own event. The first gate that comes
' back True ends the call, the list is left unchanged and no After event fires. After a change,
' the After events fire in reverse order: the specific one, then the group one, then
' AfterCountChange.
Imports meltalin.VarPointer

Namespace Tree
    ''' <summary>
    ''' A TArray, used to cancel modifications and throwing an Event, if some were done with the Array.
    ''' </summary>
    Public Class TEventArray
        Inherits TArray

        ''' <summary>
        ''' Event will be thrown, before something will be added or inserted; you can cancel the addition or insertion
        ''' by canceling this one.
        ''' </summary>
        Public Event BeforeAddInsert(Cancel As TBoolVar)

        ''' <summary>
        ''' Event will be thrown, when everything before was done and is finished without cancel.
        ''' </summary>
        Public Event AfterAddInsert()

        ''' <summary>
        ''' Event will be thrown, before something will be deleted from the Array. 
        ''' Clear will not be affected by this event.
        ''' </summary>
        Public Event BeforeDeleting(Cancel As TBoolVar)

        ''' <summary>
        ''' Event will be thrown, when everything before was done and is finished without cancel.
        ''' </summary>
        Public Event AfterDeleting()
        ''' <summary>
        ''' Raised first by every Add, Insert, AddRange, InsertRange, Remove, RemoveAt and
        ''' RemoveRange. It is not raised by the item setter or by Sort, because those keep Count
        ''' the same.
        ''' </summary>
        Public Event BeforeCountChange(Cancel As TBoolVar)
        Public Event AfterCountChange()

        ''' <summary>
        ''' AddedPosition in AfterAdd is the index that the base Add returned.
        ''' </summary>
        Public Event BeforeAdd(Value As Object, Cancel As TBoolVar)
        Public Event AfterAdd(Value As Object, AddedPosition As Integer)
        Public Event BeforeInsert(Value As Object, Cancel As TBoolVar)
        Public Event AfterInsert(Value As Object, AddedPosition As Integer)
        Public Event BeforeItemSet(CurrentValue As Object, NewValue As Object, Index As Integer, Cancel As TBoolVar)
        Public Event AfterItemSet(NewValue As Object, Index As Integer)

        Public Event BeforeAddRange(Collection As ICollection, Cancel As TBoolVar)
        Public Event AfterAddRange(Collection As ICollection)
        Public Event BeforeInsertRange(Index As Integer, Collection As ICollection, Cancel As TBoolVar)
        Public Event AfterInsertRange(Index As Integer, Collection As ICollection)
        ''' <summary>
        ''' Shared by Remove and RemoveAt, so a handler sees the value and its position for both.
        ''' </summary>
        Public Event BeforeRemove(Value As Object, Index As Integer, Cancel As TBoolVar)
        Public Event AfterRemove(OldValue As Object, OldIndex As Integer)
        Public Event BeforeRemoveRange(Index As Integer, Count As Integer, Cancel As TBoolVar)
        Public Event AfterRemoveRange(OldIndex As Integer, OldCount As Integer)

        Public Event BeforeSort(Cancel As TBoolVar)
        Public Event AfterSort()

        ''' <summary>
        ''' When any gate cancels, Exit Function leaves the default Integer result, 0, and the
        ''' element is not added.
        ''' </summary>
        Public Overrides Function Add(Value As Object) As Integer
            If CancelCountChange() Then Exit Function
            If CancelAddInsert() Then Exit Function
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeAdd(Value, Cancel)
            If Cancel.var Then Exit Function
            ' The base index is stored in the function result so that AfterAdd can report where
            ' the value landed.
            Add = MyBase.add(Value)
            RaiseEvent AfterAdd(Value, add)
            RaiseEvent AfterAddInsert()
            RaiseEvent AfterCountChange()
        End Function

        Public Overrides Sub Insert(Index As Integer, Value As Object)
            If CancelCountChange() Then Exit Sub
            If CancelAddInsert() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeInsert(Value, Cancel)
            If Cancel.var Then Exit Sub
            MyBase.insert(Index, Value)
            RaiseEvent AfterInsert(Value, Index)
            RaiseEvent AfterAddInsert()
            RaiseEvent AfterCountChange()
        End Sub

        Public Overrides Sub AddRange(Collection As ICollection)
            If CancelCountChange() Then Exit Sub
            If CancelAddInsert() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeAddRange(Collection, Cancel)
            If Cancel.var Then Exit Sub
            ' AfterAddRange gets the same Collection reference, not the positions the elements
            ' were given.
            MyBase.AddRange(Collection)
            RaiseEvent AfterAddRange(Collection)
            RaiseEvent AfterAddInsert()
            RaiseEvent AfterCountChange()
        End Sub

        Public Overrides Sub InsertRange(Index As Integer, Collection As ICollection)
            If CancelCountChange() Then Exit Sub
            If CancelAddInsert() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeInsertRange(Index, Collection, Cancel)
            If Cancel.var Then Exit Sub
            MyBase.InsertRange(Index, Collection)
            RaiseEvent AfterInsertRange(Index, Collection)
            RaiseEvent AfterAddInsert()
            RaiseEvent AfterCountChange()
        End Sub

        Default Public Overrides Property Item(Index As Integer) As Object
            Get
                Return MyBase.Item(Index)
            End Get
            Set(value As Object)
                Dim Cancel As New TBoolVar(False)
                ' The current value is read before the handlers run, so they can compare old and
                ' new. A set raises only this pair of events, never the count or add/insert gates.
                RaiseEvent BeforeItemSet(MyBase.Item(Index), value, Index, Cancel)
                If Cancel.var Then Exit Property
                MyBase.Item(Index) = value
                RaiseEvent AfterItemSet(value, Index)
            End Set
        End Property

        Public Overrides Sub Remove(Value As Object)
            If CancelCountChange() Then Exit Sub
            If CancelDeleting() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            ' The position is looked up before removal, because afterwards the value is gone and
            ' its old index could not be found. That old index is what BeforeRemove and
            ' AfterRemove report.
            Dim Index = MyBase.IndexOf(Value)
            RaiseEvent BeforeRemove(Value, Index, Cancel)
            If Cancel.var Then Exit Sub
            MyBase.Remove(Value)
            RaiseEvent AfterRemove(Value, Index)
            RaiseEvent AfterDeleting()
            RaiseEvent AfterCountChange()
        End Sub

        Public Overrides Sub RemoveAt(Index As Integer)
            If CancelCountChange() Then Exit Sub
            If CancelDeleting() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            Dim Value As Object
            ' The element is read first so BeforeRemove can show it. The count and deleting gates
            ' have already fired by this point, even when Index turns out to be invalid.
            Try
                Value = MyBase.Item(Index)
            Catch
                ' Any failure in the read is replaced by a plain Exception whose message holds the
                ' Index, so the original exception type is not passed on.
                Throw New Exception("TEventArray.Remove(" & Index & "): Der Index liegt außerhalb des gültigen Bereiches")
            End Try
            RaiseEvent BeforeRemove(Value, Index, Cancel)
            If Cancel.var Then Exit Sub
            MyBase.RemoveAt(Index)
            RaiseEvent AfterRemove(Value, Index)
            RaiseEvent AfterDeleting()
            RaiseEvent AfterCountChange()
        End Sub

        Public Overrides Sub RemoveRange(Index As Integer, Count As Integer)
            If CancelCountChange() Then Exit Sub
            If CancelDeleting() Then Exit Sub
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeRemoveRange(Index, Count, Cancel)
            If Cancel.var Then Exit Sub
            MyBase.RemoveRange(Index, Count)
            ' The arguments are reported as given. Once removal is done, the removed elements are
            ' no longer available to AfterRemoveRange.
            RaiseEvent AfterRemoveRange(Index, Count)
            RaiseEvent AfterDeleting()
            RaiseEvent AfterCountChange()
        End Sub

        ''' <summary>
        ''' The three Sort overloads share one pattern. Only BeforeSort can cancel, and AfterSort
        ''' fires after the base sort with no details of what moved.
        ''' </summary>
        Public Overrides Sub Sort(Index As Integer, Count As Integer, Comparer As IComparer)
            If CancelSort() Then Exit Sub
            MyBase.Sort(Index, Count, Comparer)
            RaiseEvent AfterSort()
        End Sub

        Public Overrides Sub Sort()
            If CancelSort() Then Exit Sub
            MyBase.Sort()
            RaiseEvent AfterSort()
        End Sub

        Public Overrides Sub Sort(Comparer As IComparer)
            If CancelSort() Then Exit Sub
            MyBase.Sort(Comparer)
            RaiseEvent AfterSort()
        End Sub

#Region "private Helper Functions"

        ''' <summary>
        ''' Each helper raises its event with a new flag that starts False. If no handler is
        ''' attached, RaiseEvent does nothing and the helper returns False, so the operation goes
        ''' ahead. All handlers of one event share the same flag object, so a later handler can
        ''' reset a True set by an earlier one; the last write wins.
        ''' </summary>
        Private Function CancelSort() As Boolean
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeSort(Cancel)
            Return Cancel.var
        End Function

        Private Function CancelAddInsert() As Boolean
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeAddInsert(Cancel)
            Return Cancel.var
        End Function

        Private Function CancelDeleting() As Boolean
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeDeleting(Cancel)
            Return Cancel.var
        End Function

        ''' <summary>
        ''' Called before the add/insert or deleting gate in every count-changing method, so a
        ''' cancel here stops the call before the more specific events are raised.
        ''' </summary>
        Private Function CancelCountChange() As Boolean
            Dim Cancel As New TBoolVar(False)
            RaiseEvent BeforeCountChange(Cancel)
            Return Cancel.var
        End Function

#End Region

    End Class

End Namespace
