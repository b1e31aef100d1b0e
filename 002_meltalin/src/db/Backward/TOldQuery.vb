' Runs SQL against a TDataBase through OleDb, exposes the result as a TDataSet, and writes record
' edits back with generated UPDATE and INSERT statements. SQL text is collected in the SQL string
' list. Open and ExecSQL pass that text through TSqlParser, take a connection from DataBase,
' attach any parameters handed to them, log the statement, and give the connection back after the
' statement runs, also when it throws. Open loads the rows into a DataTable and assigns it to the
' base dataset, while ExecSQL only records the affected row count and refuses to run while the
' query is open. The write-back methods run their statements on a second query over the same
' database.
Imports System.Data.OleDb

Namespace db.Backward

Public Class TOldQuery
    Inherits TDataSet

    ''' <summary>
    ''' Returned by ParamByName for one parameter name. Each setter adds the value to the
    ''' shared parameter list under that name with the matching SQL type, so the next Open or
    ''' ExecSQL binds it.
    ''' </summary>
    Public Class TOldQuery_ParamByName

        ''' <summary>
        ''' Name under which this wrapper reads and writes its value in the list handed in by
        ''' ParamByName.
        ''' </summary>
        Private ParamKey As String
        Private ParamList As TDBParamList

        Private Function getValue() As Object
            Return ParamList(ParamKey).Value
        End Function

        ''' <summary>
        ''' Lets the caller choose the SQL type, e.g. Query.ParamByName("ID")(ESQLVarType.SQL_INTEGER) = 5.
        ''' </summary>
        Default Public Property asSQLVarType(ByVal SQLVarType As ESQLVarType) As Object
            Get
                Return getValue()
            End Get
            Set(ByVal value As Object)
                ' The getter ignores SQLVarType and returns whatever value is stored under the
                ' key.
                ParamList.Add(ParamKey, value, SQLVarType)
            End Set
        End Property

        Public Property asString() As String
            Get
                Return getValue()
            End Get
            Set(ByVal value As String)
                ParamList.Add(ParamKey, value, ESQLVarType.SQL_VARCHAR)
            End Set
        End Property

        Public Property asBinary() As Byte()
            Get
                Return getValue()
            End Get
            Set(ByVal value As Byte())
                ParamList.Add(ParamKey, value, ESQLVarType.SQL_BINARY)
            End Set
        End Property

        Public Property asInteger() As Integer
            Get
                Return getValue()
            End Get
            Set(ByVal value As Integer)
                ParamList.Add(ParamKey, value, ESQLVarType.SQL_INTEGER)
            End Set
        End Property

        Public Property asDateTime() As DateTime
            Get
                Return getValue()
            End Get
            Set(ByVal value As DateTime)
                ParamList.Add(ParamKey, value, ESQLVarType.SQL_DATE)
            End Set
        End Property

        Public Sub New(ByVal ParamKey As String, ByVal ParamList As TDBParamList)
            Me.ParamKey = ParamKey
            Me.ParamList = ParamList
        End Sub

    End Class

    Public WithEvents Command As OleDbCommand

    Public WithEvents DataAdapter As OleDbDataAdapter

    ''' <summary>
    ''' Owns the parameter list that ParamByName writes to; Parse is applied to the SQL text on
    ''' every Open and ExecSQL.
    ''' </summary>
    Private SQLParser As New TSqlParser

    Private _ParsedSQL As String
    ''' <summary>
    ''' Parsed text of the last Open, replayed by Refresh.
    ''' </summary>
    Private _OpenSQL As String

    ''' <summary>
    ''' When True, Open calls FillSchema before Fill so the DataTable gets key and auto-increment
    ''' information; InsertRecord needs DataTable.PrimaryKey and UpdateRecord reads AutoIncrement
    ''' from it.
    ''' </summary>
    Private _EnableSchema As Boolean = True

    Private _DataBase As TDataBase

    ''' <summary>
    ''' Holds the table name while no data is loaded; Open copies it onto the new DataTable.
    ''' </summary>
    Private TableName_Nachreichen As String


    Public Property EnableSchema() As Boolean
        Get
            Return _EnableSchema
        End Get
        Set(ByVal value As Boolean)
            _EnableSchema = value
        End Set
    End Property

    Public Property DataBase() As TDataBase
        Get
            Return _DataBase
        End Get
        Set(ByVal value As TDataBase)
            _DataBase = value
        End Set
    End Property

    ''' <summary>
    ''' While active, a rename changes the loaded DataTable; before Open, it only sets the name Open
    ''' will use.
    ''' </summary>
    Public Property TableName() As String
        Get
            If Active Then
                Return DataTable.TableName
            Else
                Return TableName_Nachreichen
            End If
        End Get
        Set(ByVal value As String)
            If Active Then
                DataTable.TableName = value
            Else
                TableName_Nachreichen = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the result in ParsedSQL without running anything; Open calls it on each open.
    ''' </summary>
    Public Sub ParseSQL()
        _ParsedSQL = SQLParser.Parse(SQL.Text())
    End Sub

    Public ReadOnly Property ParsedSQL() As String
        Get
            Return _ParsedSQL
        End Get
    End Property

    Public Sub ClearParams()
        ' Drops the values set through ParamByName; InsertRecord calls this between its INSERT and
        ' the MAX query.
        SQLParser.ParamList.Clear()
    End Sub

    ''' <summary>
    ''' Reruns the statement of the last Open. The SQL list is replaced by that parsed text, so
    ''' changes made to SQL since then are discarded, and a closed query throws.
    ''' </summary>
    Public Overrides Sub Refresh()
        If Not Active Then
            Throw New Exception("TOldQuery.Refresh: Aktion bei geschlossener Datemenge nicht möglich")
        Else
            Me.Close()
            Me.SQL.Clear()
            Me.SQL.Add(_OpenSQL)
            Me.Open()
        End If
    End Sub

    Public Overrides Sub DeleteRecord()
        _State = EDataSetState.Deleting
        MyBase.DeleteRecord()
    End Sub

    ''' <summary>
    ''' Writes the columns in RowDic (column name to new value) back with one UPDATE before updating
    ''' the local row through the base class. Each primary key column becomes a WHERE term with a
    ''' PRIMARY_KEY_ parameter bound as integer, and each non-auto-increment column becomes column =
    ''' :column. Example: key ID = 5 and RowDic {Name: "x"} give ID=:PRIMARY_KEY_ID bound to 5 and
    ''' Name=:Name bound to "x". Only Int32 and String columns get a parameter value here.
    ''' </summary>
    Public Overrides Sub UpdateRecord(ByVal RowDic As TSortedList)
        _State = EDataSetState.Updating
        Dim SQLBuilder As New TSQLBuilder
        Dim f As TField
        Dim i As Integer
        Dim ValueList As New TSortedStringList
        ' A separate query on the same database runs the statement, so this query's loaded rows
        ' and parameters stay as they are.
        Dim Query As New TOldQuery(DataBase)
        SQLBuilder.Tables.Add(TableName)
        For i = 0 To PrimaryKeyCount - 1
            SQLBuilder.Where.Add(PrimaryKey(i).FieldName & "=:PRIMARY_KEY_" & PrimaryKey(i).FieldName)
            Query.ParamByName("PRIMARY_KEY_" & PrimaryKey(i).FieldName).asInteger = PrimaryKey(i).Value
        Next
        For i = 0 To RowDic.Count - 1
            f = (FieldByName(RowDic.KeyByIndex(i)))
            If Not f.AutoIncrement Then
                ValueList.Add(RowDic.KeyByIndex(i), ":" & f.FieldName)
                Select Case f.VarType.Name.ToLower
                    Case "int32"
                        Query.ParamByName(f.FieldName).asInteger = RowDic.ItemByIndex(i)
                    Case "string"
                        Query.ParamByName(f.FieldName).asString = RowDic.ItemByIndex(i)
                End Select
            End If
        Next
        Query.SQL.Clear()
        Query.SQL.Add(SQLBuilder.Update(ValueList))
        Query.ExecSQL()
        Query = Nothing
        MyBase.UpdateRecord(RowDic)
    End Sub

    ''' <summary>
    ''' Inserts the RowDic values, then reloads the stored row so the base class receives the values
    ''' as the table holds them, the new key included. Only the first primary key column is used,
    ''' and it is left out of the inserted column list.
    ''' </summary>
    Public Overrides Sub InsertRecord(ByVal RowDic As TSortedList)
        _State = EDataSetState.Inserting
        Dim SQLBuilder As New TSQLBuilder
        Dim i As Integer
        Dim f As TField
        Dim ValueList As New TSortedStringList
        Dim PrimaryKeyName As String = DataTable.PrimaryKey(0).ColumnName
        Dim Query As New TOldQuery(DataBase)
        SQLBuilder.Tables.Add(TableName)
        SQLBuilder.Where.Add(PrimaryKeyName & "=:PRIMARY_KEY_" & PrimaryKeyName)
        ' At EOF there is no current row, so no key parameter is bound.
        If Not EOF Then Query.ParamByName("PRIMARY_KEY_" & PrimaryKeyName).asInteger = FieldByName(PrimaryKeyName).Value
        For i = 0 To RowDic.Count - 1
            f = (FieldByName(RowDic.KeyByIndex(i)))
            If PrimaryKeyName <> f.FieldName Then
                ValueList.Add(RowDic.KeyByIndex(i), ":" & f.FieldName)
                Select Case f.VarType.Name.ToLower
                    Case "int32"
                        Query.ParamByName(f.FieldName).asInteger = RowDic.ItemByIndex(i)
                    Case "string"
                        Query.ParamByName(f.FieldName).asString = RowDic.ItemByIndex(i)
                End Select
            End If
        Next
        Query.SQL.Clear()
        Query.SQL.Add(SQLBuilder.Insert(ValueList))
        Query.ExecSQL()
        ' Clears the INSERT parameters so they are not carried into the following SELECTs.
        Query.ClearParams()
        Query.SQL.Clear()
        ' The new key is taken as the highest key in the table, which requires a numeric key that
        ' grows with each insert.
        Query.SQL.Add("SELECT MAX(" & PrimaryKeyName & ") as wert FROM " & TableName)
        Query.Open()
        Dim NewPrimaryKey As Integer = Query.Item("wert")
        Query.Close()
        Dim FieldnameList As New TStringList
        For i = 0 To FieldCount - 1
            FieldnameList.Add(Me.Fields(i).FieldName)
        Next
        SQLBuilder.Clear()
        SQLBuilder.Tables.Add(TableName)
        ' Reads back the new row with every field this dataset has, in its field order.
        SQLBuilder.Where.Add(PrimaryKeyName, NewPrimaryKey)
        Query.SQL.Clear()
        Query.SQL.Add(SQLBuilder.Select(FieldnameList.Text(", ")))
        Query.Open()
        ' RowDic is the caller's dictionary; it is cleared and refilled, so the caller sees the
        ' stored values after the call.
        RowDic.Clear()
        For i = 0 To Query.FieldCount - 1
            RowDic.Add(Query.Fields(i).FieldName, Query.Item(i))
        Next
        Query.Close()
        MyBase.InsertRecord(RowDic)
    End Sub

    ''' <summary>
    ''' Stays -1 while closed; holds the record count after Open and the ExecuteNonQuery result
    ''' after ExecSQL.
    ''' </summary>
    Private _RowsAffected As Integer = -1
    Public ReadOnly Property RowsAffected() As Integer
        Get
            Return _RowsAffected
        End Get
    End Property

    Private _SQL As New TStringList
    Public ReadOnly Property SQL() As TStringList
        Get
            Return _SQL
        End Get
    End Property

    Public Overloads Sub Open()
        Open(Nothing)
    End Sub

    ''' <summary>
    ''' Params, if given, are attached to the command; values set through ParamByName stay in the
    ''' parser's list.
    ''' </summary>
    Public Overloads Sub Open(ByVal Params As TDBParamList)
        If Active Then Close()
        _State = EDataSetState.Opening
        ParseSQL()
        ' Saved for Refresh.
        _OpenSQL = Me.ParsedSQL
        Dim Connection As IDbConnection = DataBase.CreateConection()
        DataBase.WriteLineToLogFile(Connection, "Open Query: " & Me.ParsedSQL)
        Command = New OleDbCommand(Me.ParsedSQL(), Connection)
        setCommandParameters(Command, Params)
        Dim dt As New DataTable
        Try
            DataAdapter = New OleDbDataAdapter(Command)
            If EnableSchema Then
                ' SchemaType.Source takes keys and column properties from the provider, without
                ' DataAdapter table mappings.
                DataAdapter.FillSchema(dt, SchemaType.Source)
            End If
            DataAdapter.Fill(dt)
        Catch ex As Exception
            DataBase.FreeConnection(Connection)
            Throw ex
        End Try
        ' Carries the name set before Open onto the loaded table.
        dt.TableName = Me.TableName
        Me.Assign(dt)
        _RowsAffected = RecordCount
        _State = EDataSetState.Browse
        DataBase.WriteLineToLogFile(Connection, RowsAffected & " Datensätze erhalten")
        DataBase.FreeConnection(Connection)
        ' Command and adapter are disposed once the rows are in the DataTable; the fields keep
        ' referring to them until Close sets them to Nothing.
        If Not Command Is Nothing Then
            Command.Dispose()
        End If
        If Not DataAdapter Is Nothing Then
            DataAdapter.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Resets the state and row count and drops the command and adapter references; the rows
    ''' assigned by Open are not cleared here.
    ''' </summary>
    Public Overloads Sub Close()
        DataAdapter = Nothing
        Command = Nothing
        _RowsAffected = -1
        _State = EDataSetState.Inactiv
    End Sub

    Public Overloads Sub ExecSQL()
        ExecSQL(Nothing)
    End Sub

    Public Overloads Sub ExecSQL(ByVal Params As TDBParamList)
        If Active Then
            Throw New Exception("TOldQuery.ExecSQL: Bei geöffneter Query kann keine ExecSQL ausgeführt werden")
        Else
            Dim Connection As IDbConnection = DataBase.CreateConection
            ' Parses SQL here without storing ParsedSQL, so ParsedSQL and Refresh keep referring
            ' to the last Open.
            Command = New OleDbCommand(SQLParser.Parse(SQL.Text), Connection)
            setCommandParameters(Command, Params)
            DataBase.WriteLineToLogFile(Connection, "ExecSQL: " & Command.CommandText)
            Try
                _RowsAffected = Command.ExecuteNonQuery()
            Catch ex As Exception
                DataBase.FreeConnection(Connection)
                Throw ex
            End Try
            DataBase.WriteLineToLogFile(Connection, "RowsAffected: " & _RowsAffected)
            DataBase.FreeConnection(Connection)
            If Not Command Is Nothing Then
                Command.Dispose()
            End If
            If Not DataAdapter Is Nothing Then
                DataAdapter.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Nothing Params adds no parameters. Only items marked IsParam are added, named @ plus their
    ''' key, with the OleDb type mapped from their SQL type. OleDb binds parameters by position
    ''' rather than name, so their order in Params must match the placeholders in the parsed
    ''' statement.
    ''' </summary>
    Private Sub setCommandParameters(ByVal Commmand As OleDbCommand, ByVal Params As TDBParamList)
        If Params Is Nothing Then

        Else
            Dim i As Integer
            For i = 0 To Params.Count - 1
                Dim item As TDBParamListItem = Params.ItemByIndex(i)
                If item.IsParam Then
                    Command.Parameters.Add("@" & item.Key, CVert.SQLVarTypeToOleDBType(item.VarType)).Value = item.Value
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a new wrapper over the parser's list; the name argument is converted to
    ''' String implicitly.
    ''' </summary>
    Public ReadOnly Property ParamByName(ByVal param As Object) As TOldQuery_ParamByName
        Get
            Return New TOldQuery_ParamByName(param, Me.SQLParser.ParamList)
        End Get
    End Property

    Public Sub New(ByVal Database As TDataBase)
        Me.DataBase = Database
    End Sub

    ''' <summary>
    ''' Adds the statement as the first line of SQL; Open and ExecSQL parse the text of the whole
    ''' list.
    ''' </summary>
    Public Sub New(ByVal Database As TDataBase, ByVal SQLStatement As String)
        Me.DataBase = Database
        Me.SQL.Add(SQLStatement)
    End Sub

End Class

End Namespace
