' Static data-access helpers that build SQL text with TSQLBuilder and CVert.ToDBValue and run it
' through the connection, command and logging calls of TDataBase. Reads go through
' TDataTable.OpenQuery or through getDBValue and getDBValues, and each of these opens its own
' connection and frees it in a Finally block. Primary-key lookups in LoadDataRow and Exists share
' FillSqlBuilderWhere, which pairs the index values with the schema table's PrimaryKey columns in
' order. Inserts that must report a generated key either read @@IDENTITY on MSSql or tag the new
' record with a temporary value and read the key back; the TDataTable and TMemTable overloads then
' reload the whole record and add it under the table's writer lock. Updates go through data
' adapters built from an old select command, and the last functions translate .NET types and
' TypeCodes to ESQLVarType.
Imports meltalin.csharp
Namespace db
Public Class DBGlobal

#Region "LoadDB"
    ''' <summary>
    ''' Creates the table bound to Database under TableName and fills it by running SqlCommand. The
    ''' function name serves as the local variable, so the opened table is what is returned.
    ''' </summary>
    Public Shared Function LoadDataTable(ByVal Database As TDataBase, ByVal SqlCommand As String, Optional ByVal TableName As String = "") As TDataTable
        LoadDataTable = New TDataTable(Database, TableName)
        LoadDataTable.OpenQuery(SqlCommand)
    End Function

    ''' <summary>
    ''' Returns Nothing when the query yields no rows and returns the single row when it yields
    ''' exactly one. Two or more rows throw, so callers that expect several rows must use
    ''' LoadDataTable. The returned row still belongs to the loaded table, which can be reached
    ''' through its Table property.
    ''' </summary>
    Public Shared Function LoadDataRow(ByVal Database As TDataBase, ByVal SqlCommand As String, Optional ByVal TableName As String = "") As DataRow
        Dim tbl As TDataTable
        tbl = LoadDataTable(Database, SqlCommand, TableName)
        If tbl.Rows.Count = 0 Then
            LoadDataRow = Nothing
        ElseIf tbl.Rows.Count = 1 Then
            LoadDataRow = tbl.Rows(0)
        Else
            Throw New Exception("Die Abfrage enthält mehr als eine Zeile. Bitte verwende stattdessen LoadDataTable.")
        End If
    End Function

    ''' <summary>
    ''' Convenience overload for a single-value key. It wraps Index in a one-element array, so only
    ''' the first primary-key column of SchemaTable is matched.
    ''' </summary>
    Public Shared Function LoadDataRow(ByVal SchemaTable As TDataTable, ByVal Index As Object) As DataRow
        Return LoadDataRow(SchemaTable, New Object() {Index})
    End Function

    ''' <summary>
    ''' Runs the key query into a clone of SchemaTable, so the loaded row goes into a separate table
    ''' object rather than into SchemaTable. Zero matches give Nothing, one match gives the row, and
    ''' more than one throws.
    ''' </summary>
    Public Shared Function LoadDataRow(ByVal SchemaTable As TDataTable, ByVal Index() As Object) As DataRow
        Dim tbl As TDataTable
        tbl = DirectCast(SchemaTable.Clone, TDataTable)
        Dim sqlb As New TSQLBuilder(SchemaTable.TableName)

        FillSqlBuilderWhere(sqlb:=sqlb, Schematable:=SchemaTable, Index:=Index)
        tbl.OpenQuery(sqlb.Select)
        If tbl.Rows.Count = 0 Then
            LoadDataRow = Nothing
        ElseIf tbl.Rows.Count = 1 Then
            LoadDataRow = tbl.Rows(0)
        Else
            Throw New Exception
        End If
    End Function

    ''' <summary>
    ''' Replaces any existing Where terms with one column=value term per entry in Index. Each
    ''' Index(n) is paired with PrimaryKey(n) in order and formatted for that column's data type.
    ''' Example: a key of (OrderID Int32, Pos Int16) with Index {5, 2} gives two terms, both
    ''' formatted as vtInteger. More index values than key columns fail on the PrimaryKey array
    ''' access, and fewer values leave the later key columns unconstrained.
    ''' </summary>
    Private Shared Sub FillSqlBuilderWhere(ByVal sqlb As TSQLBuilder, ByVal Schematable As TDataTable, ByVal Index() As Object)
        sqlb.Where.Clear()
        Dim aColumn As DataColumn
        Dim n As Integer

        ' An empty Index makes the loop run from 0 to -1, so no term is added and the Where list
        ' stays empty.
        For n = 0 To CInt(Index.Length - 1)
            aColumn = Schematable.PrimaryKey(n)
            sqlb.Where.Add(aColumn.ColumnName & "=" & CVert.ToDBValue(Value:=Index(n), VarType:=DataTypeToSQLVarType(aColumn.DataType)))
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Creates a table bound to DataBase under the name Table and has it read its column
    ''' definitions from that database table. The result is used as the SchemaTable argument of the
    ''' key-based helpers.
    ''' </summary>
    Public Shared Function GetTableSchema(ByVal DataBase As TDataBase, ByVal Table As String) As meltalin.db.TDataTable
        GetTableSchema = New TDataTable(DataBase, Table)
        GetTableSchema.FillSchemaFromTable(Table)
    End Function

    ''' <summary>
    ''' Works like GetTableSchema, but the schema comes from an arbitrary query, so the result has
    ''' an empty TableName. SetPrimaryKeyInView can later give such a table a name and key columns.
    ''' </summary>
    Public Shared Function GetQuerySchema(ByVal DataBase As TDataBase, ByVal SqlCommand As String) As meltalin.db.TDataTable

        GetQuerySchema = New TDataTable(DataBase, "")
        GetQuerySchema.FillSchemaFromQuery(SqlCommand)
    End Function


    ''' <summary>
    ''' Convenience overload for a single-value key; it forwards to the array overload below.
    ''' </summary>
    Public Shared Function Exists(ByVal SchemaTable As TDataTable, ByVal Index As Object) As Boolean
        Return Exists(SchemaTable, New Object() {Index})
    End Function

    ''' <summary>
    ''' Counts the records whose primary-key columns equal Index by running a scalar COUNT(*) query
    ''' on a fresh connection. A DBNull result counts as no match, and any count above zero counts
    ''' as a match. Unlike LoadDataRow, several matches do not throw.
    ''' </summary>
    Public Shared Function Exists(ByVal SchemaTable As TDataTable, ByVal Index() As Object) As Boolean
        Dim c As Object
        Dim sqlb As New TSQLBuilder(SchemaTable.TableName)


        FillSqlBuilderWhere(sqlb:=sqlb, Schematable:=SchemaTable, Index:=Index)

        c = getDBValue(SchemaTable.DataBase, sqlb.Select("COUNT(*)"))
        If c Is DBNull.Value Then
            Exists = False
        Else
            Exists = CInt(c) > 0
        End If
    End Function


    ''' <summary>
    ''' Clamps the requested window to the array before copying: Start is forced into 0..Length and
    ''' Count into 0..Length-Start. Example: with 10 rows, Start 8 and Count 5 become Start 8 and
    ''' Count 2, so rows 8 and 9 are copied. A Start of -3 becomes 0. A Count of 0 or less gives an
    ''' empty array, because Dim Result(-1) declares zero elements.
    ''' </summary>
    Public Shared Function SelectLimit(ByVal Rows() As IDataRow, ByVal Start As Integer, ByVal Count As Integer) As DataRow()
        Start = Max(Start, 0)
        Start = Min(Start, Rows.Length)
        Count = Min(Count, Rows.Length - Start)
        Count = Max(Count, 0)

        Dim Result(Count - 1) As IDataRow
        Dim n As Integer
        For n = Start To Start + Count - 1
            Result(n - Start) = Rows(n)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Applies the same clamping and copy as the IDataRow overload, here for plain DataRow arrays.
    ''' The returned array is new but holds the same row objects.
    ''' </summary>
    Public Shared Function SelectLimit(ByVal Rows() As DataRow, ByVal Start As Integer, ByVal Count As Integer) As DataRow()
        Start = Max(Start, 0)
        Start = Min(Start, Rows.Length)
        Count = Min(Count, Rows.Length - Start)
        Count = Max(Count, 0)

        Dim Result(Count - 1) As DataRow
        Dim n As Integer
        For n = Start To Start + Count - 1
            Result(n - Start) = Rows(n)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' TMemRow version of the same windowed copy, with the same clamping rules.
    ''' </summary>
    Public Shared Function SelectLimit(ByVal Rows() As TMemRow, ByVal Start As Integer, ByVal Count As Integer) As TMemRow()
        Start = Max(Start, 0)
        Start = Min(Start, Rows.Length)
        Count = Min(Count, Rows.Length - Start)
        Count = Max(Count, 0)

        Dim Result(Count - 1) As TMemRow
        Dim n As Integer
        For n = Start To Start + Count - 1
            Result(n - Start) = Rows(n)
        Next
        Return Result
    End Function

