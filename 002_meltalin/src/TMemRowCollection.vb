''' <summary>
''' The rows of a TMemTable. Add attaches a row to the table and raises its RowChanging and
''' RowChanged events; Find looks rows up by their primary key values.
''' </summary>
Public Class TMemRowCollection
    Implements IEnumerable

    Private _table As TMemTable
    Private _list As New ArrayList

    Public Sub New(ByVal Table As TMemTable)
        _table = Table
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _list.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As TMemRow
        Get
            Return DirectCast(_list(Index), TMemRow)
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object
        Get
            Return _list.SyncRoot
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return _list.IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Only a row of this table that is not in the collection can be added (ImportRow adds one that
    ''' carries the state copied from its source); a primary key that is there already throws
    ''' ConstraintException.
    ''' </summary>
    Public Sub Add(ByVal Row As TMemRow)
        If Row Is Nothing Then Throw New ArgumentNullException("Row")
        If Row.Table IsNot _table Then Throw New ArgumentException("This row already belongs to another table.")
        If _list.Contains(Row) Then Throw New ArgumentException("This row already belongs to this table.")
        If _table.PrimaryKey.Length > 0 Then
            Dim Keys(_table.PrimaryKey.Length - 1) As Object
            For i As Integer = 0 To Keys.Length - 1
                Keys(i) = Row(_table.PrimaryKey(i), DataRowVersion.Proposed)
            Next
            If Find(Keys) IsNot Nothing Then Throw New ConstraintException("The primary key value is already present.")
        End If
        _table.ChangingDataRow(Row, DataRowAction.Add)
        Row.AttachRow()
        Row._hasParentCollection = True
        _list.Add(Row)
        _table.ChangedDataRow(Row, DataRowAction.Add, Nothing)
    End Sub

    Public Function Add(ByVal ParamArray Values() As Object) As TMemRow
        Dim Row As TMemRow = _table.NewRow()
        Row.ItemArray = Values
        Add(Row)
        Return Row
    End Function

    Public Function Find(ByVal Key As Object) As TMemRow
        Return Find(New Object() {Key})
    End Function

    ''' <summary>
    ''' The row whose primary key columns equal Keys, in the order of PrimaryKey; Nothing when none
    ''' does. Deleted rows are not found.
    ''' </summary>
    Public Function Find(ByVal Keys() As Object) As TMemRow
        Dim PrimaryKey() As TMemColumn = _table.PrimaryKey
        If PrimaryKey.Length = 0 Then Throw New MissingPrimaryKeyException("Table doesn't have a primary key.")
        For Each Row As TMemRow In _list
            If Row.RowState = DataRowState.Deleted Then Continue For
            Dim Match As Boolean = True
            For i As Integer = 0 To PrimaryKey.Length - 1
                If Not Object.Equals(Row(PrimaryKey(i)), Keys(i)) Then
                    Match = False
                    Exit For
                End If
            Next
            If Match Then Return Row
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the row and takes it out of the collection at once.
    ''' </summary>
    Public Sub Remove(ByVal Row As TMemRow)
        Row.Delete()
        If Row.RowState = DataRowState.Deleted Then Row.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Takes the row out of the list and detaches it, without events.
    ''' </summary>
    Friend Sub RemoveInternal(ByVal Row As TMemRow)
        _list.Remove(Row)
        Row.DetachRow()
    End Sub

    Public Sub Clear()
        For Each Row As TMemRow In _list
            Row.DetachRow()
        Next
        _list.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator
    End Function
End Class

''' <summary>
''' The set a TMemTable belongs to; a table without a Locale of its own takes the set's.
''' </summary>
Public Class TMemTableSet
    Public Property Locale() As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
End Class
