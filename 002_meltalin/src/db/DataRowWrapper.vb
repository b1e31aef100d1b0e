' Extends the ADO.NET DataRow so that each row also serves as IDataRow and IDataRowRecord, routing
' those calls to the base DataRow members. Members that change the row (edit, accept, reject,
' delete, and item or ItemArray writes) hold the owning TDataTable's writer lock around the base
' call and release it in a Finally. The ItemArray read takes the reader lock, while the other
' reads call the base directly. The owning table must be a TDataTable, because every locked
' member, Dispose and Update cast Table to it. Rows are built by the table through the
' DataRowBuilder constructor.
Imports System.Data

Namespace db
    Public Class DataRowWrapper
        Inherits System.Data.DataRow
        Implements IDataRow

        ''' <summary>
        ''' Starts at -1 and is only read here through RowID; being Friend, it can be assigned by
        ''' other code in the same assembly.
        ''' </summary>
        Friend _RowID As Integer = -1
        Public ReadOnly Property RowID() As Object
            Get
                Return _RowID
            End Get
        End Property

        ''' <summary>
        ''' DataRowBuilder instances come only from a DataTable creating its rows, so a wrapper
        ''' always starts out attached to its table's schema.
        ''' </summary>
        Public Sub New(ByVal Builder As DataRowBuilder)
            MyBase.new(Builder)
        End Sub

        Private Sub IDataRow_AcceptChanges() Implements IDataRow.AcceptChanges
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                AcceptChanges()
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub

        Private Sub IDataRow_BeginEdit() Implements IDataRow.BeginEdit
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                BeginEdit()
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub

        Private Sub IDataRow_CancelEdit() Implements IDataRow.CancelEdit
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                CancelEdit()
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub

        ''' <summary>
        ''' Takes the table's writer lock first, then the monitors on Table, Table.Rows.SyncRoot and
        ''' the row itself, in that order. Any other code that takes several of these monitors
        ''' together should take them in the same nesting order.
        ''' </summary>
        Private Sub IDataRowRecord_Delete() Implements IDataRowRecord.Delete
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                SyncLock Table
                    SyncLock Table.Rows.SyncRoot
                        SyncLock Me
                            Delete()
                        End SyncLock
                    End SyncLock
                End SyncLock
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub

        Private Sub IDataRow_EndEdit() Implements IDataRow.EndEdit
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                EndEdit()
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub

        ''' <summary>
        ''' Passes the row to the owning table's DestroyDetachedRow; it does not call the base class
        ''' or release anything itself.
        ''' </summary>
        Public Sub Dispose() Implements IDataRow.Dispose
            CType(Table, TDataTable).DestroyDetachedRow(Me)
        End Sub

        Private Function IDataRow_HasVersion(ByVal Version As System.Data.DataRowVersion) As Boolean Implements IDataRow.HasVersion
            Return HasVersion(Version)
        End Function

        Private Function IDataRow_IsNull(ByVal Column As String) As Boolean Implements IDataRow.IsNull
            Return IsNull(Column)
        End Function
        Private Function IDataRow_IsNull(ByVal Index As Integer) As Boolean Implements IDataRow.IsNull
            Return IsNull(Index)
        End Function
        Private Function IDataRow_IsNull(ByVal Column As DataColumn) As Boolean Implements IDataRow.IsNull
            Return IsNull(Column.Ordinal)
        End Function
        ''' <summary>
        ''' Looks the column up by name in this row's own table, so a DataColumn from another table
        ''' with the same ColumnName is accepted.
        ''' </summary>
        Private Function IDataRow_IsNull(ByVal Column As DataColumn, ByVal Version As DataRowVersion) As Boolean Implements IDataRow.IsNull
            Return IsNull(Table.Columns(Column.ColumnName), Version)
        End Function

        Private ReadOnly Property RowState1() As DataRowState Implements IDataRow.RowState
            Get
                Return RowState
            End Get
        End Property

        Private ReadOnly Property Table1() As DataTable Implements IDataRow.Table
            Get
                Return Table
            End Get
        End Property


        ''' <summary>
        ''' Reads take the reader lock and writes take the writer lock; the lock is released in
        ''' Finally even when the base ItemArray throws.
        ''' </summary>
        Private Property ItemArray1() As Object() Implements IDataRow.ItemArray
            Get
                Try
                    CType(Table, TDataTable).AcquireReaderLock()
                    Return ItemArray
                Finally
                    CType(Table, TDataTable).ReleaseReaderLock()
                End Try
            End Get
            Set(ByVal Value As Object())
                Try
                    CType(Table, TDataTable).AcquireWriterLock()
                    ItemArray = Value
                Finally
                    CType(Table, TDataTable).ReleaseWriterLock()
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The getter reads without any lock. The setter returns early when the current value
        ''' Equals the new one, so an unchanged value causes no lock and no change to RowState.
        ''' </summary>
        Private Property IDataRowRecord_Item(ByVal Column As String) As Object Implements IDataRowRecord.Item
            Get
                Return Item(Column)
            End Get
            Set(ByVal Value As Object)
                ' The current value is boxed and compared with Object.Equals, so a stored 5 and a
                ' new 5 of the same type skip the write, and a DBNull stored value matches only a
                ' DBNull new value.
                If CObj(Me.Item(Column)).Equals(Value) Then Exit Property
                Try
                    CType(Table, TDataTable).AcquireWriterLock()
                    Item(Column) = Value
                Finally
                    CType(Table, TDataTable).ReleaseWriterLock()
                End Try
            End Set
        End Property
        Private Property IDataRowRecord_Item(ByVal Index As Integer) As Object Implements IDataRowRecord.Item
            Get
                Return Item(Index)
            End Get
            Set(ByVal Value As Object)
                If CObj(Me.Item(Index)).Equals(Value) Then Exit Property
                Try
                    CType(Table, TDataTable).AcquireWriterLock()
                    Item(Index) = Value
                Finally
                    CType(Table, TDataTable).ReleaseWriterLock()
                End Try
            End Set
        End Property
        Private Property IDataRow_Item(ByVal Column As DataColumn) As Object Implements IDataRow.Item
            Get
                Return Item(Column)
            End Get
            Set(ByVal Value As Object)
                If CObj(Me.Item(Column)).Equals(Value) Then Exit Property
                Try
                    CType(Table, TDataTable).AcquireWriterLock()
                    Item(Column) = Value
                Finally
                    CType(Table, TDataTable).ReleaseWriterLock()
                End Try
            End Set
        End Property
        Private ReadOnly Property IDataRow_Item(ByVal Column As String, ByVal Version As DataRowVersion) As Object Implements IDataRow.Item
            Get
                Return Item(Column, Version)
            End Get
        End Property
        Private ReadOnly Property IDataRow_Item(ByVal Index As Integer, ByVal Version As DataRowVersion) As Object Implements IDataRow.Item
            Get
                Return Item(Index, Version)
            End Get
        End Property
        Private ReadOnly Property IDataRow_Item(ByVal Column As DataColumn, ByVal Version As DataRowVersion) As Object Implements IDataRow.Item
            Get
                Return Item(Column, Version)
            End Get
        End Property

        Private Sub RejectChanges1() Implements IDataRow.RejectChanges
            Try
                CType(Table, TDataTable).AcquireWriterLock()
                RejectChanges()
            Finally
                CType(Table, TDataTable).ReleaseWriterLock()
            End Try
        End Sub
        ''' <summary>
        ''' Saving is delegated to the owning table's Updater, which receives this row.
        ''' </summary>
        Public Sub Update() Implements IDataRowRecord.Update
            CType(Table, TDataTable).Updater.Update(Me)
        End Sub
        ''' <summary>
        ''' An unknown name yields Nothing from the column collection, so reading Ordinal throws
        ''' instead of returning a sentinel index.
        ''' </summary>
        Public Function GetColumnIndex(ByVal Column As String) As Integer Implements IDataRowRecord.GetColumnIndex
            Return Table.Columns(Column).Ordinal
        End Function

    End Class
End Namespace