#Region "ChangeID"
    ''' <summary>
    ''' Moves a record to a new primary-key value by deleting the stored record and inserting it
    ''' again under NewKey, then updates the in-memory row to match. Only the first primary-key
    ''' column is used, so the method suits single-column keys. If NewKey is already present, it
    ''' throws before any delete or insert is sent.
    ''' </summary>
    Public Shared Sub ChangeID(ByVal Row As IDataRow, ByVal NewKey As Object)
        Dim tbl As TDataTable
        Dim OldKey As Object
        Dim ParamList As TDBParamList
        Dim aColumn As DataColumn

        ' Writing pending changes first makes the database record match the row values that
        ' FillFromDataRow copies into the insert below.
        Row.Update()

        tbl = DirectCast(Row.Table, TDataTable)
        aColumn = tbl.PrimaryKey(0)
        ' OldKey is read before anything changes, because it locates the record that the Delete
        ' removes.
        OldKey = Row(aColumn.ColumnName)

        If tbl.Exists(NewKey) Then
            Throw New Exception("Der Key " & NewKey & " ist schon vergeben")
        Else
            Dim sqlbuilder As New TSQLBuilder(tbl.TableName)

            ' This Where term targets the old key and serves only the Delete. A new builder is
            ' created for the Insert, so the term does not carry over.
            sqlbuilder.Where.Add(aColumn.ColumnName & "=" & CVert.ToDBValue(Value:=OldKey, VarType:=DataTypeToSQLVarType(aColumn.DataType)))

            'Datenbank Insert
            ParamList = New TDBParamList
            ParamList.FillFromDataRow(Row, False, False)
            ' The parameter list holds the row's values, with only the key column replaced by
            ' NewKey.
            ParamList(aColumn.ColumnName).Value = NewKey
            Dim sll As New TStringList
            ' The delete runs in the same batch and transaction as the insert. XACT_ABORT rolls
            ' both back if any statement fails.
            sll.Add("SET XACT_ABORT ON")
            sll.Add(sqlbuilder.Delete)
            ' IDENTITY_INSERT ON lets the Insert supply an explicit value for the key column. It
            ' is switched off again in the same batch.
            sll.Add("SET IDENTITY_INSERT " & tbl.TableName & " ON")
            sqlbuilder = New TSQLBuilder(tbl.TableName)
            sll.Add(sqlbuilder.Insert(ParamList))
            sll.Add("SET IDENTITY_INSERT " & tbl.TableName & " OFF")
            ' The statements are joined with ';' and sent as one string. ExecSQL's default
            ' UseTransaction also wraps the whole batch in the transaction that AddTransaction
            ' adds.
            ExecSQL(tbl.DataBase, sll.ToString(";"))
            ' In memory the key column is read-only and auto-increment, so both flags are lifted
            ' to write NewKey into the row. The hash index is then rebuilt so that key lookups
            ' find the row under its new value. The Finally sets both flags back to True even if
            ' the assignment or the reindex throws.
            Try
                aColumn.AutoIncrement = False
                aColumn.ReadOnly = False
                Row(aColumn.ColumnName) = NewKey
                DirectCast(Row.Table, TDataTable).InitHashIndex()
            Finally
                aColumn.ReadOnly = True
                aColumn.AutoIncrement = True
            End Try

        End If
    End Sub
