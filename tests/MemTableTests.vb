Imports System.Data
Imports meltalin
Imports meltalin.DataExpression

''' <summary>
''' Each test builds its own table from People, so one test's edits never reach another.
''' </summary>
Public Class MemTableTests
    ' id (key), name, age, city; Clive's city is null.
    Private Shared Function People() As TMemTable
        ' The primary key on id lets the tests look rows up with Rows.Find and makes a second row
        ' with an existing id fail.
        Dim t As New TMemTable("people")
        t.Columns.Add(New TMemColumn("id", GetType(Integer)))
        t.Columns.Add(New TMemColumn("name", GetType(String)))
        t.Columns.Add(New TMemColumn("age", GetType(Integer)))
        t.Columns.Add(New TMemColumn("city", GetType(String)))
        t.PrimaryKey = New TMemColumn() {t.Columns("id")}
        t.Rows.Add(1, "Anna", 20, "Bonn")
        t.Rows.Add(2, "Albert", 15, "Köln")
        t.Rows.Add(3, "Bob", 40, "Bonn")
        t.Rows.Add(4, "Andreas", 30, "Ulm")
        t.Rows.Add(5, "Clive", 18, DBNull.Value)
        ' Accepting the changes marks all five rows Unchanged, so RowState and GetChanges later
        ' report only what a test itself edits.
        t.AcceptChanges()
        Return t
    End Function

    Private Shared Function Ids(rows As TMemRow()) As Integer()
        ' Keeps the order of the rows it gets, so the assertions on Select also check its sort
        ' order.
        Return rows.Select(Function(r) CInt(r("id"))).ToArray()
    End Function

    <Fact>
    Public Sub RowsAreAddedFoundChangedAndRemovedWithEvents()
        Dim t = People()
        Dim log As New List(Of String)
        ' Only the change at id 3 is logged as Change3 in the expected list, so the cancelled edit
        ' of the same row adds no entry.
        AddHandler t.RowChanged, Sub(s, e) log.Add(e.Action.ToString & CStr(e.Row("id")))
        AddHandler t.RowDeleted, Sub(s, e) log.Add("Deleted" & CStr(e.Row("id", DataRowVersion.Original)))

        t.Rows.Add(6, "Eve", 25, "Bonn")
        Assert.Equal("Eve", t.Rows.Find(6)("name"))
        ' Id 6 already exists after the line above, so the primary key rejects this row.
        Assert.Throws(Of ConstraintException)(Sub() t.Rows.Add(6, "Eve2", 26, "Ulm"))

        t.Rows.Find(3)("age") = 41
        Assert.Equal(41, t.Rows.Find(3)("age"))
        ' Row 3 was Unchanged after AcceptChanges, so a single assignment is enough to make it
        ' Modified.
        Assert.Equal(DataRowState.Modified, t.Rows.Find(3).RowState)
        ' a cancelled edit leaves the earlier change to be saved
        Dim r = t.Rows.Find(3)
        r.BeginEdit() : r("age") = 50 : r.CancelEdit()
        Assert.Equal(DataRowState.Modified, r.RowState)

        t.Rows.Remove(t.Rows.Find(2))
        Assert.Null(t.Rows.Find(2))
        ' Five rows, plus Eve, minus Albert, gives five again.
        Assert.Equal(5, t.Rows.Count)
        Assert.Equal(New String() {"Add6", "Change3", "Deleted2"}, log.ToArray())
    End Sub

    <Fact>
    Public Sub CellsTakeNothingAndAFailedConversionLeavesNoEditOpen()
        Dim t = People()
        Dim r = t.Rows.Find(1)
        ' Assigning Nothing stores DBNull.Value, which is what the next line compares with.
        r("city") = Nothing
        Assert.Equal(DBNull.Value, r("city"))
        r = t.Rows.Find(2)
        ' "many" cannot become an Integer; the next assignment still succeeds, which shows that
        ' the failed one left no edit open on the row.
        Assert.ThrowsAny(Of Exception)(Sub() r("age") = "many")
        r("age") = 3
        Assert.Equal(3, r("age", DataRowVersion.Current))
        ' the null check runs over the row's columns, outside an edit too
        Dim check = GetType(TMemRow).GetMethod("CheckNullConstraints", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        t.Columns("name").AllowDBNull = False
        ' The null is taken when it is assigned; only the explicit check rejects it.
        r("name") = DBNull.Value
        Assert.IsType(Of NoNullAllowedException)(Assert.Throws(Of Reflection.TargetInvocationException)(Function() check.Invoke(r, Nothing)).InnerException)
        r("name") = "Al"
        check.Invoke(r, Nothing)
        t.Columns("city").ReadOnly = True
        ' With city read-only, replacing the whole row through ItemArray must fail with
        ' ReadOnlyException.
        Assert.Throws(Of ReadOnlyException)(Sub() t.Rows.Find(4).ItemArray = New Object() {4, "Andreas", 30})

        Dim c = t.Clone()
        Dim imported = c.ImportRow(t.Rows.Find(3), True)
        ' ImportRow returns the very row instance that the clone's Find(3) then gives.
        Assert.Same(c.Rows.Find(3), imported)
    End Sub

    <Fact>
    Public Sub RowsAreCopiedAndImported()
        Dim t = People()
        ' a detached row, as LoadRow builds one, is imported with its values
        Dim n = t.NewRow()
        ' The row from NewRow is not in any table yet and gets its values only through ItemArray.
        n.ItemArray = New Object() {6, "Eve", 25, "Ulm"}
        Dim c = t.Clone()
        Assert.Equal("Eve", c.ImportRow(n, True)("name"))
        ' a row's values go over to a table of the same columns
        c.Rows.Add(t.Rows.Find(1).ItemArray)
        Assert.Equal("Anna", c.Rows.Find(1)("name"))
        ' copies take the values of a read-only column as well
        t.Columns("id").ReadOnly = True
        t.Rows.Find(3)("age") = 41
        Assert.Equal(41, t.Copy().Rows.Find(3)("age"))
        Assert.Equal(41, t.GetChanges().Rows.Find(3)("age"))
        ' rows go into a table without a primary key, accepted
        Dim k = t.Clone()
        ' An empty key array leaves the clone without a primary key.
        k.PrimaryKey = New TMemColumn() {}
        k.ImportRows(t, True)
        Assert.Equal(5, k.Select().Length)
        ' Rows(2) is the third row, id 3, so the imported rows keep their order and the edited
        ' age; passing True leaves them Unchanged.
        Assert.Equal(41, k.Rows(2)("age"))
        Assert.Equal(DataRowState.Unchanged, k.Rows(2).RowState)

        Dim d As New DataTable
        d.Columns.Add("id", GetType(Integer))
        d.Columns.Add("name", GetType(String))
        d.Rows.Add(7, "Fay")
        Dim reader = d.CreateDataReader()
        reader.Read()
        ' The reader has only id and name, two of the table's four columns, and NewRow takes name
        ' from the reader's current record.
        Assert.Equal("Fay", t.NewRow(reader)("name"))
    End Sub

    <Fact>
    Public Sub SelectFiltersAndSorts()
        Dim t = People()
        ' Of the names beginning with A, Albert is 15, which leaves Anna (20) and Andreas (30); by
        ' age descending that is 4, then 1.
        Assert.Equal(New Integer() {4, 1}, Ids(t.Select("age >= 18 AND name LIKE 'A%'", "age DESC")))
        ' Ages 18 and up are Anna, Bob, Andreas and Clive; sorted by name they are Andreas 4, Anna
        ' 1, Bob 3, Clive 5.
        Assert.Equal(New Integer() {4, 1, 3, 5}, Ids(t.Select("age >= 18", "name")))
        ' The null city of Clive sorts first, then Bonn (ids 1, 3), Köln (2), Ulm (4); id breaks
        ' the Bonn tie.
        Assert.Equal(New Integer() {5, 1, 3, 2, 4}, Ids(t.Select("", "city, id")))
        ' With no sort given, the rows keep table order.
        Assert.Equal(New Integer() {1, 2}, Ids(t.Select("id < 3", Nothing)))
        ' sum and max pass over a null cell
        t.Rows.Find(3)("age") = DBNull.Value
        ' The remaining ages are 20, 15, 30 and 18, so the max is 30 and the sum is 83.
        Assert.Equal(30, t.SelectMax("age"))
        Assert.Equal(83, t.SelectSum("age"))

        ' An unclosed parenthesis, an unclosed quote and a missing right operand are each
        ' rejected, and Select rejects them as well.
        Assert.Throws(Of SyntaxErrorException)(Function() TExpressionElement.ValidateExpression("(age >= 18"))
        Assert.Throws(Of SyntaxErrorException)(Function() TExpressionElement.ValidateExpression("name = 'A"))
        Assert.Throws(Of SyntaxErrorException)(Function() t.Select("age >= "))
    End Sub

    <Fact>
    Public Sub ExpressionsGiveTheirValues()
        Dim t = People()
        Assert.Equal(New Integer() {1}, Ids(t.Select("age * 2 - 10 = 30")))
        ' 20 * 1.5 = 30, so a fractional factor still compares equal to the integer literal.
        Assert.Equal(New Integer() {1}, Ids(t.Select("age * 1.5 = 30")))
        ' Ages divisible by 15 are 15 (id 2) and 30 (id 4); only id 2 is also in the list.
        Assert.Equal(New Integer() {2}, Ids(t.Select("age % 15 = 0 AND id IN (2, 5,1)")))
        Assert.Equal(New Integer() {1, 2, 4, 5}, Ids(t.Select("Iif(age < 35,'young','old') = 'young'")))
        Assert.Equal(New Integer() {5}, Ids(t.Select("IsNull(city, 'none') = 'none'")))
        ' Substring counts from 1: for Andreas, characters 2 to 3 are "nd", and only Anna begins
        ' with "Ann".
        Assert.Equal(New Integer() {1, 4}, Ids(t.Select("Substring(name, 2, 2) = 'nd' OR Substring(name,1,3)='Ann'")))
        ' the average age is 24.6
        Assert.Equal(New Integer() {3, 4}, Ids(t.Select("age > Avg(age)")))
        ' 123 / 5 = 24.6, and minus 5 that is 19.6; only the ages 15 (id 2) and 18 (id 5) are
        ' below it.
        Assert.Equal(New Integer() {2, 5}, Ids(t.Select("age < Sum(age) / Count(id) - 5")))
        ' a comma inside a nested call belongs to that call
        Assert.Equal(New Integer() {1, 2, 4, 5}, Ids(t.Select("Len(Substring(name, 1, 4)) = 4")))
        ' a null age is left out of the average: (20 + 15 + 40 + 30) / 4 = 26.25
        t.Rows.Find(5)("age") = DBNull.Value
        ' An aggregate has the same value on every row, so all rows or none match; here 26.25 > 26
        ' selects all five.
        Assert.Equal(5, t.Select("Avg(age) > 26").Length)
    End Sub

    <Fact>
    Public Sub StdevUsesTheAverage()
        Dim t As New TMemTable
        t.Columns.Add(New TMemColumn("v", GetType(Integer)))
        t.Rows.Add(2) : t.Rows.Add(4) : t.Rows.Add(6)
        ' standard deviation and variance of 2, 4, 6 are 2 and 4
        Assert.Equal(3, t.Select("Stdev(v) = 2 AND Var(v) = 4").Length)
        ' a null value is left out of the divisor as well
        t.Rows.Add(DBNull.Value)
        ' If the null counted, the divisor would become 3 and the variance would no longer be 4;
        ' the null row itself matches too, since the aggregates are table-wide.
        Assert.Equal(4, t.Select("Stdev(v) = 2 AND Var(v) = 4").Length)
    End Sub

    <Fact>
    Public Sub FailedUpdateKeepsTheChangeForTheNextTry()
        ' No server answers this connection string, so Update fails with a SqlException within the
        ' two-second timeout.
        Dim server As New meltalin.db.TDataBase("Data Source=127.0.0.1,1;Initial Catalog=x;User ID=u;Password=p;Connect Timeout=2", meltalin.db.EDataBaseProvider.SqlClient)
        Dim t As New TMemTable(server, "people")
        t.Columns.Add(New TMemColumn("id", GetType(Integer)))
        t.Columns.Add(New TMemColumn("name", GetType(String)))
        t.PrimaryKey = New TMemColumn() {t.Columns("id")}
        t.Rows.Add(1, "Anna")
        t.AcceptChanges()
        t.Rows.Find(1)("name") = "Ann"
        Assert.Throws(Of SqlClient.SqlException)(Function() t.Update())
        ' The row stays Modified after the failure, so a later Update sends the change again.
        Assert.Equal(DataRowState.Modified, t.Rows.Find(1).RowState)
    End Sub

    <Fact>
    Public Sub OperatorsBindByPrecedenceAndQuotesHideThem()
        Dim t = People()
        ' Multiplication binds first: 20 + 6 = 26 matches only Anna.
        Assert.Equal(New Integer() {1}, Ids(t.Select("age + 2 * 3 = 26")))
        ' Subtraction groups from the left: (40 - 10) - 10 = 20 matches Bob; grouping from the
        ' right would give 40.
        Assert.Equal(New Integer() {3}, Ids(t.Select("age - 10 - 10 = 20")))
        ' AND binds tighter than OR, so this reads id = 3 OR (id = 1 AND age = 20).
        Assert.Equal(New Integer() {1, 3}, Ids(t.Select("id = 3 OR id = 1 AND age = 20")))
        Assert.Equal(New Integer() {4}, Ids(t.Select("(id = 3 OR id = 4) AND age = 30")))
        t.Rows.Find(3)("city") = "a = b AND (c OR d"
        ' Operators and the open parenthesis inside the quoted literal are plain text for the
        ' comparison.
        Assert.Equal(New Integer() {3}, Ids(t.Select("city = 'a = b AND (c OR d'")))
        t.Rows.Find(2)("name") = "O'Brien"
        ' A doubled quote inside a literal stands for one quote character.
        Assert.Equal(New Integer() {2}, Ids(t.Select("name = 'O''Brien'")))
    End Sub

    <Fact>
    Public Sub ConfigHashTableReadsAndWritesThroughItsTable()
        Dim t As New TMemTable("config")
        t.Columns.Add(New TMemColumn("key", GetType(String)))
        t.Columns.Add(New TMemColumn("value", GetType(String)))
        t.PrimaryKey = New TMemColumn() {t.Columns("key")}
        ' The hash table reads and writes its entries as rows of t, keyed by the key column.
        Dim c As New TMemConfigHashTable(t)
        c.Add("port", "8080")
        ' Setting the Boolean view replaces the text "8080" stored for port.
        c.asBoolean("port") = True
        c.Add("name", "x")
        c("name") = "y"
        Assert.Equal("y", t.Rows.Find("name")("value"))
        Assert.True(c.asBoolean("port"))
        Assert.Equal(2, c.Count)
        Assert.False(c.Contains("nope"))

        ' a removed entry is gone from Count, Keys, CopyTo and the enumerator
        t.AcceptChanges()
        ' After AcceptChanges the rows are Unchanged when port is removed.
        c.Remove("port")
        Assert.Equal(1, c.Count)
        Assert.Equal(New String() {"name"}, c.Keys.Cast(Of String)())
        Assert.Equal(New Object() {"name"}, c.Cast(Of DictionaryEntry).Select(Function(e) e.Key))
        Dim a(0) As DictionaryEntry
        c.CopyTo(a, 0)
        Assert.Equal("y", a(0).Value)

        Dim ci = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 1.5 as "1,5", so the round trip checks that writing and reading the number
        ' agree under that culture; Finally puts the caller's culture back.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            c.asDouble("name") = 1.5
            Assert.Equal(1.5, c.asDouble("name"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
    End Sub
End Class
