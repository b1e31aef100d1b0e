' Turns the pending changes of a TDataTable into INSERT, UPDATE and DELETE statements and runs
' them against the table's database. Update(TDataTable) collects every added, modified or deleted
' row. DoInsert, DoUpdate or DoDelete then build one statement per row through the shared
' TSQLBuilder and Params. The statements are sent as one batch, with a fallback to one statement
' at a time if the batch fails. The row overloads do the same for a single IDataRow on a fresh
' TDBUpdater, and each row is accepted as soon as its statement is built, before anything reaches
' the database.
Imports System.Data
Imports System.Text
Imports meltalin.SQLParser

Namespace db
''' <summary>
''' DBUpdater Klasse
''' </summary>
''' <remarks>
''' Es wird autocommit für die Tabelle benötigt
''' </remarks>
Public Class TDBUpdater


    Private DataBase As TDataBase
    ''' <summary>
    ''' Reused for every row: Clear resets it once per update, and SetWhere rewrites its Where list
    ''' for each row.
    ''' </summary>
    Private sqlb As New TSQLBuilder
    Private Params As New TSortedStringList
    Private dt As TDataTable
    Private _IsUpdating As Boolean
    Private _FortschrittRowCount As Integer
    Private _FortschrittCurrentRow As Integer
    Private CommandList As ArrayList
    ''' <summary>
    ''' Columns left out of INSERT and UPDATE statements; the list is created empty on first read.
    ''' </summary>
    Private _NoUpdateColums As TStringList

    Public ReadOnly Property IsUpdating() As Boolean
        Get
            Return _IsUpdating
        End Get
    End Property

    Public ReadOnly Property FortschrittRowCount() As Integer
        Get
            Return _FortschrittRowCount
        End Get
    End Property

    Public ReadOnly Property FortschrittCurrentRow() As Integer
        Get
            Return _FortschrittCurrentRow
        End Get
    End Property


    Property NoUpdateColums() As TStringList
        Get
            If _NoUpdateColums Is Nothing Then _NoUpdateColums = New TStringList
            Return _NoUpdateColums
        End Get
        Set(ByVal value As TStringList)
            _NoUpdateColums = value
        End Set
    End Property
    ''' <summary>
    ''' Updated eine Tabelle
    ''' </summary>
    ''' <remarks>
    ''' Webapplicationserver benutzen UpdateInternal(IDataRow)
    ''' </remarks>
    Public Sub Update(ByVal Table As TDataTable)
        ' A call made while this instance is already updating returns without doing anything.
        If _IsUpdating Then Exit Sub
        _IsUpdating = True
        Try
            dt = Table
            DataBase = Table.DataBase
            If Table.TableName = "" Then Throw New Exception("Es muss ein Tabellenname angegenben werden")
            ' Leaves through the outer Finally, so _IsUpdating is still reset.
            If Table.Rows.Count = 0 Then Exit Sub
            If Table.PrimaryKey.Length = 0 Then Throw New Exception("Es wird mindestens ein PrimaryKey benötigt")
            sqlb.Clear()
            sqlb.Tables.Add(Table.TableName)
            CommandList = New ArrayList
            ' Picks only rows whose pending state is deleted, modified or added; with an empty
            ' filter and sort, rows keep the table's own order.
            Dim Rows() As DataRow = dt.Select("", "", DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
            _FortschrittRowCount = Rows.Length
            _FortschrittCurrentRow = 0
            ' The writer lock covers only building statements and accepting rows; it is released
            ' before any SQL runs.
            dt.AcquireWriterLock()
            Try
                For IDXC As Integer = 0 To Rows.Length - 1
                    _FortschrittCurrentRow = _FortschrittCurrentRow + 1
                    Dim drR As DataRow = Rows(IDXC)
                    Try
                        Select Case drR.RowState
                            Case DataRowState.Added
                                DoInsert(drR)
                            Case DataRowState.Deleted
                                DoDelete(drR)
                            Case DataRowState.Detached
                            Case DataRowState.Modified
                                DoUpdate(drR)
                        End Select
                    Catch ex As Exception
                        ' A row that fails here is logged and accepted anyway. Its change is
                        ' dropped from the table, not kept for a later update.
                        DataBase.WriteToLogFile(dt.TableName & ": " & ex.ToString)
                        drR.AcceptChanges()
                    End Try
                Next
            Finally
                dt.ReleaseWriterLock()
                _FortschrittRowCount = 0
                _FortschrittCurrentRow = 0
            End Try
            If CommandList.Count <> 0 Then
                Dim con As IDbConnection = DataBase.CreateConection
                ' Statements are joined with ";" into one command text; the builder starts with a
                ' capacity of 1048576 characters.
                Dim sbSQL As New StringBuilder(1048576)
                For IDX As Integer = 0 To CommandList.Count - 1
                    sbSQL.Append(CStr(CommandList(IDX)) & ";")
                Next
                Dim cmd As IDbCommand = DataBase.CreateCommand(sbSQL.ToString, con)
                sbSQL = Nothing
                ' 86400 seconds gives the whole batch up to a day to finish.
                cmd.CommandTimeout = 86400
                Try
                    DataBase.WriteLineToLogFile(con, cmd.CommandText)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    DataBase.WriteLineToLogFile(con, "UPDATE ERROR " & dt.TableName & ": " & ex.ToString & "; Wechsel in Einzelmodus")
                    ' In the fallback, each statement runs alone with a 30-second timeout. A
                    ' failing statement is logged and skipped, so the rest still run.
                    cmd.CommandTimeout = 30
                    For IDX As Integer = 0 To CommandList.Count - 1
                        cmd.CommandText = CStr(CommandList(IDX))
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex1 As Exception
                            DataBase.WriteLineToLogFile(con, cmd.CommandText & ": " & ex1.ToString)
                        End Try
                    Next
                End Try
                DataBase.FreeCommand(cmd)
                DataBase.FreeConnection(con)
            End If
        Finally
            CommandList = Nothing
            _IsUpdating = False
        End Try
    End Sub
    ''' <summary>
    ''' Updated Datasets aus Schnittstelle
    ''' </summary>
    ''' <remarks>
    ''' web only
    ''' </remarks>
    Sub Update(ByVal Rows() As ICollection)
        ' Works on a fresh updater, so NoUpdateColums and progress values set on this instance do
        ' not apply.
        Dim dbup As New TDBUpdater
        dbup.UpdateInternal(Rows)
    End Sub
    Private Sub UpdateInternal(ByVal Rows() As ICollection)
        For Each c As ICollection In Rows
            For Each row As IDataRow In c
                UpdateInternal(row)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Updated eine Row
    ''' </summary>
    ''' <remarks>
    ''' Webapplicationserver benutzen UpdateInternal(IDataRow)
    ''' </remarks>
    Sub Update(ByVal Row As IDataRow)
        Dim dbup As New TDBUpdater
        dbup.UpdateInternal(Row)
    End Sub
    Private Sub UpdateInternal(ByVal Row As IDataRow)
        'Neue Struktur des Datasets (seit 03.03.2009)
        Dim TableName As String
        If _IsUpdating Then Exit Sub
        _IsUpdating = True
        Try
            dt = Row.Table
            If dt.PrimaryKey.Length = 0 Then Throw New Exception("Es wird mindestens ein PrimaryKey benötigt")
            DataBase = dt.DataBase
            TableName = dt.TableName
            If TableName = "" Then Throw New Exception("Es muss ein Tabellenname angegenben werden")
            sqlb.Clear()
            sqlb.Tables.Add(TableName)
            CommandList = New ArrayList
            Select Case Row.RowState
                Case DataRowState.Added
                    DoInsert(Row)
                Case DataRowState.Deleted
                    DoDelete(Row)
                Case DataRowState.Detached
                Case DataRowState.Modified
                    DoUpdate(Row)
            End Select
            ' A single row yields at most one statement, so only the first entry is executed, on
            ' the database of the row's table.
            If CommandList.Count <> 0 Then CType(Row.Table, TDataTable).DataBase.ExecSQL(CommandList(0))
        Finally
            _IsUpdating = False
        End Try
    End Sub



    Private Sub SetWhere(ByVal Row As IDataRow)
        'Neue Struktur (seit 03.03.2009)
        sqlb.Where.Clear()
        For Each column As DataColumn In dt.PrimaryKey
            ' Key values come from the Original version. A row whose key was edited is therefore
            ' matched by its old key, and a deleted row, which has only an Original version, can
            ' still be addressed.
            sqlb.Where.Add(column.ColumnName & "=" & CVert.ToDBValue(Row.Item(column.ColumnName, DataRowVersion.Original), DBGlobal.DataTypeToSQLVarType(column.DataType)))
        Next
    End Sub
    Private Sub FillParams(ByVal Row As IDataRow)
        'Neue Struktur (seit 03.03.2009)
        Dim Ordinal As Integer
        Params.Clear()
        For Each column As DataColumn In dt.Columns
            Ordinal = column.Ordinal
            If NoUpdateColums.Contains(column.ColumnName) Then Continue For
            ' A column is sent only if Object.Equals finds its Original and Current values
            ' different. For example, Original 5 and Current 7 sends 7, while DBNull on both sides
            ' is skipped.
            If Not Object.Equals(Row.Item(Ordinal, DataRowVersion.Original), Row.Item(Ordinal, DataRowVersion.Current)) Then
                Params.Add(column.ColumnName, CVert.ToDBValue(Row.Item(Ordinal), DBGlobal.DataTypeToSQLVarType(column.DataType)))
            End If
        Next
    End Sub
    Private Sub DoUpdate(ByVal Row As DataRow)
        SetWhere(Row)
        FillParams(Row)
        ' Must follow SetWhere and FillParams, because AcceptChanges replaces the Original version
        ' they read. The row counts as saved even when no column changed and no statement is
        ' added.
        Row.AcceptChanges()
        If Params.isEmpty Then Exit Sub
        CommandList.Add(sqlb.Update(Params))
    End Sub

    Private Sub DoInsert(ByVal Row As DataRow)
        'Neue Struktur (seit 03.03.2009)
        Params.Clear()
        For Each column As DataColumn In dt.Columns
            If Not NoUpdateColums.Contains(column.ColumnName) Then
                ' Every column not excluded is sent with its current value, whether or not that
                ' value is null.
                Params.Add(column.ColumnName, CVert.ToDBValue(Row.Item(column.ColumnName), DBGlobal.DataTypeToSQLVarType(column.DataType)))
            End If
        Next
        Row.AcceptChanges()
        If Params.isEmpty Then Exit Sub
        CommandList.Add(sqlb.Insert(Params))
    End Sub
    Private Sub DoDelete(ByVal Row As DataRow)
        SetWhere(Row)
        ' The WHERE clause has to be built first, because accepting a deleted row detaches it and
        ' its Original values can no longer be read.
        Row.AcceptChanges()
        CommandList.Add(sqlb.Delete())
    End Sub

End Class
End Namespace
