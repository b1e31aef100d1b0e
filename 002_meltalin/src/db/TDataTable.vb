' Extends DataTable into a database-backed table with its own lock per instance. Open reads schema
' and rows from the TDataBase through an adapter and then rebuilds the hash index; Load, LoadRow
' and the import methods bring in further rows. Writes and most selects take the writer lock, a
' Mutex that the owning thread may acquire again. Because of that, nested calls do not block, such
' as Load calling LoadDataRow or row events raised during Rows.Add. Rows leave through Delete or
' Close, and changes go back to the database through the TDBUpdater.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Reflection
Imports System.Threading
Imports System.Runtime.CompilerServices

Namespace db
Partial Public Class TDataTable
    Inherits System.Data.DataTable
    ''' <summary>
    ''' Public counters, cleared together by ResetRowCount.
    ''' </summary>
    Public RowItemGetCount As Integer = 0
    Public RowItemSetCount As Integer = 0
    Public RowFindCount As Integer = 0
    Public RowSelectCount As Integer = 0

    Private Sync As New ReaderWriterLock
    Private SyncTimeout As Integer = 10000
    Private Syncronize As Boolean = True
    Private _DataBase As TDataBase
    ''' <summary>
    ''' Backs the writer lock; each table has its own, so holding one table's lock never blocks
    ''' another table.
    ''' </summary>
    Private Mutex As New Mutex(False)
    Private _CurrentSelectStatement As String
    Private _Active As Boolean = False
    Private _Updater As TDBUpdater
    ''' <summary>
    ''' Maps the RowID from GetNewRowID to its row, for use by GetRow.
    ''' </summary>
    Private HashRows As New Hashtable
    ''' <summary>
    ''' Maps a single-column primary key value to its row; it is used only while UseHashIndex is on
    ''' and the key has one column.
    ''' </summary>
    Private HashIndex As New Hashtable
    Private _UseHashIndex As Boolean = True
    Private CurrentRowID As Integer = 0

    ''' <summary>
    ''' These reach non-public members of DataTable and DataRow by name (.NET Framework: indexes,
    ''' tempRecord; Mono: _indexes, _tempRecord). If the framework lacks a member, the field is
    ''' Nothing and its first use throws.
    ''' </summary>
    Private Shared Field_indexes As FieldInfo = If(GetType(System.Data.DataTable).GetField("indexes", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic), GetType(System.Data.DataTable).GetField("_indexes", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic))
    Public Shared IDList As New ArrayList
    ''' <summary>
    ''' Handle to DataTable's non-public FreeRecord, invoked by FreeRecord; it is Nothing if the
    ''' framework lacks that method, and the call then fails.
    ''' </summary>
    Private Shared Method_FreeRecord As MethodInfo = GetType(System.Data.DataTable).GetMethod("FreeRecord", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
    Private Shared Field_tempRecord As FieldInfo = If(GetType(System.Data.DataRow).GetField("tempRecord", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic), GetType(System.Data.DataRow).GetField("_tempRecord", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic))

    ''' <summary>
    ''' MyBase.Clone goes through CreateInstance, so the result is a TDataTable. The database link
    ''' is copied by hand, while the clone's rows and maps start empty.
    ''' </summary>
    Public Overrides Function Clone() As System.Data.DataTable
        Dim r As TDataTable = MyBase.Clone
        r._DataBase = _DataBase
        Return r
    End Function

    Sub ResetRowCount()
        RowItemGetCount = 0
        RowItemSetCount = 0
        RowFindCount = 0
        RowSelectCount = 0
    End Sub

    Public ReadOnly Property DataBase() As TDataBase
        Get
            Return _DataBase
        End Get
    End Property

    Public Overloads Function NewRow() As System.Data.DataRow
        AcquireWriterLock()
        Try
            Return MyBase.NewRow
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' Copies each field of the reader's current record into a new detached row by column name. The
    ''' row is not added to the table, and a reader column that the table lacks makes the assignment
    ''' throw.
    ''' </summary>
    Public Overloads Function NewRow(ByVal FromReader As System.Data.IDataReader) As System.Data.DataRow
        Dim r As System.Data.DataRow = MyBase.NewRow
        r.BeginEdit()
        Dim Row As System.Data.DataRow
        Dim FieldName As String
        For Each Row In FromReader.GetSchemaTable.Rows
            FieldName = CType(Row("ColumnName"), String)
            r.Item(FieldName) = FromReader.Item(FieldName)
        Next
        r.EndEdit()
        Return r
    End Function

    ''' <summary>
    ''' Columns stop generating their own values; being unique and read-only keeps loaded keys from
    ''' repeating or being edited.
    ''' </summary>
    Public Sub RemoveAutoIncrement()
        Dim c As System.Data.DataColumn
        For Each c In Me.Columns
            If c.AutoIncrement Then
                c.AutoIncrement = False
                c.Unique = True
                c.ReadOnly = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' The TQuery is closed even when loading fails.
    ''' </summary>
    Public Sub Load(ByVal Command As String)
        Dim d As New TQuery(DataBase)
        d.Open(Command)
        Try
            Load(d.Reader)
        Finally
            d.Close()
        End Try
    End Sub

    Public Sub AcquireReaderLock()
    End Sub

    Public Sub ReleaseReaderLock()
    End Sub

    ''' <summary>
    ''' Blocks until this thread owns the Mutex. Each call needs a matching ReleaseWriterLock, and a
    ''' release from a thread that does not own the Mutex throws.
    ''' </summary>
    Public Sub AcquireWriterLock()
        Mutex.WaitOne()
    End Sub

    Public Sub ReleaseWriterLock()
        Mutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Rows.Add raises OnRowChanged, which gives the row its RowID and index entry while this
    ''' thread already holds the Mutex.
    ''' </summary>
    Public Sub AddRow(ByVal Row As Data.DataRow)
        Try
            AcquireWriterLock()
            SyncLock Me
                SyncLock Rows.SyncRoot
                    Rows.Add(Row)
                End SyncLock
            End SyncLock
        Finally
            ReleaseWriterLock()
        End Try
    End Sub
    Public Sub Load(ByVal Reader As System.Data.IDataReader)
        ' A reader with no columns, such as one from a statement that returns no result set,
        ' leaves the table untouched.
        If Reader.FieldCount = 0 Then
            Return
        End If
        Try
            AcquireWriterLock()
            ' BeginLoadData suspends notifications, index maintenance and constraint checks until
            ' EndLoadData. EndLoadData runs in Finally and may throw if the loaded rows break a
            ' constraint.
            BeginLoadData()
            Dim values(Reader.FieldCount - 1) As Object
            While Reader.Read
                Reader.GetValues(values)
                ' With a primary key, a row whose key already exists is updated in place and any
                ' other row is added; passing True leaves the rows Unchanged.
                Me.LoadDataRow(values, True)
            End While
        Finally
            EndLoadData()
            ReleaseWriterLock()
        End Try
    End Sub


    Public Function LoadRow(ByVal Command As String, ByVal Import As Boolean) As System.Data.DataRow
        Dim Reader As New TQuery(DataBase)
        Reader.Open(Command)
        Try
            ' Only the first record is used, copied by this table's column names; when there is no
            ' record, the result is Nothing.
            If Reader.Next Then
                Dim r As System.Data.DataRow = NewRow()
                For Each Column As System.Data.DataColumn In Me.Columns
                    r.Item(Column.ColumnName) = Reader.Item(Column.ColumnName)
                Next
                If Import Then
                    ' ImportRow skips a detached row, so the new row is added and accepted.
                    AddRow(r) : r.AcceptChanges() : Return r
                Else
                    Return r
                End If
            Else
                Return Nothing
            End If
        Finally
            Reader.Close()
        End Try
    End Function

    Public Function ImportRow(ByVal Row As System.Data.DataRow, ByVal AcceptChanges As Boolean) As System.Data.DataRow
        Return ImportAndReturnRow(Row, AcceptChanges)
    End Function

    ''' <summary>
    ''' ImportRow copies the row together with its state. The copy is then found again by the
    ''' source's key values, so the table needs a primary key.
    ''' </summary>
    Public Function ImportAndReturnRow(ByVal Row As System.Data.DataRow, ByVal AcceptChanges As Boolean) As System.Data.DataRow
        Dim trow As Data.DataRow
        Try
            AcquireWriterLock()
            SyncLock Me
                SyncLock Rows.SyncRoot
                    MyBase.ImportRow(Row)
                    trow = Rows.Find(GetKeyValues(Row))
                    If AcceptChanges Then
                        trow.AcceptChanges()
                    End If
                End SyncLock
            End SyncLock
        Finally
            ReleaseWriterLock()
        End Try
        Return trow
    End Function

    Public Sub ImportRows(ByVal Rows() As System.Data.DataRow, ByVal AcceptChanges As Boolean)
        Dim Row As System.Data.DataRow
        For Each Row In Rows
            ImportAndReturnRow(Row, AcceptChanges)
        Next
    End Sub

    Public Sub ImportRows(ByVal Table As System.Data.DataTable, ByVal AcceptChanges As Boolean)
        Dim Row As System.Data.DataRow
        For Each Row In Table.Rows
            ImportAndReturnRow(Row, AcceptChanges)
        Next
    End Sub

    ''' <summary>
    ''' The values follow PrimaryKey order; for example, key (OrderNo, Pos) gives {OrderNo value,
    ''' Pos value}, and a table without a key gives an empty array.
    ''' </summary>
    Public Shared Function GetKeyValues(ByVal Row As IDataRow) As Object()
        Dim r(Row.Table.PrimaryKey.Length - 1) As Object
        Dim i As Integer
        Dim Column As System.Data.DataColumn
        For i = 0 To Row.Table.PrimaryKey.Length - 1
            Column = Row.Table.PrimaryKey(i)
            r(i) = Row(Column.ColumnName)
        Next
        Return r
    End Function

    Public Overloads Function LoadDataRow(ByVal values() As Object, ByVal fAcceptChanges As Boolean) As System.Data.DataRow
        AcquireWriterLock()
        Try
            Return MyBase.LoadDataRow(values, fAcceptChanges)
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    Public ReadOnly Property HasDataset()
        Get
            Return Not (DataSet Is Nothing)
        End Get
    End Property

    Public ReadOnly Property CurrentSelectStatement() As String
        Get
            Return _CurrentSelectStatement
        End Get
    End Property

    ''' <summary>
    ''' Returns the count that Fill reports, or 0 when NoFill is set.
    ''' </summary>
    Private Function Open(ByVal SelectStatement As String, ByVal NoFill As Boolean) As Integer
        Dim DbConnection As System.Data.IDbConnection = DataBase.CreateConection()
        DataBase.WriteLineToLogFile(DbConnection, "TDataTable.Open(): " & SelectStatement)
        Dim NewRows As Integer
        Dim adapter As System.Data.Common.DbDataAdapter
        Dim tran As System.Data.IDbTransaction
        Dim cmd As System.Data.IDbCommand
        Try
            ' A read-uncommitted transaction wraps both the schema read and the data read.
            tran = DbConnection.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
            cmd = DataBase.CreateCommand(SelectStatement, DbConnection, tran)
            adapter = DataBase.CreateDataAdapter(cmd)
            ' FillSchema sets columns and PrimaryKey from the source. A table without exactly one
            ' key column loses hash indexing here, and nothing in Open turns it back on.
            adapter.FillSchema(Me, System.Data.SchemaType.Source)
            If PrimaryKey.Length <> 1 Then
                UseHashIndex = False
            End If
            If Not NoFill Then
                NewRows = adapter.Fill(Me)
            End If
            ' Fill already raised row events that filed rows in HashIndex; the rebuild replaces
            ' that map with one built from all rows.
            InitHashIndex()
        Finally
            ' Each cleanup step has its own Try, so one failing step does not skip the rest.
            ' Errors there are discarded, and the transaction is committed even when reading
            ' failed.
            Try
                tran.Commit()
            Catch ex As Exception
            End Try
            Try
                cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                DataBase.FreeDataAdapter(adapter)
            Catch
            End Try
            Try
                tran.Dispose()
            Catch ex As Exception
            End Try
            Try
                DataBase.FreeConnection(DbConnection)
            Catch
            End Try
        End Try
        ' Reached only when no exception escaped the Try.
        _CurrentSelectStatement = SelectStatement
        _Active = True
        ' Logs the table's total row count, which includes rows that were present before this
        ' Open.
        DataBase.WriteLineToLogFile(DbConnection, "RowsAffected: " & Rows.Count)
        Return NewRows
    End Function

    ''' <summary>
    ''' Active is False afterwards; Open sets it to True again.
    ''' </summary>
    Public Sub Close()
        Me.Dispose()
        _Active = False
    End Sub

    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property

    Public Overloads Sub Delete(ByVal Filter As String, ByVal OnlyFromCollection As Boolean)
        Delete([Select](Filter), OnlyFromCollection)
    End Sub

    Public Overloads Sub Delete(ByVal RowTester As IDataRowTester, ByVal OnlyFromCollection As Boolean)
        Delete([Select](RowTester), OnlyFromCollection)
    End Sub

    ''' <summary>
    ''' Inside this method, Rows is the parameter array, so Rows.SyncRoot locks that array while
    ''' Me.Rows names the table's collection. Removing takes a row out of the table at once. Delete
    ''' instead marks the row Deleted for a later Update, except that an Added row is removed at
    ''' once.
    ''' </summary>
    Public Overloads Sub Delete(ByVal Rows() As System.Data.DataRow, ByVal OnlyFromCollection As Boolean)
        Try
            AcquireWriterLock()
            Dim Row As System.Data.DataRow
            SyncLock Me
                SyncLock Rows.SyncRoot
                    For Each Row In Rows
                        If OnlyFromCollection Then
                            SyncLock Row
                                Me.Rows.Remove(Row)
                            End SyncLock
                        Else
                            SyncLock Row
                                Row.Delete()
                            End SyncLock
                        End If
                    Next
                End SyncLock
            End SyncLock
        Finally
            ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Hands the whole table to the TDBUpdater, which is created on first use.
    ''' </summary>
    Public Function Update() As Integer
        Updater.Update(Me)
    End Function

    Public Function Update(ByVal Row As System.Data.DataRow)
        Updater.Update(Row)
    End Function
End Class
End Namespace
