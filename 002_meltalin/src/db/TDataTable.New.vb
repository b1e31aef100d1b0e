' Builds TDataTable instances and offers lookup and query helpers over their rows. Single-key
' lookups go through the HashIndex kept by the row events when it is in use, and fall back to the
' DataRowCollection otherwise. Most other reads wrap the base DataTable.Select under the writer
' lock. Paging, maximum and sum helpers build on those selects. The two overrides at the end make
' every row a DataRowWrapper and every clone a TDataTable, which the row events and Clone depend
' on.
Imports System.Data.SqlClient

Namespace db
Partial Public Class TDataTable

    Private Sub _New()
    End Sub

    ''' <summary>
    ''' TableName defaults to the empty string; OpenTable and FillSchemaFromTable overwrite it.
    ''' </summary>
    Public Sub New(ByVal DataBase As TDataBase, Optional ByVal TableName As String = "")
        MyBase.New()
        _New()
        Me._DataBase = DataBase
        Me.TableName = TableName
    End Sub

    ''' <summary>
    ''' Parameterless form used by CreateInstance; the new table has no database until one is
    ''' assigned, for example by Clone.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        _New()
    End Sub

    Public Function Find(ByVal Key As Object) As System.Data.DataRow
        If UseHashIndex AndAlso PrimaryKey.Length = 1 Then
            ' Reads the Hashtable without taking the lock; a missing key yields Nothing, which
            ' Exists relies on.
            Find = HashIndex(Key)
        Else
            AcquireWriterLock()
            Try
                ' DataRowCollection.Find throws when the table has no primary key and returns
                ' Nothing when no row matches.
                Find = Rows.Find(Key)
            Finally
                ReleaseWriterLock()
            End Try
        End If
    End Function

    ''' <summary>
    ''' The values must follow the column order of PrimaryKey, which is the order GetKeyValues
    ''' produces.
    ''' </summary>
    Public Function Find(ByVal Keys() As Object) As System.Data.DataRow
        AcquireWriterLock()
        Try
            Return Rows.Find(Keys)
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    Public Function Exists(ByVal Key As Object) As Boolean
        Return Not Find(Key) Is Nothing
    End Function

    Public Function Exists(ByVal ParamArray Keys() As Object) As Boolean
        Return Not Find(Keys) Is Nothing
    End Function
    ''' <summary>
    ''' RowID is the number given by GetNewRowID; the ID of an unknown or deleted row gives Nothing.
    ''' </summary>
    Public Function GetRow(ByVal RowID As Integer) As System.Data.DataRow
        Return CType(HashRows(RowID), System.Data.DataRow)
    End Function

    Public Overloads Function [Select]() As System.Data.DataRow()
        AcquireWriterLock()
        Try
            Return MyBase.[Select]
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    Public Overloads Function [Select](ByVal filter As String) As System.Data.DataRow()
        AcquireWriterLock()
        Try
            Return MyBase.[Select](filter)
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    Public Overloads Function [Select](ByVal filter As String, ByVal sort As String) As System.Data.DataRow()
        AcquireWriterLock()
        Try
            Return MyBase.[Select](filter, sort)
        Finally
            ReleaseWriterLock()
        End Try
    End Function

    Public Overloads Function [Select](ByVal filter As String, ByVal sort As String, ByVal recordStates As System.Data.DataRowState) As System.Data.DataRow()
        AcquireWriterLock()
        Try
            Return MyBase.[Select](filter, sort, recordStates)
        Finally
            ReleaseWriterLock()
        End Try
    End Function
    ''' <summary>
    ''' Runs the tester on each row that StateActive does not report as Deleted, without taking the
    ''' writer lock, then converts the ArrayList to a typed DataRow array.
    ''' </summary>
    Public Overloads Function [Select](ByVal RowTester As IDataRowTester) As System.Data.DataRow()
        Dim r As New ArrayList
        Dim Row As System.Data.DataRow
        For Each Row In Rows
            If Not meltalinFunctions.StateActive(Row.RowState, DataRowState.Deleted) AndAlso
                RowTester.Test(Row) Then
                r.Add(Row)
            End If
        Next
        Return CType(r.ToArray(GetType(System.Data.DataRow)), System.Data.DataRow())
    End Function

    Public Function SelectLimit(ByVal Filter As String, ByVal Sort As String, ByVal Start As Integer, ByVal Count As Integer) As System.Data.DataRow()
        Dim Dummy As Integer = 0
        Return SelectLimit(Filter, Sort, Start, Count, Dummy)
    End Function

    Public Function SelectLimit(ByVal Filter As String, ByVal Sort As String, ByVal Start As Integer, ByVal Count As Integer, ByRef FilteredRowCount As Integer) As System.Data.DataRow()
        Dim Rows() As System.Data.DataRow = [Select](Filter, Sort)
        ' The count is taken before paging, so the caller learns the total number of matches; for
        ' example, 57 matches with Start 20 and Count 10 still report 57.
        FilteredRowCount = Rows.Length
        Return DBGlobal.SelectLimit(Rows, Start, Count)
    End Function

    ''' <summary>
    ''' Starts at 0, so an empty table, or one holding only negative values, returns 0; DBNull
    ''' values are ignored.
    ''' </summary>
    Public Function SelectMax(ByVal Column As String) As Integer
        Dim r As Integer = 0
        For Each Row As System.Data.DataRow In Rows
            If Not meltalinFunctions.StateActive(Row.RowState, DataRowState.Deleted) AndAlso Not IsDBNull(Row(Column)) Then
                r = Math.Max(Row(Column), r)
            End If
        Next
        Return r
    End Function

    Public Function SelectSum(ByVal Column As String) As Integer
        Return SelectSum(Column, [Select]())
    End Function

    Public Function SelectSum(ByVal Column As String, ByVal Filter As String) As Integer
        Return SelectSum(Column, [Select](Filter))
    End Function

    ''' <summary>
    ''' DBNull cells are skipped and an empty collection sums to 0; each element must be usable as
    ''' IDataRow.
    ''' </summary>
    Public Shared Function SelectSum(ByVal Column As String, ByVal Rows As ICollection) As Integer
        SelectSum = 0
        For Each Row As IDataRow In Rows
            If Not IsDBNull(Row(Column)) Then SelectSum += Row(Column)
        Next
    End Function

    ''' <summary>
    ''' This makes every row of this table a DataRowWrapper, which the CType casts in OnRowChanged
    ''' and OnRowDeleting require.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As Data.DataRowBuilder) As Data.DataRow
        Return New DataRowWrapper(builder)
    End Function

    ''' <summary>
    ''' Lets DataTable.Clone and Copy produce a TDataTable, so the cast in Clone succeeds.
    ''' </summary>
    Protected Overrides Function CreateInstance() As System.Data.DataTable
        Return New TDataTable
    End Function
End Class
End Namespace
