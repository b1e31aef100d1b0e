' Writes pending changes of a TMemTable back to its database as SQL, one statement per changed
' row. Update(Table) walks all rows, while Update(Row) handles a single one. Each picks Insert,
' Update or Delete from the row's RowState, using the shared TSQLBuilder after resetting its table
' name, WHERE list and Params. After each executed statement the row's changes are accepted. The
' _IsUpdating flag makes a nested call return at once, and the progress fields expose how far a
' table run has got.
Imports meltalin.db

Public Class TMemUpdater

    Private DataBase As TDataBase
    Private sqlb As New TSQLBuilder
    Private Params As New TSortedStringList
    Private dt As TMemTable

    Private _IsUpdating As Boolean

    Public ReadOnly Property IsUpdating() As Boolean
        Get
            Return _IsUpdating
        End Get
    End Property

    Private _FortschrittRowCount As Integer
    Public ReadOnly Property FortschrittRowCount() As Integer
        Get
            Return _FortschrittRowCount
        End Get
    End Property

    Private _FortschrittCurrentRow As Integer
    Public ReadOnly Property FortschrittCurrentRow() As Integer
        Get
            Return _FortschrittCurrentRow
        End Get
    End Property

    Private _NoUpdateColums As TStringList
    Public Property NoUpdateColums() As TStringList
        Get
            If _NoUpdateColums Is Nothing Then _NoUpdateColums = New TStringList
            Return _NoUpdateColums
        End Get
        Set(ByVal value As TStringList)
            _NoUpdateColums = value
        End Set
    End Property

    Public Sub Update(ByVal Table As TMemTable)
        ' A call made while another is running returns without doing anything, and Finally clears
        ' the flag even when a statement throws.
        If IsUpdating Then Exit Sub
        _IsUpdating = True
        Try
            dt = Table
            DataBase = Table.DataBase
            If Table.TableName = "" Then Throw New Exception("Es muss ein Tabellenname angegenben werden")
            ' An empty table returns before the primary key check, so an empty table without a key
            ' is accepted.
            If Table.Rows.Count = 0 Then
                Exit Sub
            End If
            If Table.PrimaryKey.Length = 0 Then Throw New Exception("Es wird mindestens ein PrimaryKey benötigt")
            sqlb.Clear()
            sqlb.Tables.Add(Table.TableName)
            _FortschrittRowCount = Table.Rows.Count
            _FortschrittCurrentRow = 0
            Dim i As Integer
            ' Walking from the last index down keeps the remaining indices valid if accepting a
            ' deleted row takes it out of Rows.
            For i = Table.Rows.Count - 1 To 0 Step -1
                _FortschrittCurrentRow += 1
                Dim Row As TMemRow = Table.Rows(i)
                Select Case Row.RowState
                    Case System.Data.DataRowState.Added : DoInsert(Row)
                    Case System.Data.DataRowState.Deleted : DoDelete(Row)
                    Case System.Data.DataRowState.Detached : Throw New Exception(System.Data.DataRowState.Detached.ToString)
                    Case System.Data.DataRowState.Modified : DoUpdate(Row)
                End Select
            Next
            ' Progress returns to zero only on success; after an exception it keeps the last row
            ' reached.
            _FortschrittRowCount = 0
            _FortschrittCurrentRow = 0
        Finally
            _IsUpdating = False
        End Try
    End Sub

    Public Sub Update(ByVal Rows() As TMemRow)
        Dim c As TMemRow
        For Each c In Rows
            ' Each row goes through a separate call that reads its own table, so rows from
            ' different tables can be mixed.
            Me.Update(c)
        Next
    End Sub

    Public Sub Update(ByVal Row As TMemRow)
        If IsUpdating Then Exit Sub
        _IsUpdating = True
        Try
            dt = Row.Table
            If dt.PrimaryKey.Length = 0 Then Throw New Exception("Es wird mindestens ein PrimaryKey benötigt")
            DataBase = dt.DataBase
            Dim TableName As String = dt.TableName
            If TableName = "" Then Throw New Exception("Es muss ein Tabellenname angegenben werden")
            sqlb.Clear()
            sqlb.Tables.Add(TableName)

            Select Case Row.RowState
                Case DataRowState.Added : DoInsert(Row)
                Case DataRowState.Deleted : DoDelete(Row)
                Case DataRowState.Detached : Throw New Exception(DataRowState.Detached.ToString)
                Case DataRowState.Modified : DoUpdate(Row)
            End Select

        Finally
            _IsUpdating = False
        End Try
    End Sub

    Private Sub SetWhere(ByVal Row As TMemRow)
        sqlb.Where.Clear()
        Dim column As TMemColumn
        For Each column In dt.PrimaryKey
            ' Original values locate the stored row, so a row whose key was edited still matches
            ' its old database row, and deleted rows, which have no current version, can be
            ' addressed.
            sqlb.Where.Add((column.ColumnName & "=") & CVert.ToDBValue(Row.Item(column.ColumnName, DataRowVersion.Original), DBGlobal.DataTypeToSQLVarType(column.DataType)))
        Next
    End Sub

    Private Sub FillParams(ByVal Row As TMemRow)
        Params.Clear()
        For Each c As TMemColumn In dt.Columns
            Dim i As Integer = c.Ordinal
            ' Only columns outside NoUpdateColums whose value changed go into the SET list.
            ' Columns whose current and original values are both DBNull are left out.
            If NoUpdateColums.Contains(c.ColumnName) Then Continue For
            If (Row.Item(i, DataRowVersion.Current) Is DBNull.Value) AndAlso (Row.Item(i, DataRowVersion.Original) Is DBNull.Value) Then Continue For
            ' For example, an original of 5 and a current of 7 adds the column with the formatted
            ' 7; Row.Item(i) without a version reads the current value.
            If Not Row.Item(i, DataRowVersion.Original).Equals(Row.Item(i, DataRowVersion.Current)) Then
                Params.Add(c.ColumnName, CVert.ToDBValue(Row.Item(i), DBGlobal.DataTypeToSQLVarType(c.DataType)))
            End If
        Next
    End Sub

    Private Sub DoUpdate(ByVal Row As TMemRow)
        SetWhere(Row)
        FillParams(Row)
        ' When nothing changed, no SQL runs and AcceptChanges is skipped, so the row stays
        ' Modified.
        If Params.isEmpty Then
            Exit Sub
        End If
        DBGlobal.ExecSQL(DataBase, sqlb.Update(Params), True)
        Row.AcceptChanges()
    End Sub

    Private Sub DoInsert(ByVal Row As TMemRow)
        Params.Clear()
        For Each c As TMemColumn In dt.Columns
            ' Every column not listed in NoUpdateColums is inserted, whether it changed or not.
            If Not NoUpdateColums.Contains(c.ColumnName) Then
                Params.Add(c.ColumnName, CVert.ToDBValue(Row(c.ColumnName), DBGlobal.DataTypeToSQLVarType(c.DataType)))
            End If
        Next
        If Params.isEmpty Then
            Exit Sub
        End If
        DBGlobal.ExecSQL(DataBase, sqlb.Insert(Params), True)
        Row.AcceptChanges()
    End Sub

    Private Sub DoDelete(ByVal Row As TMemRow)
        SetWhere(Row)
        DBGlobal.ExecSQL(DataBase, sqlb.Delete(), True)
        ' AcceptChanges runs only after ExecSQL returns, so a failing statement leaves the row's
        ' state in place for a later attempt.
        Row.AcceptChanges()
    End Sub

End Class
