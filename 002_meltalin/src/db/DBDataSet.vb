' Holds a set of named TDataTable objects and drives them as one unit. TDataSetTableCollection
' stores each table twice: in an ArrayList for position and enumeration order, and in a Hashtable
' keyed by TableName. Add and Clear keep the two stores in step. TDBDataSet creates each table
' against a TDataBase and lets it load data or schema first. It registers the table under a lock
' only after that, so a duplicate name fails after the load has already run. Bulk operations such
' as Update, AcceptChanges, RejectChanges, the row counters and GetSize walk the tables in the
' order they were added.
Namespace db
Public Class TDataSetTableCollection
    Implements ICollection
    ''' <summary>
    ''' Gives index access and enumeration in insertion order. It holds the same tables as hash,
    ''' because Add and Clear are the only members that write to either store.
    ''' </summary>
    Private List As New ArrayList
    ''' <summary>
    ''' Maps TableName to table for Item(String) and Contains. Hashtable string keys compare with
    ''' String.Equals, so lookups are case-sensitive.
    ''' </summary>
    Private hash As New Hashtable
    Sub Add(ByVal dt As TDataTable)
        ' The duplicate check runs before either store is touched, so a rejected table leaves List
        ' and hash unchanged. Names are compared as given, so two tables with an empty name also
        ' collide.
        If Contains(dt.TableName) Then Throw New Exception("Tabelle " & dt.TableName & " existiert schon")
        hash.Add(dt.TableName, dt)
        List.Add(dt)
    End Sub
    Sub Clear()
        hash.Clear()
        List.Clear()
    End Sub

    ''' <summary>
    ''' Position follows Add order. An index outside 0..Count-1 raises the ArrayList's
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Index As Integer) As TDataTable
        Get
            Return CType(List(Index), TDataTable)
        End Get
    End Property
    Default ReadOnly Property Item(ByVal Table As String) As TDataTable
        Get
            ' Checked first because a Hashtable returns Nothing for an unknown key. This turns a
            ' missing table into an exception that carries the requested name.
            CheckKeyException(Table)
            Return CType(hash(Table), TDataTable)
        End Get
    End Property

    Private Sub CheckKeyException(ByVal Table As String)
        If Not Contains(Table) Then Throw New Exception("Tabelle " & Table & " nicht gefunden.")
    End Sub

    Function Contains(ByVal Table As String)
        Return hash.Contains(Table)
    End Function

    Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        List.CopyTo(array, index)
    End Sub

    ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return List.Count
        End Get
    End Property

    ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return List.IsSynchronized
        End Get
    End Property

    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return List.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the list, so For Each sees tables in the order they were added.
    ''' </summary>
    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return List.GetEnumerator
    End Function

End Class
Public Class TDBDataSetSimpleBase

    Private _Tables As New TDataSetTableCollection
    Public ReadOnly Property Tables() As TDataSetTableCollection
        Get
            Return _Tables
        End Get
    End Property

    ''' <summary>
    ''' Only unregisters the tables from the collection; the TDataTable objects themselves are not
    ''' cleared here.
    ''' </summary>
    Sub Clear()
        Tables.Clear()
    End Sub

    Sub AcceptChanges()
        For Each dt As TDataTable In Tables
            dt.AcceptChanges()
        Next
    End Sub

    Sub RejectChanges()
        For Each dt As TDataTable In Tables
            dt.RejectChanges()
        Next
    End Sub

End Class
Public Class TDBDataSet
    Inherits TDBDataSetSimpleBase
    Implements ICollection

    ''' <summary>
    ''' Sums the per-table counter over all entries; an entry that is not a TDataTable adds nothing.
    ''' With two tables reporting 3 and 5, the result is 8. The three properties below follow the
    ''' same pattern.
    ''' </summary>
    Public ReadOnly Property RowItemGetCount() As Integer
        Get
            Dim c As Integer
            For Each dt As DataTable In Tables
                If TypeOf (dt) Is TDataTable Then
                    c = c + CType(dt, TDataTable).RowItemGetCount
                End If
            Next
            Return c

        End Get
    End Property

    Public ReadOnly Property RowItemSetCount() As Integer
        Get
            Dim c As Integer
            For Each dt As DataTable In Tables
                If TypeOf (dt) Is TDataTable Then
                    c = c + CType(dt, TDataTable).RowItemSetCount
                End If
            Next
            Return c

        End Get
    End Property

    Public ReadOnly Property RowFindCount() As Integer
        Get
            Dim c As Integer
            For Each dt As DataTable In Tables
                If TypeOf (dt) Is TDataTable Then
                    c = c + CType(dt, TDataTable).RowFindCount
                End If
            Next
            Return c

        End Get
    End Property

    Public ReadOnly Property RowSelectCount() As Integer
        Get
            Dim c As Integer
            For Each dt As DataTable In Tables
                If TypeOf (dt) Is TDataTable Then
                    c = c + CType(dt, TDataTable).RowSelectCount
                End If
            Next
            Return c

        End Get
    End Property

    Public Sub ResetRowCount()
        For Each dt As DataTable In Tables
            If TypeOf (dt) Is TDataTable Then
                CType(dt, TDataTable).ResetRowCount()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Read each time a table is opened or its schema is filled. Switching it on later does not
    ''' change tables already in the set.
    ''' </summary>
    Property AutoRemoveAutoIncrement() As Boolean
        Get
            Return _AutoRemoveAutoIncrement
        End Get
        Set(ByVal value As Boolean)
            _AutoRemoveAutoIncrement = value
        End Set
    End Property

    Private _AutoRemoveAutoIncrement As Boolean
    Private _DataBase As TDataBase
    ReadOnly Property DataBase() As TDataBase
        Get
            Return _DataBase
        End Get
    End Property
    ''' <summary>
    ''' This database becomes the default for the OpenTable, OpenQuery and FillSchema overloads that
    ''' take no TDataBase.
    ''' </summary>
    Sub New(ByVal DataBase As TDataBase)
        _DataBase = DataBase
    End Sub

    ''' <summary>
    ''' Returns True as soon as any table's updater reports an update in progress; the scan stops at
    ''' the first hit.
    ''' </summary>
    ReadOnly Property IsUpdating() As Boolean
        Get
            For Each dt As TDataTable In Tables
                If dt.Updater.IsUpdating Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each table writes its own pending changes in turn. An exception from one table ends the
    ''' loop, and the later tables are not updated.
    ''' </summary>
    Public Sub Update()
        For Each dt As TDataTable In Tables
            dt.Update()
        Next
    End Sub

    Default ReadOnly Property Table(ByVal TableName As String) As TDataTable
        Get
            Return Tables(TableName)
        End Get
    End Property

    Default ReadOnly Property Table(ByVal Index As Integer) As TDataTable
        Get
            Return Tables(Index)
        End Get
    End Property

    ''' <summary>
    ''' Nimmt Tabelle in den Datensatz auf
    ''' </summary>
    ''' <param name="Table">Tabellenname, in die Datei ..Chache... wird als Cache gespeichert</param>
    ''' <returns>RecordCount</returns>
    Public Function OpenTable(ByVal Table As String) As Integer
        Return OpenTable(Table, DataBase)
    End Function

    ''' <summary>
    ''' Nimmt Tabelle in den Datensatz auf
    ''' </summary>
    ''' <param name="Table">Tabellenname, in die Datei ..Chache... wird als Cache gespeichert</param>
    ''' <returns>RecordCount</returns>
    Public Function OpenTable(ByVal Table As String, ByVal DataBase As TDataBase) As Integer
        Dim dt As New TDataTable(DataBase, Table)
        Dim i As Integer
        ' Loading happens outside the lock; only registration and the auto-increment step are
        ' serialized by SyncLock Me. If the name is already present, Add throws after the load has
        ' run, and the loaded table is discarded.
        i = dt.OpenTable(Table)
        SyncLock Me
            Tables.Add(dt)
            If _AutoRemoveAutoIncrement Then dt.RemoveAutoIncrement()
        End SyncLock
        Return i
    End Function

    ''' <summary>
    ''' Nimmt Query in den Datensatz auf
    ''' </summary>
    ''' <param name="Table">Tabellenname, in die Datei ..Chache... wird als Cache gespeichert</param>
    ''' <param name="Command">SQL Command</param>
    ''' <returns>RecordCount</returns>
    Public Function OpenQuery(ByVal Table As String, ByVal Command As String) As Integer
        Return OpenQuery(Table, Command, DataBase)
    End Function

    ''' <summary>
    ''' Nimmt Query in den Datensatz auf
    ''' </summary>
    ''' <param name="Table">Tabellenname, in die Datei ..Chache... wird als Cache gespeichert</param>
    ''' <param name="Command">SQL Command</param>
    ''' <returns>RecordCount</returns>
    Public Function OpenQuery(ByVal Table As String, ByVal Command As String, ByVal DataBase As TDataBase) As Integer
        Dim dt As New TDataTable(DataBase, Table)
        Dim i As Integer
        ' Same order as OpenTable: the query runs unlocked, then the result is registered under
        ' the name passed as Table.
        i = dt.OpenQuery(Command)
        SyncLock Me
            Tables.Add(dt)
            If _AutoRemoveAutoIncrement Then dt.RemoveAutoIncrement()
        End SyncLock
        Return i
    End Function

    ''' <summary>
    ''' Nimmt die Struktur der Tabelle in den Datensatz auf
    ''' </summary>
    Public Sub FillSchemaFromTable(ByVal Table As String)
        FillSchemaFromTable(Table, DataBase)
    End Sub

    ''' <summary>
    ''' Nimmt die Struktur der Tabelle in den Datensatz auf
    ''' </summary>
    Public Sub FillSchemaFromTable(ByVal Table As String, ByVal DataBase As TDataBase)
        Dim dt As New TDataTable(DataBase, Table)
        dt.FillSchemaFromTable(Table)
        SyncLock Me
            Tables.Add(dt)
            If _AutoRemoveAutoIncrement Then dt.RemoveAutoIncrement()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nimmt die Struktur der Query in den Datensatz auf
    ''' </summary>
    Public Sub FillSchemaFromQuery(ByVal Command As String)
        FillSchemaFromQuery(Command, DataBase)
    End Sub

    ''' <summary>
    ''' Nimmt die Struktur der Query in den Datensatz auf
    ''' </summary>
    Public Sub FillSchemaFromQuery(ByVal Command As String, ByVal DataBase As TDataBase)
        ' Created with an empty name, unlike the table-based overload. Its key in Tables is
        ' whatever TableName holds after FillSchemaFromQuery.
        Dim dt As New TDataTable(DataBase, "")
        dt.FillSchemaFromQuery(Command)
        SyncLock Me
            Tables.Add(dt)
            If _AutoRemoveAutoIncrement Then dt.RemoveAutoIncrement()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Löscht alle indizes im Dataset
    ''' </summary>
    ''' <remarks>
    ''' Das ist nur bei "sehr vielen" neuen Daten sinnvoll
    ''' </remarks>
    Sub RemoveIndexes()
        For Each dt As TDataTable In Tables
            dt.RemoveIndexes()
        Next
    End Sub

    ''' <summary>
    ''' Adds up each table's GetSize; an empty dataset gives 0.
    ''' </summary>
    Function GetSize() As Integer
        Dim c As Integer
        For Each dt As TDataTable In Tables
            c += dt.GetSize
        Next
        Return c
    End Function

#Region "INTERFACEs und SHARED"
    ''' <summary>
    ''' These ICollection members all delegate to Tables. Seen as an ICollection, the dataset
    ''' therefore shows the same tables, count and order as the Tables property.
    ''' </summary>
    Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Tables.CopyTo(array, index)
    End Sub

    ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Tables.Count
        End Get
    End Property

    Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Tables.GetEnumerator
    End Function

    Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return Tables.IsSynchronized
        End Get
    End Property

    Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Tables.SyncRoot
        End Get
    End Property

#End Region


End Class
End Namespace