#End Region

    ''' <summary>
    ''' Removes items equal to the empty string from a new list filled from SQL, so the caller's
    ''' list is left unchanged. If nothing remains, it returns 0 without any database call.
    ''' Otherwise it joins the items with ';' and sends them as one batch.
    ''' </summary>
    Public Shared Function ExecSQL(ByVal DataBase As TDataBase, ByVal SQL As TStringList) As Integer
        Dim sll As TStringList = New TStringList
        sll.AddRange(SQL)
        sll.DeleteItemsWhere("")
        If sll.IsEmpty Then
            Return 0
        Else
            Return ExecSQL(DataBase, sll.Text(";"))
        End If
    End Function

    ''' <summary>
    ''' Opens a connection, logs the SQL, runs it as a non-query and logs the affected-row count.
    ''' The nested Finally blocks free the command and then the connection even when the command
    ''' fails, and the exception still reaches the caller after this cleanup.
    ''' </summary>
    Public Shared Function ExecSQL(ByVal DataBase As TDataBase, ByVal SQL As String, Optional ByVal UseTransaction As Boolean = True) As Integer

        Dim RowsAffected As Integer = -1
        Dim conn As System.Data.IDbConnection = DataBase.CreateConection
        Dim cmd As System.Data.IDbCommand

        Try
            DataBase.WriteLineToLogFile(conn, "ExecSQL: " & SQL)
            ' Unless UseTransaction is False, each call is wrapped in its own BEGIN/COMMIT with
            ' READ UNCOMMITTED. Statements sent in one string share that transaction.
            cmd = DataBase.CreateCommand(If(UseTransaction, AddTransaction(SQL), SQL), conn)
            Try
                RowsAffected = cmd.ExecuteNonQuery()
                DataBase.WriteLineToLogFile(conn, "RowsAffected: " & RowsAffected)
            Finally
                DataBase.FreeCommand(cmd)
            End Try

        Finally
            DataBase.FreeConnection(conn)
        End Try
        Return RowsAffected
    End Function

    ''' <summary>
    ''' Example: 'DELETE FROM T WHERE ID=1' becomes 'SET TRANSACTION ISOLATION LEVEL READ
    ''' UNCOMMITTED;BEGIN TRANSACTION;DELETE FROM T WHERE ID=1;COMMIT TRANSACTION'.
    ''' </summary>
    Private Shared Function AddTransaction(ByVal Sql As String) As String
        Return "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED;BEGIN TRANSACTION;" & Sql & ";COMMIT TRANSACTION"
    End Function

    ''' <summary>
    ''' Returns the first column of the first row through ExecuteScalar on a connection of its own.
    ''' A query with no rows yields Nothing, and a SQL NULL yields DBNull.Value, which is why Exists
    ''' checks for DBNull.
    ''' </summary>
    Public Shared Function getDBValue(ByVal DataBase As TDataBase, ByVal SQL As String) As Object
        Dim Conn As System.Data.IDbConnection = DataBase.CreateConection
        Try
            DataBase.WriteLineToLogFile(Conn, "getDBValue: " & SQL)
            Dim cmd As System.Data.IDbCommand = DataBase.CreateCommand(SQL, Conn)
            Try
                getDBValue = cmd.ExecuteScalar()
            Finally
                DataBase.FreeCommand(cmd)
            End Try
        Finally
            DataBase.FreeConnection(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row, requested with CommandBehavior.SingleRow, and returns all of its
    ''' columns in order. When the query returns no row, the array is never allocated and the result
    ''' is Nothing.
    ''' </summary>
    Public Shared Function getDBValues(ByVal DataBase As TDataBase, ByVal SQL As String) As Object()
        Dim Conn As System.Data.IDbConnection = DataBase.CreateConection
        Try
            DataBase.WriteLineToLogFile(Conn, "getDBValue: " & SQL)
            Dim cmd As System.Data.IDbCommand = DataBase.CreateCommand(SQL, Conn)
            Try
                Dim reader As System.Data.IDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow)
                Try
                    If reader.Read Then
                        ' ReDim sizes the function's own return array to the column count so that
                        ' GetValues can fill every field.
                        ReDim getDBValues(CInt(reader.FieldCount - 1))
                        reader.GetValues(getDBValues)
                    End If
                Finally
                    reader.Close()
                    reader.Dispose()
                End Try
            Finally
                DataBase.FreeCommand(cmd)
            End Try
        Finally
            DataBase.FreeConnection(Conn)
        End Try
    End Function


    ''' <summary>
    ''' Adds Table to a fresh builder and runs the generated INSERT. It returns True whenever
    ''' ExecSQL reports a count other than zero, and that includes -1.
    ''' </summary>
    Public Shared Function InsertIntoDB(ByVal DataBase As TDataBase, ByVal Table As String, ByVal DBParamList As TDBParamList) As Boolean
        Dim SQLBuilder As TSQLBuilder

        SQLBuilder = New TSQLBuilder
        SQLBuilder.Tables.Add(Table)
        Return ExecSQL(DataBase, SQLBuilder.Insert(DBParamList)) <> 0
    End Function

    ''' <summary>
    ''' Converts the parameters into the sorted name/value string list that the builder-based
    ''' overloads use, then forwards to the provider switch below.
    ''' </summary>
    Public Shared Function InsertRecordReturnIdent(ByVal DataBase As TDataBase, ByVal TableName As String, ByVal InsertParams As TDBParamList,
                                ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                                ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType) As Object
        Return InsertRecordReturnIdent(DataBase, TableName, InsertParams.ConvertToSortedStringList(True), AutowertFieldName, AutowertFieldType, TempFieldName, TempFieldType)
    End Function

    Public Shared Function InsertRecordReturnIdent(ByVal DataBase As TDataBase, ByVal TableName As String, ByVal InsertStringHashTable As TSortedStringList,
                                ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                                ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType) As Object

        If DataBase.DataBaseProvider = EDataBaseProvider.MSSql Then
            Return InsertRecordReturnIdentMSSQL(DataBase, TableName, InsertStringHashTable, AutowertFieldName, AutowertFieldType, TempFieldName, TempFieldType)
        Else
            Return InsertRecordReturnIdentGeneric(DataBase, TableName, InsertStringHashTable, AutowertFieldName, AutowertFieldType, TempFieldName, TempFieldType)
        End If
    End Function

    Private Shared Function InsertRecordReturnIdentMSSQL(ByVal DataBase As TDataBase, ByVal TableName As String, ByVal InsertStringHashTable As TSortedStringList,
                                ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                                ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType) As Object
        Dim s As String
        Dim sqlbuilder As New TSQLBuilder()
        sqlbuilder.Tables.Add(TableName)
        s = sqlbuilder.Insert(InsertStringHashTable)
        If Not InsertStringHashTable.Contains(TempFieldName) Then
            InsertStringHashTable.Add(TempFieldName, CVert.ToDBValue(Value:=0, VarType:=TempFieldType))
        End If
        s = AddTransaction(sqlbuilder.Insert(InsertStringHashTable)) & ";SELECT @@IDENTITY"
        Return getDBValue(DataBase, s)
    End Function

    ''' <summary>
    ''' Inserts the record with a random marker value in TempFieldName, finds it again by that
    ''' marker to read AutowertFieldName, and then resets TempFieldName to the caller's value or to
    ''' 0. The insert is built from tsh, a new list filled from InsertStringHashTable, so the
    ''' caller's list is not modified. The insert, the lookup and the reset run as three separate
    ''' calls, each on its own connection.
    ''' </summary>
    Private Shared Function InsertRecordReturnIdentGeneric(ByVal DataBase As TDataBase, ByVal TableName As String, ByVal InsertStringHashTable As TSortedStringList,
                                ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                                ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType) As Object
        Dim value As Object
        Dim TempString As String
        Dim sqlbuilder As New TSQLBuilder()

        Dim tsh As New TSortedStringList
        Dim rand As Integer = 2147483645
        ' CLng(rand / 2) rounds 1073741822.5 to the even value 1073741822, and that value is the
        ' second argument to Zufallszahl.
        Dim TempValue As Integer = Zufallszahl(CLng(rand), CLng(rand / 2))

        TempString = CVert.ToDBValue(Value:=TempValue, VarType:=TempFieldType)
        sqlbuilder.Tables.Add(TableName)
        tsh.AddHash(InsertStringHashTable, True)
        ' The random marker takes the place of any TempFieldName value the caller supplied. The
        ' later UPDATE restores that value.
        If tsh.Contains(TempFieldName) Then
            tsh.Item(TempFieldName) = TempString
        Else
            tsh.Add(TempFieldName, TempString)
        End If
        ExecSQL(DataBase, sqlbuilder.Insert(tsh))

        ' The record is found by its marker value alone, and getDBValue returns the first column
        ' of the first match, which here is the new key.
        value = getDBValue(DataBase, "SELECT " & AutowertFieldName & " FROM " & TableName & " WHERE " & TempFieldName & "=" & TempString)
        sqlbuilder.Clear()
        sqlbuilder.Tables.Add(TableName)
        ' The UPDATE targets the record that carries the marker and writes back the caller's own
        ' TempFieldName value, or 0 when the caller gave none.
        sqlbuilder.Where.Add(TempFieldName, TempString)
        tsh.Clear()
        If InsertStringHashTable.Contains(TempFieldName) Then
            tsh.Add(TempFieldName, InsertStringHashTable(TempFieldName))
        Else
            tsh.Add(TempFieldName, CVert.ToDBValue(Value:=0, VarType:=TempFieldType))
        End If
        ExecSQL(DataBase, sqlbuilder.Update(tsh))
        Return value
    End Function

    ''' <summary>
    ''' For tables whose key comes from the caller rather than from the database. It inserts
    ''' InsertParams, reads the new record back by the key value taken from InsertParams, and loads
    ''' that record into AddToDatatable. TableName defaults to the table's own name. InsertParams
    ''' must contain the first primary-key column, because both its VarType and its Value are read
    ''' from it.
    ''' </summary>
    Public Shared Function InsertRecordReturnRow(ByVal AddToDatatable As meltalin.db.TDataTable, ByVal InsertParams As meltalin.db.TDBParamList,
                                                 Optional ByVal TableName As String = "") As DataRow
        Dim v As Object
        Dim aDataRowsArray() As Object
        Dim oQuery As TQuery
        Dim PrimaryKey As String
        Dim PrimaryType As ESQLVarType

        If TableName = "" Then TableName = AddToDatatable.TableName

        PrimaryKey = AddToDatatable.PrimaryKey(0).ColumnName
        PrimaryType = InsertParams(PrimaryKey).VarType

        InsertIntoDB(AddToDatatable.DataBase, TableName, InsertParams)
        v = InsertParams(PrimaryKey).Value

        oQuery = New TQuery(AddToDatatable.DataBase)
        oQuery.Open("SELECT * FROM " & TableName _
                            & " WHERE  " & PrimaryKey & "=" & CVert.ToDBValue(v, PrimaryType), True)
        ' The record's values are copied into an array sized to FieldCount before Close, so the
        ' query is finished before the table's writer lock is taken.
        Try
            ReDim aDataRowsArray(oQuery.FieldCount - 1)
            oQuery.Reader.GetValues(aDataRowsArray)
        Finally
            oQuery.Close()
        End Try
        ' LoadDataRow with True adds or updates the row from the value array and accepts it, so a
        ' later Update does not insert the record again. The writer lock guards the table while
        ' the row is added.
        Try
            AddToDatatable.AcquireWriterLock()
            Return AddToDatatable.LoadDataRow(aDataRowsArray, True)
        Finally
            AddToDatatable.ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' Runs the identity insert, selects the new record by the returned key, and loads its values
    ''' into AddToDatatable under the writer lock. The added DataRow is what the function returns.
    ''' </summary>
    Public Shared Function InsertRecordReturnIdent(ByVal DataBase As TDataBase, ByVal AddToDatatable As meltalin.db.TDataTable, ByVal InsertParams As meltalin.db.TDBParamList,
                    ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                    ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType,
                    Optional ByVal TableName As String = "") As DataRow
        Dim v As Object
        Dim aDataRowsArray() As Object
        Dim oQuery As TQuery

        If TableName = "" Then TableName = AddToDatatable.TableName
        v = InsertRecordReturnIdent(DataBase, TableName, InsertParams, AutowertFieldName, AutowertFieldType, TempFieldName, TempFieldType)
        oQuery = New TQuery(DataBase)
        oQuery.Open("SELECT * FROM " & TableName _
                            & " WHERE  " & AutowertFieldName & "=" & CVert.ToDBValue(v, AutowertFieldType), True)
        Try
            ReDim aDataRowsArray(oQuery.FieldCount - 1)
            oQuery.Reader.GetValues(aDataRowsArray)
        Finally
            oQuery.Close()
        End Try
        Try
            AddToDatatable.AcquireWriterLock()
            Return AddToDatatable.LoadDataRow(aDataRowsArray, True)
        Finally
            AddToDatatable.ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' TMemTable version of the overload above: the same insert and reload, but the record is added
    ''' to the in-memory table and returned as a TMemRow.
    ''' </summary>
    Public Shared Function InsertRecordReturnIdent(ByVal DataBase As TDataBase, ByVal AddToDatatable As meltalin.TMemTable, ByVal InsertParams As meltalin.db.TDBParamList,
                    ByVal AutowertFieldName As String, ByVal AutowertFieldType As ESQLVarType, _
                    ByVal TempFieldName As String, ByVal TempFieldType As ESQLVarType,
                    Optional ByVal TableName As String = "") As TMemRow
        Dim v As Object
        Dim aDataRowsArray() As Object
        Dim oQuery As TQuery

        If TableName = "" Then TableName = AddToDatatable.TableName
        v = InsertRecordReturnIdent(DataBase, TableName, InsertParams, AutowertFieldName, AutowertFieldType, TempFieldName, TempFieldType)
        oQuery = New TQuery(DataBase)
        oQuery.Open("SELECT * FROM " & TableName _
                            & " WHERE  " & AutowertFieldName & "=" & CVert.ToDBValue(v, AutowertFieldType), True)
        Try
            ReDim aDataRowsArray(oQuery.FieldCount - 1)
            oQuery.Reader.GetValues(aDataRowsArray)
        Finally
            oQuery.Close()
        End Try
        Try
            AddToDatatable.AcquireWriterLock()
            Return AddToDatatable.LoadDataRow(aDataRowsArray, True)
        Finally
            AddToDatatable.ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' Writes dt's pending changes through a data adapter built from OldSelectCommand on a
    ''' connection of its own. The command builder object is created for that adapter before Update
    ''' runs and is freed with the adapter in the inner Finally. When ContinueUpdateOnError is True,
    ''' the adapter marks failing rows with errors and continues instead of stopping. On any
    ''' failure, the message and the table name are logged before the exception is rethrown.
    ''' </summary>
    Public Shared Sub UpdateDataTable(ByVal DataBase As TDataBase, ByVal dt As System.Data.DataTable, ByVal OldSelectCommand As String, Optional ByVal ContinueUpdateOnError As Boolean = False)
        Dim conn As IDbConnection = DataBase.CreateConection()
        Try
            Dim da As System.Data.Common.DbDataAdapter = DataBase.CreateDataAdapter(OldSelectCommand, conn)
            da.ContinueUpdateOnError = ContinueUpdateOnError
            Dim cb As Object = DataBase.CreateCommandBuilder(da)
            Try
                da.Update(dt)
            Finally
                DataBase.FreeCommandBuilder(cb)
                DataBase.FreeDataAdapter(da)
            End Try
        Catch ex As Exception
            DataBase.WriteLineToLogFile(conn, ex.Message)
            DataBase.WriteLineToLogFile(conn, "Table:" & dt.TableName)
            Throw
        Finally
            DataBase.FreeConnection(conn)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the row's own IDataRow.Update. The cast throws InvalidCastException for a row
    ''' that does not implement IDataRow.
    ''' </summary>
    Public Shared Sub UpdateDataRow(ByVal Row As System.Data.DataRow)
        DirectCast(Row, IDataRow).Update()
    End Sub

    ''' <summary>
    ''' Gives the row's table SchemaTable's name and key columns, then updates the whole table.
    ''' Every pending change in that table is written, not only this row.
    ''' </summary>
    Public Shared Sub UpdateDataRow(ByVal Row As System.Data.DataRow, ByVal SchemaTable As System.Data.DataTable)
        Dim tbl As TDataTable = DirectCast(DirectCast(Row, IDataRow).Table, TDataTable)
        SetPrimaryKeyInView(tbl, SchemaTable)
        tbl.Update()
    End Sub

    ''' <summary>
    ''' Wraps the single row in a one-element array for the batch overload.
    ''' </summary>
    Public Shared Sub UpdateDataRow(ByVal DataBase As TDataBase, ByVal Row As System.Data.DataRow, ByVal OldSelectCommand As String)
        Dim aRows(0) As DataRow
        aRows(0) = Row
        UpdateDataRow(DataBase, aRows, OldSelectCommand)
    End Sub

    ''' <summary>
    ''' Performs the same adapter-based write as UpdateDataTable, but only for the given rows. On
    ''' failure, the table name of the first row is logged when at least one row exists, and the
    ''' exception is then rethrown.
    ''' </summary>
    Public Shared Sub UpdateDataRow(ByVal DataBase As TDataBase, ByVal Rows() As System.Data.DataRow, ByVal OldSelectCommand As String, Optional ByVal ContinueUpdateOnError As Boolean = False)
        Dim conn As IDbConnection = DataBase.CreateConection()
        Try
            Dim da As System.Data.Common.DbDataAdapter = DataBase.CreateDataAdapter(OldSelectCommand, conn)
            da.ContinueUpdateOnError = ContinueUpdateOnError
            Dim cb As Object = DataBase.CreateCommandBuilder(da)
            Try
                da.Update(Rows)
            Finally
                DataBase.FreeCommandBuilder(cb)
                DataBase.FreeDataAdapter(da)
            End Try
        Catch ex As Exception
            DataBase.WriteLineToLogFile(conn, ex.Message)
            If Rows.Length <> 0 Then
                DataBase.WriteLineToLogFile(conn, "Table:" & Rows(0).Table.TableName)
            End If
            Throw ex
        Finally
            DataBase.FreeConnection(conn)
        End Try
    End Sub

#Region "SetPrimaryKeyInView"
    ''' <summary>
    ''' Gives a query result the identity of a base table so that it can be written back. The key
    ''' columns named in SchemaTable are looked up by name in View and set as View's PrimaryKey, and
    ''' View takes SchemaTable's name. Nothing changes when the names match and the key counts are
    ''' equal, or when the key column names already match pair by pair. A key column missing from
    ''' View throws.
    ''' </summary>
    Public Shared Sub SetPrimaryKeyInView(ByVal View As DataTable, ByVal SchemaTable As DataTable)
        Dim aColumn As DataColumn

        If View.TableName = SchemaTable.TableName AndAlso View.PrimaryKey.Length = SchemaTable.PrimaryKey.Length Then
            'schon gesetzt
        Else
            ' erst checken, ob evtl. die gewünschten Namen schon gesetzt sind
            If View.PrimaryKey.Length = SchemaTable.PrimaryKey.Length Then
                Dim b As Boolean = True

                For i As Integer = 0 To View.PrimaryKey.Length - 1
                    If Not View.PrimaryKey(i).ColumnName = SchemaTable.PrimaryKey(i).ColumnName Then
                        b = False
                        Exit For
                    End If
                Next
                If b Then
                    Exit Sub
                End If
            End If
            'nicht gesetzt, also selbst machen.

            Dim ls As New ArrayList

            ' The key columns are collected in SchemaTable's order, so a composite key keeps the
            ' same column order in View.
            For Each aColumn In SchemaTable.PrimaryKey
                If View.Columns.Contains(aColumn.ColumnName) Then
                    ls.Add(View.Columns(aColumn.ColumnName))
                Else
                    Throw New Exception("Sicht enthält nicht alle Primärschlüssel, um Datensatz eindeutig zu identifizieren.")
                End If
            Next
            View.PrimaryKey = DirectCast(ls.ToArray(GetType(DataColumn)), DataColumn())
            View.TableName = SchemaTable.TableName
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Builds 'Column LIKE &lt;text&gt;', formatting SearchExpression as a string literal with
    ''' SQLWildcards set to False.
    ''' </summary>
    Public Shared Function GetLikeExpression(ByVal Column As String, ByVal SearchExpression As String, _
                                 Optional ByVal DataTableSyntax As Boolean = False) As String
        Return Column & " LIKE " & CVert.ToDBValue(SearchExpression, VarType:=ESQLVarType.vtString, SQLWildcards:=False)
    End Function

    ''' <summary>
    ''' Copies each destination column's value from SourceRow by column name. Unique columns are
    ''' skipped unless OverridePrimaryKey is True. A read-only column is unlocked for its single
    ''' assignment and locked again after it. SourceRow must contain every column of the destination
    ''' table.
    ''' </summary>
    Public Shared Sub CopyRowValues(ByVal DestinationRow As IDataRow, ByVal SourceRow As IDataRow, ByVal OverridePrimaryKey As Boolean)
        Dim aColumn As DataColumn
        Dim t As DataTable
        Dim set_ReadOnlyTo As Boolean = False
        t = DestinationRow.Table
        For Each aColumn In t.Columns
            If Not aColumn.Unique OrElse OverridePrimaryKey Then
                If aColumn.ReadOnly Then
                    aColumn.ReadOnly = False
                    set_ReadOnlyTo = True
                End If

                DestinationRow(aColumn.ColumnName) = SourceRow(aColumn.ColumnName)

                If set_ReadOnlyTo Then
                    aColumn.ReadOnly = True
                    set_ReadOnlyTo = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' TMemRow version with the same rules, applied to TMemColumn flags.
    ''' </summary>
    Public Shared Sub CopyRowValues(ByVal DestinationRow As TMemRow, ByVal SourceRow As TMemRow, ByVal OverridePrimaryKey As Boolean)
        Dim aColumn As TMemColumn
        Dim t As TMemTable
        Dim set_ReadOnlyTo As Boolean = False
        t = DestinationRow.Table
        For Each aColumn In t.Columns
            If Not aColumn.Unique OrElse OverridePrimaryKey Then
                If aColumn.ReadOnly Then
                    aColumn.ReadOnly = False
                    set_ReadOnlyTo = True
                End If

                DestinationRow(aColumn.ColumnName) = SourceRow(aColumn.ColumnName)

                If set_ReadOnlyTo Then
                    aColumn.ReadOnly = True
                    set_ReadOnlyTo = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' FillSqlBuilderWhere and ChangeID use this function to choose how CVert.ToDBValue formats a
    ''' key value.
    ''' </summary>
    Public Shared Function DataTypeToSQLVarType(ByVal t As System.Type) As ESQLVarType
        Dim s As String
        s = t.ToString
        ' Matching is by full type name. Byte, Int16 and Int32 map to vtInteger, Int64 to vtLong
        ' and Decimal to vtDouble, and any type not listed, such as Single or Guid, throws.
        If s = "System.Byte" Then
            Return ESQLVarType.vtInteger
        ElseIf s = "System.Boolean" Then
            Return ESQLVarType.vtBoolean
        ElseIf s = "System.Int16" Then
            Return ESQLVarType.vtInteger
        ElseIf s = "System.Int32" Then
            Return ESQLVarType.vtInteger
        ElseIf s = "System.Int64" Then
            Return ESQLVarType.vtLong
        ElseIf s = "System.Decimal" Then
            Return ESQLVarType.vtDouble
        ElseIf s = "System.Double" Then
            Return ESQLVarType.vtDouble
        ElseIf s = "System.DateTime" Then
            Return ESQLVarType.vtDateTime
        ElseIf s = "System.String" Then
            Return ESQLVarType.vtString
        Else
            Throw New Exception("DataTypeToSQLVarType(" & t.ToString & "): Typ wird nicht unterstützt")
        End If

    End Function

    ''' <summary>
    ''' Maps each TypeCode to its CLR type. Empty and DBNull both give DBNull, Object gives Object,
    ''' and any value outside the listed codes throws.
    ''' </summary>
    Public Shared Function TypeCodeToType(ByVal TypeCode As System.TypeCode) As Type
        Select Case TypeCode
            Case TypeCode.Empty
                Return GetType(System.DBNull)
            Case TypeCode.Object
                Return GetType(Object)
            Case TypeCode.DBNull
                Return GetType(System.DBNull)
            Case TypeCode.Boolean
                Return GetType(Boolean)
            Case TypeCode.Char
                Return GetType(Char)
            Case TypeCode.SByte
                Return GetType(SByte)
            Case TypeCode.Byte
                Return GetType(Byte)
            Case TypeCode.Int16
                Return GetType(Int16)
            Case TypeCode.UInt16
                Return GetType(UInt16)
            Case TypeCode.Int32
                Return GetType(Int32)
            Case TypeCode.UInt32
                Return GetType(UInt32)
            Case TypeCode.Int64
                Return GetType(Int64)
            Case TypeCode.UInt64
                Return GetType(UInt64)
            Case TypeCode.Single
                Return GetType(Single)
            Case TypeCode.Double
                Return GetType(Double)
            Case TypeCode.Decimal
                Return GetType(Decimal)
            Case TypeCode.DateTime
                Return GetType(DateTime)
            Case TypeCode.String
                Return GetType(String)
            Case Else
                Throw New Exception("TypeCodeToType(" & TypeCode.ToString & "): Typ wird nicht unterstützt")
        End Select
    End Function

    ''' <summary>
    ''' Maps a TypeCode to the ESQLVarType used when values are formatted. Empty and DBNull give
    ''' vtDBNull, Object gives vtVariant, Char gives vtString, and the whole-number codes give
    ''' vtInteger. A TypeCode not listed reaches the end without a Return and so returns
    ''' ESQLVarType's default value.
    ''' </summary>
    Public Shared Function TypeCodeToSQLVarType(ByVal TypeCode As System.TypeCode) As ESQLVarType
        Select Case TypeCode
            Case TypeCode.Empty
                Return ESQLVarType.vtDBNull
            Case TypeCode.Object
                Return ESQLVarType.vtVariant
            Case TypeCode.DBNull
                Return ESQLVarType.vtDBNull
            Case TypeCode.Boolean
                Return ESQLVarType.vtBoolean
            Case TypeCode.Char
                Return ESQLVarType.vtString
            Case TypeCode.SByte
                Return ESQLVarType.vtInteger
            Case TypeCode.Byte
                Return ESQLVarType.vtInteger
            Case TypeCode.Int16
                Return ESQLVarType.vtInteger
            Case TypeCode.UInt16
                Return ESQLVarType.vtInteger
            Case TypeCode.Int32
                Return ESQLVarType.vtInteger
            Case TypeCode.UInt32
                Return ESQLVarType.vtInteger
            Case TypeCode.Int64
                Return ESQLVarType.vtInteger
            Case TypeCode.UInt64
                Return ESQLVarType.vtInteger
            Case TypeCode.Single
                Return ESQLVarType.vtInteger
            Case TypeCode.Double
                Return ESQLVarType.vtDouble
            Case TypeCode.Decimal
                Return ESQLVarType.vtInteger
            Case TypeCode.DateTime
                Return ESQLVarType.vtDateTime
            Case TypeCode.String
                Return ESQLVarType.vtString
        End Select
    End Function
End Class
End Namespace
