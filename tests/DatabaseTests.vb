Imports System.Data
Imports meltalin
Imports meltalin.db

Public Class DatabaseTests
    <Fact>
    Public Sub SqlBuilderParserAndLiteralsGiveTSql()
        Dim b As New TSQLBuilder("Kunden")
        b.Where.Add("Name", "O'Neil", ESQLVarType.vtString)
        b.Where.Add("Alter", "30")
        b.OrderBy.Add("Name", EDBAscending.ASC)
        b.OrderBy.Add("ID", EDBAscending.DESC)
        Dim w As String = " WHERE Name=N'O''Neil' AND Alter=30"
        Assert.Equal("SELECT ID, Name FROM [Kunden]" & w & " ORDER BY Name ASC, ID DESC", b.Select("ID, Name"))
        Assert.Equal("DELETE FROM [Kunden]" & w, b.Delete())
        Dim p As New TDBParamList
        p.Add("Name", "Ann", ESQLVarType.vtString)
        p.Add("Aktiv", True, ESQLVarType.vtBoolean)
        p.Add("Wert", 1.5, ESQLVarType.vtDouble)
        Assert.Equal("UPDATE [Kunden] SET Aktiv=1, Name=N'Ann', Wert=1.5" & w, b.Update(p))
        b.Where.Clear()
        Assert.Equal("INSERT INTO [Kunden] (Aktiv, Name, Wert) VALUES (1, N'Ann', 1.5)", b.Insert(p))
        ' the paging exclusion holds for both sides of an OR condition; placeholders are filled in a delete too
        b.Where.Add("A={a} OR B=2")
        b.Parameters("a") = 1
        Assert.EndsWith(" AND ( A=1 OR B=2)  ORDER BY Name ASC, ID DESC", b.SelectLimit(10, 5, "ID"))
        Assert.Equal("DELETE FROM [Kunden] WHERE A=1 OR B=2", b.Delete())

        ' :ID must not touch :IDX, nor ':ID' inside a string literal; a line break ends a name
        Dim sp As New TSqlParser
        sp("ID").asInteger = 5
        sp("IDX").asInteger = 7
        sp("Name").asString = "O'Neil"
        Assert.Equal("SELECT * FROM T WHERE ID=5" & vbCrLf & "OR (IDX=7 AND Name=N'O''Neil' AND Note=':ID')",
                     sp.Parse("SELECT * FROM T WHERE ID=:ID" & vbCrLf & "OR (IDX=:IDX AND Name=:Name AND Note=':ID')"))
        ' names ignore case; a ";" ends a name
        sp("Nr").asInteger = 9
        Assert.Equal("DELETE FROM T WHERE Nr=9 OR Nr=9;", sp.Parse("DELETE FROM T WHERE Nr=:nr OR Nr=:Nr;"))

        Assert.Equal("Name LIKE N'M%er[_]_[%]'", DBGlobal.GetLikeExpression("Name", "M*er_?%"))
        Assert.Equal("1", CVert.ToDBValue(True, DBGlobal.DataTypeToSQLVarType(GetType(Boolean))))
        Assert.Equal("0.75", CVert.ToDBValue(0.75D, DBGlobal.DataTypeToSQLVarType(GetType(Decimal))))
        Assert.Equal("3000000000", CVert.ToDBValue(3000000000L, DBGlobal.DataTypeToSQLVarType(GetType(Long))))
        Assert.Equal("NULL", CVert.ToDBValue(Nothing, ESQLVarType.vtInteger))
        Assert.Equal("?", CVert.ToDBValue(DBNull.Value, ESQLVarType.vtBinary))
    End Sub

    <Fact>
    Public Sub DataTableFindsRowsByKeyThroughHashIndex()
        Dim t As New TDataTable(Nothing, "Kunden")
        t.Columns.Add("ID", GetType(Integer))
        t.Columns.Add("Name", GetType(String))
        t.PrimaryKey = New DataColumn() {t.Columns("ID")}
        Dim r As DataRow = t.NewRow()
        r("ID") = 1 : r("Name") = "Ann"
        t.AddRow(r)
        t.LoadDataRow(New Object() {2, "Bob"}, True)
        Assert.Same(r, t.Find(1))
        Assert.Equal("Bob", t.Find(2)("Name"))
        Assert.True(t.Exists(2))
        Assert.False(t.Exists(3))
        Dim id As Integer = CType(r, DataRowWrapper).RowID
        Assert.Same(r, t.GetRow(id))

        CType(r, IDataRow).Delete()
        Assert.False(t.Exists(1))
        Assert.Null(t.GetRow(id))

        ' the primary key stays out of the parameters whatever the key case
        Dim kp As New TDBParamList With {.KeyCase = TDBParamList.EKeyCase.ToLower}
        kp.FillFromDataRow(t.Find(2))
        Assert.False(kp.Contains("id"))
        ' a deleted row brought back by RejectChanges is found again
        t.LoadDataRow(New Object() {3, "Cy"}, True)
        t.Find(3).Delete()
        t.RejectChanges()
        Assert.Equal("Cy", t.Find(3)("Name"))
        ' sum and max skip deleted rows
        t.Find(3).Delete()
        Assert.Equal(2, t.SelectSum("ID"))
        Assert.Equal(2, t.SelectMax("ID"))

        ' Find by key array takes the writer lock: another thread waits until it is released
        t.AcquireWriterLock()
        Dim f = Threading.Tasks.Task.Run(Function() t.Find(New Object() {2}))
        Assert.False(f.Wait(300))
        t.ReleaseWriterLock()
        Assert.True(f.Wait(5000))
        Assert.Equal("Bob", f.Result("Name"))

        ' a detached row hands its temp record back (reflection on DataRow's private field)
        CType(t.NewRow(), IDataRow).Dispose()

        ' the config table over a TDataTable stores doubles with "." and reads them back
        Dim c As New TDataTable(Nothing, "Cfg")
        c.Columns.Add("K", GetType(String))
        c.Columns.Add("V", GetType(String))
        c.PrimaryKey = New DataColumn() {c.Columns("K")}
        Dim h As New TDBConfigHashTable(c)
        h.Add("Faktor", "0")
        h.asDouble("Faktor") = 1.5
        Assert.Equal("1.5", h("Faktor"))
        Assert.Equal(1.5, h.asDouble("Faktor"))

        ' a removed entry is gone from Count, Keys, CopyTo and the enumerator
        h.Add("Alt", "1")
        c.AcceptChanges()
        h.Remove("Alt")
        Assert.Equal(1, h.Count)
        Assert.Equal(New String() {"Faktor"}, h.Keys.Cast(Of String)())
        Assert.Equal(New Object() {"Faktor"}, h.Cast(Of DictionaryEntry).Select(Function(e) e.Key))
        Dim a(0) As DictionaryEntry
        h.CopyTo(a, 0)
        Assert.Equal("1.5", a(0).Value)
        ' looked up by column names, a key after the removed row is still found
        h.Add("Neu", "2")
        Assert.Equal("2", New TDBConfigHashTable(c, "K", "V").Item("Neu"))
    End Sub

    <Fact>
    Public Sub RecordsReadAndWriteByNameAndIndex()
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        Dim r As IDataRowRecord = TDataRowRecord.Create(dt)
        r("Name") = "Ann"
        r(0) = 5
        Assert.Equal(5, r("ID"))
        Assert.Equal("Ann", r(1))

        Dim d As New Hashtable From {{"b", 2}, {"a", 1}}
        r = TDataRowRecordDynamic.Create(d)
        r("b") = 3
        Assert.Equal(1, r(0))
        Assert.Equal(3, r(1))
        Assert.Null(r("c"))

        Dim l As New TDataNodeList
        l.Add("Name", "Ann")
        r = New TDataRowRecordDataNode(l)
        r(0) = "Bob"
        r("Ort") = "Bonn"
        Assert.Equal("Bob", r("Name"))
        Assert.Equal("Bonn", r(1))
        Assert.Equal(1, r.GetColumnIndex("Ort"))
        Assert.Null(r("Land"))
    End Sub

    ' writes the record it stands on as TOldQuery.UpdateRecord does after its UPDATE
    Private Class TUpdatingDataSet
        Inherits Backward.TDataSet
        Public Sub Write(ByVal RowDic As TSortedList)
            _State = Backward.EDataSetState.Updating
            UpdateRecord(RowDic)
        End Sub
    End Class

    <Fact>
    Public Sub OldDataSetDeletesAndWritesTheRecordOfItsView()
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Rows.Add(3, "Cy") : dt.Rows.Add(1, "Ann") : dt.Rows.Add(2, "Bob")
        dt.AcceptChanges()
        Dim q As New Backward.TOldQuery(Nothing)
        q.Assign(dt)
        q.Sort = "ID"
        q.DeleteRecord()
        Assert.Equal(DataRowState.Deleted, dt.Rows(1).RowState)

        Dim d As New TUpdatingDataSet
        d.Assign(dt)
        d.Sort = "ID"
        d.Write(New TSortedList From {{"Name", "Bea"}})
        Assert.Equal("Bea", dt.Rows(2)("Name"))
    End Sub

    <Fact>
    Public Sub SqlClientToClosedPortFailsWithConnectionError()
        Dim log As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".log")
        Dim db As New TDataBase("Data Source=127.0.0.1,1;Initial Catalog=x;User ID=u;Password=p;Connect Timeout=2", EDataBaseProvider.SqlClient)
        db.LogFile = New TLogFile(log)
        Assert.Throws(Of SqlClient.SqlException)(Function() db.ExecSQL("SELECT 1"))
        Assert.Throws(Of SqlClient.SqlException)(Function() DBGlobal.LoadDataTable(db, "SELECT * FROM Kunden", "Kunden"))
        Assert.Throws(Of SqlClient.SqlException)(Sub() Call New Backward.TOldQuery(db, "SELECT * FROM Kunden").Open())
        ' a query whose Open failed can still be closed, as callers do in Finally
        Dim q As New TQuery(db)
        Assert.Throws(Of SqlClient.SqlException)(Function() q.Open("SELECT 1"))
        q.Close()

        ' the updater builds the statements of all changed rows before it connects; none may fail
        Dim t As New TDataTable(db, "Kunden")
        t.Columns.Add("ID", GetType(Integer))
        t.Columns.Add("Name", GetType(String))
        t.PrimaryKey = New DataColumn() {t.Columns("ID")}
        t.LoadDataRow(New Object() {1, DBNull.Value}, True)
        CType(t.Find(1), IDataRow)("Name") = "Ann"
        t.LoadDataRow(New Object() {2, "Bob"}, False)
        t.LoadDataRow(New Object() {3, DBNull.Value}, False)
        Assert.Throws(Of SqlClient.SqlException)(Function() t.Update())
        ' the web-only Update takes an array of row collections and writes each row in them
        CType(t.Find(2), IDataRow)("Name") = "Bo"
        Assert.Throws(Of SqlClient.SqlException)(Sub() t.Updater.Update(New ICollection() {New DataRow() {t.Find(2)}}))
        ' an insert into an empty query result goes to the database
        Dim e As New DataTable
        e.Columns.Add("ID", GetType(Integer)) : e.Columns.Add("Name", GetType(String))
        e.PrimaryKey = New DataColumn() {e.Columns("ID")}
        Dim oq As New Backward.TOldQuery(db)
        oq.Assign(e)
        Assert.Throws(Of SqlClient.SqlException)(Sub() oq.InsertRecord(New TSortedList From {{"Name", "Ann"}}))
        db.LogFile.Close()
        Assert.Equal("", IO.File.ReadAllText(log))
        Assert.Equal(DataRowState.Unchanged, t.Find(1).RowState)
        IO.File.Delete(log)
    End Sub
End Class
