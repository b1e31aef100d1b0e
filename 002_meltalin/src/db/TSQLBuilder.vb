Namespace db
Partial Public Class TSQLBuilder

#Region "Select"
    ''' <summary>
    ''' Column list for the parameterless Select and SelectLimit: when it is empty "*" is used,
    ''' otherwise the entries are joined with ", ".
    ''' </summary>
    Public ReadOnly Property SelectExpressions As New TStringList

    Public Function [Select]() As String
        If Me._SelectExpressions.IsEmpty Then
            Return ReplaceParams([Select]("*"))
        Else
            Return ReplaceParams([Select](Me._SelectExpressions.Text(", ")))
        End If
    End Function

    Public Function [Select](ByVal SelectString As String) As String
        ' Clause order is fixed as tables, join, where, order by; for example Tables {"Customer"},
        ' Where {"Id = 5"} and OrderBy {"Name"} give "SELECT * FROM [Customer] WHERE Id = 5 ORDER
        ' BY Name".
        Return ReplaceParams("SELECT " & SelectString & " FROM " & getTables() & getJoin() & getWhere() & getOrderBy())
    End Function

    Public Function SelectLimit(ByVal Start As Integer, ByVal Limit As Integer, ByVal PrimaryKey As String) As String
        If Me._SelectExpressions.IsEmpty Then
            Return ReplaceParams(SelectLimit("*", Start, Limit, PrimaryKey))
        Else
            Return ReplaceParams(SelectLimit(Me._SelectExpressions.Text(", "), Start, Limit, PrimaryKey))
        End If
    End Function

    ''' <summary>
    ''' Paging with TOP and NOT IN: the inner query picks the first Start keys under the same filter
    ''' and order, and the outer one takes the next Limit rows whose key is not among them, so Start
    ''' 20 with Limit 10 gives rows 21 to 30; negative values are raised to 0.
    ''' </summary>
    Public Function SelectLimit(ByVal SelectString As String, ByVal Start As Integer, ByVal Limit As Integer, ByVal PrimaryKey As String) As String
        Start = Max(Start, 0)
        Limit = Max(Limit, 0)
        ' The filter is taken without the WHERE keyword and added after the NOT IN test as AND
        ' (...), with parentheses so that an OR inside the filter cannot widen the outer
        ' condition.
        Dim Where As String = getWhere(False)
        If Where <> "" Then Where = " AND (" & Where & ")"
        Return ReplaceParams( _
            "SELECT TOP " & Limit & " " & SelectString & " " & _
            "FROM " & getTables() & getJoin() & " " & _
            "WHERE " & PrimaryKey & " NOT IN (" & _
            "SELECT TOP " & Start & " " & PrimaryKey & " " & _
            "FROM " & getTables() & getJoin() & " " & getWhere() & " " & getOrderBy() & _
            ")" & " " & Where & " " & getOrderBy() _
        )
    End Function

    Public Function SelectCount() As String
        Return ReplaceParams("SELECT COUNT(*) FROM " & getTables() & getJoin() & getWhere())
    End Function

    Public Function SelectCount(ByVal Column As String) As String
        Return ReplaceParams("SELECT COUNT(" & Column & ") FROM " & getTables() & getJoin() & getWhere())
    End Function


#End Region

#Region "Update"
    Public Function Update(ByVal Params As TDBParamList) As String
        Return Update(Params.ConvertToSortedStringList(True))
    End Function

    Public Function Update(ByVal dic As TSortedStringList) As String
        ' Throws when no table is set; parameter placeholders are replaced only in the WHERE part,
        ' not in the SET list.
        If Tables.IsEmpty Then Throw New Exception("Keine Tabelle eingetragen")
        Return "UPDATE " & getTables() & " SET " & dic.ToString(", ", "=") & ReplaceParams(getWhere())
    End Function

    Public Function Update(ByVal Entries As TStringList) As String
        If Tables.IsEmpty Then Throw New Exception("Keine Tabelle eingetragen")
        Return "UPDATE " & getTables() & " SET " & Entries.ToString(", ") & ReplaceParams(getWhere())
    End Function

#End Region

#Region "Insert"
    Public Function Insert(ByVal dic As TSortedStringList) As String
        ' Column names come from dic.Keys and values from dic.Values, each joined with ", ";
        ' values are put in exactly as written, so they must already be valid SQL literals.
        Dim Fields As New TStringList : Fields.Clear()
        Fields.AddRange(dic.Keys)
        Dim FieldsString As String = Fields.Text(", ")
        Fields.Clear() : Fields.AddRange(dic.Values)
        Dim ValuesString As String = Fields.Text(", ")
        ' These checks run after the strings are built; exactly one table is allowed.
        If Tables.Count > 1 Then Throw New Exception("In einer INSERT-Anweisung darf nur eine Tabelle angegeben sein")
        If Tables.IsEmpty Then Throw New Exception("Keine Tabelle eingetragen")
        Return "INSERT INTO " & getTables() & " (" & FieldsString & ") VALUES (" & ValuesString & ")"
    End Function

    Public Function Insert(ByVal Params As TDBParamList) As String
        Return Insert(Params.ConvertToSortedStringList(True))
    End Function
#End Region


#Region "Delete"
    Public Function Delete() As String
        ' With an empty Where list there is no WHERE clause, so the statement targets every row of
        ' the table.
        Return "DELETE FROM " & getTables() & ReplaceParams(getWhere())
    End Function

#End Region

    ''' <summary>
    ''' Resets only tables, conditions and ordering; SelectExpressions, JoinString,
    ''' WhereVerknüpfungsString and Parameters keep their values, so a reused builder carries them
    ''' into the next statement.
    ''' </summary>
    Public Sub Clear()
        OrderBy.Clear()
        Tables.Clear()
        Where.Clear()
    End Sub

