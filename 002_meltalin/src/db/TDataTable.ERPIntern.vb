' Keeps two lookup tables in step with the rows of the table and estimates the table's memory use.
' Every added row gets a running number from GetNewRowID and is filed under it in HashRows. When
' hash indexing is on and the primary key has exactly one column, HashIndex also maps that key
' value to the row. OnRowChanged adds entries, OnRowDeleting removes them, and InitHashIndex
' rebuilds HashIndex from scratch after a bulk load. The GetSize overloads build on one per-type
' byte table and sum per column, per row or over the whole table.
Namespace db
Partial Public Class TDataTable
    Public Property UseHashIndex() As Boolean
        Get
            Return _UseHashIndex
        End Get
        Set(ByVal Value As Boolean)
            _UseHashIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' IDs start at 1 and only grow within one table instance, so two added rows never share an ID
    ''' and HashRows.Add cannot collide.
    ''' </summary>
    Private Function GetNewRowID() As Integer
        CurrentRowID += 1
        Return CurrentRowID
    End Function

    ''' <summary>
    ''' Builds a fresh Hashtable and swaps it in only when it is complete, so HashIndex is never
    ''' half built. When the condition fails, the old HashIndex stays as it was. Hashtable.Add
    ''' throws on a repeated key, which a unique single-column primary key rules out.
    ''' </summary>
    Public Sub InitHashIndex()
        Dim NewHashIndex As New Hashtable
        If UseHashIndex AndAlso PrimaryKey.Length = 1 Then
            Dim Key As System.Data.DataColumn = PrimaryKey(0)
            For Each Row As DataRowWrapper In MyBase.[Select]
                NewHashIndex.Add(Row(Key), Row)
            Next
            HashIndex = NewHashIndex
        End If
    End Sub

    Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
        ' Additions are indexed, and rows brought back by a rollback are indexed again, under the key
        ' value at that moment; a later key edit leaves the entry under the old key.
        If e.Action = DataRowAction.Add Then
            Dim r As DataRowWrapper = CType(e.Row, DataRowWrapper)
            ' The ID is assigned before the row is filed so that GetRow can reach it; a rollback
            ' keeps the row's existing ID, as the branch below shows.
            r._RowID = GetNewRowID()
            HashRows.Add(r._RowID, r)
            If UseHashIndex AndAlso PrimaryKey.Length = 1 Then
                AcquireWriterLock()
                Try
                    HashIndex.Add(e.Row(PrimaryKey(0)), e.Row)
                Finally
                    ReleaseWriterLock()
                End Try
            End If
        ElseIf e.Action = DataRowAction.Rollback AndAlso e.Row.RowState <> DataRowState.Detached Then
            Dim r As DataRowWrapper = CType(e.Row, DataRowWrapper)
            ' Indexer assignment instead of Add, so restoring a row whose entry still exists
            ' replaces that entry instead of throwing.
            HashRows(r._RowID) = r
            If UseHashIndex AndAlso PrimaryKey.Length = 1 Then
                AcquireWriterLock()
                Try
                    HashIndex(e.Row(PrimaryKey(0))) = e.Row
                Finally
                    ReleaseWriterLock()
                End Try
            End If
        End If
        ' The base call comes last, so RowChanged handlers already see the updated maps.
        MyBase.OnRowChanged(e)
    End Sub

    ''' <summary>
    ''' Runs before the row is deleted, while its current key value can still be read. The entries
    ''' come back through OnRowChanged if the deletion is rolled back.
    ''' </summary>
    Protected Overrides Sub OnRowDeleting(ByVal e As System.Data.DataRowChangeEventArgs)
        HashRows.Remove(CType(e.Row, DataRowWrapper)._RowID)
        If UseHashIndex AndAlso PrimaryKey.Length = 1 Then
            AcquireWriterLock()
            Try
                HashIndex.Remove(e.Row(PrimaryKey(0)))
            Finally
                ReleaseWriterLock()
            End Try
        End If
        MyBase.OnRowDeleting(e)
    End Sub

    ''' <summary>
    ''' Fixed estimate in bytes per type code. Strings get 4 here, but the overload below measures
    ''' them by length.
    ''' </summary>
    Private Function GetSize(ByVal t As TypeCode) As Integer
        Select Case t
            Case TypeCode.Boolean : Return 1
            Case TypeCode.Byte : Return 1
            Case TypeCode.Char : Return 1
            Case TypeCode.DateTime : Return 8
            Case TypeCode.[DBNull] : Return 1
            Case TypeCode.Decimal : Return 8
            Case TypeCode.Double : Return 8
            Case TypeCode.Empty : Return 1
            Case TypeCode.Int16 : Return 2
            Case TypeCode.Int32 : Return 4
            Case TypeCode.Int64 : Return 8
            Case TypeCode.Object : Return 4
            Case TypeCode.SByte : Return 1
            Case TypeCode.Single : Return 2
            Case TypeCode.String : Return 4
            Case TypeCode.UInt16 : Return 2
            Case TypeCode.UInt32 : Return 4
            Case TypeCode.UInt64 : Return 8
        End Select
    End Function

    ''' <summary>
    ''' Takes the type code as a parameter so that callers looping over many rows compute it only
    ''' once per column.
    ''' </summary>
    Public Function GetSize(ByVal DataRow As IDataRow, ByVal Column As System.Data.DataColumn, ByVal t As TypeCode) As Integer
        If t = TypeCode.String Then
            ' Two bytes per character, e.g. "abc" counts 6. A DBNull value counts as DBNull.
            If IsDBNull(DataRow(Column)) Then Return GetSize(TypeCode.DBNull)
            Return CType(DataRow(Column), String).Length * 2
        Else
            Return GetSize(t)
        End If
    End Function

    Public Function GetSize(ByVal DataRow As IDataRow, ByVal Column As System.Data.DataColumn) As Integer
        Return GetSize(DataRow, Column, System.Type.GetTypeCode(Column.DataType))
    End Function

    Public Function GetSize(ByVal DataRow As IDataRow) As Integer
        Dim Column As System.Data.DataColumn
        ' The function name serves as the accumulator and starts at 0; for example, an Int32
        ' column plus a String column holding "abc" gives 4 + 6 = 10.
        For Each Column In DataRow.Table.Columns
            GetSize += GetSize(DataRow, Column)
        Next
    End Function

    Public Function GetSize(ByVal Column As System.Data.DataColumn) As Integer
        Dim t As TypeCode = System.Type.GetTypeCode(Column.DataType)
        Dim Row As IDataRow
        For Each Row In Rows
            ' Deleted rows are skipped because reading a deleted row's current value throws.
            If Row.RowState <> DataRowState.Deleted Then
                GetSize += GetSize(Row, Column, t)
            End If
        Next
    End Function

    Public Function GetSize() As Integer
        Dim Column As DataColumn
        Dim t As TypeCode
        Dim Row As IDataRow
        ' Walks column by column, getting the type code once per column and then visiting every
        ' non-deleted row; the total equals the sum of GetSize(Column) over all columns.
        For Each Column In Columns
            t = System.Type.GetTypeCode(Column.DataType)
            For Each Row In Rows
                If Row.RowState <> DataRowState.Deleted Then
                    GetSize += GetSize(Row, Column, t)
                End If
            Next
        Next
    End Function
End Class
End Namespace
