' Keeps a table's columns in an ArrayList for position-based access and enumeration, plus a
' Hashtable keyed by column name for lookup by name. Add writes both structures and stamps each
' column with the owning table and its list index, which becomes Ordinal and is what IndexOf
' reports.
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters

Public Class TMemColumnCollection
    Implements ICollection
    Friend List As New ArrayList
    Private Table As TMemTable
    Private Hash As New Hashtable
    Public Function Add(Column As TMemColumn) As Integer
        ' The index returned by ArrayList.Add becomes both the column's Ordinal and this method's
        ' result.
        Dim pos As Integer = List.Add(Column)

        Column.SetTable(Table)
        Column.SetOrdinal(pos)

        ' Keyed by the name at the time of adding; a Nothing or duplicate name makes Hashtable.Add
        ' throw.
        Hash.Add(Column.ColumnName, Column)

        Return pos
    End Function
    ''' <summary>
    ''' Creates a String-typed column, adds it, and returns the column rather than its position.
    ''' </summary>
    Public Function Add(ColumnName As String) As TMemColumn
        Dim Col As New TMemColumn(ColumnName)
        Add(Col)
        Return Col
    End Function
    Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
        List.CopyTo(array, index)
    End Sub
    Public ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            Return List.Count
        End Get
    End Property
    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Return List.IsSynchronized
        End Get
    End Property
    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            Return List.SyncRoot
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
        Return List.GetEnumerator
    End Function
    Public Sub New(Table As TMemTable)
        Me.Table = Table
    End Sub
    Default Public ReadOnly Property Item(Name As String) As TMemColumn
        Get
            ' A name not in the collection yields Nothing rather than an exception.
            Return Hash.Item(Name)
        End Get
    End Property
    Default Public ReadOnly Property Item(Index As Integer) As TMemColumn
        Get
            Return List.Item(Index)
        End Get
    End Property
    Public Function IndexOf(ColumnName As String) As Integer
        Dim Col As TMemColumn = Hash.Item(ColumnName)
        ' Missing names give -1; otherwise the column's stored Ordinal.
        If Col Is Nothing Then Return -1
        Return Col.Ordinal
    End Function
    Public Sub Clear()
        List.Clear()
        Hash.Clear()
    End Sub
    Public Function Contains(ColumnName As String) As Boolean
        Return Hash.Contains(ColumnName)
    End Function
End Class