#Region "Where"
    Public Function getWhere(Optional ByVal IncludeWhereKeyWord As Boolean = True) As String

        Dim i As Integer
        ' Walks backwards so that RemoveAt does not shift entries not yet checked; each call
        ' removes blank or whitespace-only conditions from Where for good.
        For i = Where.Count - 1 To 0 Step -1
            If Trim(Where(i)) = "" Then Where.RemoveAt(i)
        Next

        If Not Where.IsEmpty Then
            If IncludeWhereKeyWord Then
                ' One connector joins all conditions, e.g. {"A=1", "B=2"} with "AND" gives " WHERE
                ' A=1 AND B=2", so mixing AND and OR needs parentheses inside a single entry.
                Return " WHERE " & Where.Text(" " & Me.WhereVerknüpfungsString & " ")
            Else
                Return " " & Where.Text(" " & Me.WhereVerknüpfungsString & " ")
            End If
        Else
            Return ""
        End If
    End Function

    Public WhereVerknüpfungsString As String = "AND"

    Public ReadOnly Property Where() As _TWhereList
        Get
            Return _Where
        End Get
    End Property
    Private _Where As New _TWhereList
    Partial Public Class _TWhereList
        Inherits TStringList
    End Class

#End Region

#Region "Tables"
    Public ReadOnly Property Tables As New TStringList

    Public Function getTables() As String
        ' Brackets are added on a copy, so Tables keeps the raw names; a name starting with "[" is
        ' left as it is, and one such as dbo.Orders becomes the single identifier [dbo.Orders].
        Dim TempLst As New TStringList(Tables)
        For i As Integer = 0 To TempLst.Count - 1
            TempLst(i) = PrepareName(TempLst(i))
        Next
        Return TempLst.Text(", ")
    End Function

    Private Function PrepareName(ByVal Name As String) As String
        Return If(Name.StartsWith("["), Name, "[" & Name & "]")
    End Function
#End Region

#Region "Join"
    Public JoinString As String = ""

    Private Function getJoin() As String
        ' Adds a leading space only when set; the text must already hold the JOIN keyword and its
        ' condition.
        Return If(JoinString = "", "", " " & JoinString)
    End Function
#End Region


#Region "Select Expressions"

#End Region

#Region "Order By"
    Public ReadOnly Property OrderBy() As _TOrderByList
        Get
            Return _OrderBy
        End Get
    End Property
    Private _OrderBy As New _TOrderByList
    Partial Public Class _TOrderByList
        Inherits TStringList
    End Class

    Public Function getOrderBy() As String
        ' Narrower than getWhere: only an entry equal to "" is passed to Remove, and
        ' whitespace-only entries stay.
        OrderBy.Remove("")
        Return If(Not OrderBy.IsEmpty, " ORDER BY " & OrderBy.Text(", "), "")
    End Function
#End Region

    Sub New(ByVal TableName As String)
        Me.Tables.Add(TableName)
    End Sub

    Sub New()

    End Sub

#Region "Params"

    Public Parameters As System.Collections.IDictionary = New Hashtable

    ''' <summary>
    ''' Each key K is replaced wherever "{K}" appears, e.g. Parameters("id") = "5" turns "Id = {id}"
    ''' into "Id = 5"; values are inserted unquoted, and a Nothing dictionary leaves the text
    ''' unchanged.
    ''' </summary>
    Private Function ReplaceParams(ByVal Str As String) As String
        If Not Parameters Is Nothing Then
            Dim de As DictionaryEntry
            Dim myEnumerator As System.Collections.IDictionaryEnumerator = Parameters.GetEnumerator()
            While (myEnumerator.MoveNext())
                de = CType(myEnumerator.Current, DictionaryEntry)
                Str = Str.Replace("{" & de.Key & "}", de.Value)
            End While
        End If
        Return Str
    End Function

#End Region

End Class

End Namespace
