''' <summary>
''' Holds an in-memory table of TMemRow objects whose shape is a TMemColumnCollection, with a
''' DataTable-like surface, and can fill itself from a meltalin.db.TDataBase. Every public
''' constructor except the serialization one chains to the parameterless one, which creates the
''' column and row collections. Row and column change notifications enter through the Friend
''' Changing/Changed/Deleting/Deleted methods, which wrap their arguments and call the overridable
''' On... raisers. Queries go through Select, which filters by row state and an optional
''' TExpressionMainElement, then orders the result with the nested RowSorter built from
''' ParseTheSortString. Database loading runs Open → FillSchema → Fill → Load(IDataReader), and
''' BeginLoadData/EndLoadData bracket the row adds so the null-constraint scan happens once at the
''' end; Copy, Clone and GetChanges share CopyProperties for the schema.
''' </summary>
Public Class TMemTable
    Inherits System.ComponentModel.MarshalByValueComponent

#Region "Variables"
    ''' <summary>
    ''' Friend so other code in the assembly can attach an owning set; Locale and HasDataset read it
    ''' through the DataSet property.
    ''' </summary>
    Friend _dataSet As TMemTableSet
    Private _caseSensitive As Boolean
    Private _Columns As TMemColumnCollection
    Private _displayExpression As String
    Private _extendedProperties As PropertyCollection
    Private _hasErrors As Boolean
    Private _locale As System.Globalization.CultureInfo
    Private _minimumCapacity As Integer
    Private _nameSpace As String
    Private _prefix As String
    Private _primaryKey As TMemColumn()
    Private _rows As TMemRowCollection

    Private _site As System.ComponentModel.ISite

    Private _tableName As String
    Private _containsListCollection As Boolean

    ''' <summary>
    ''' Raised by BeginLoadData and Copy and lowered by EndLoadData and Copy; EndLoadData scans rows
    ''' for null-constraint violations only when it finds this flag raised.
    ''' </summary>
    Friend _duringDataLoad As Boolean
    Private _encodedTableName As String
    Private dataSetPrevEnforceConstraints As Boolean
    ''' <summary>
    ''' Stays True until the CaseSensitive setter first runs; CopyProperties writes it after
    ''' CaseSensitive so a copy keeps the source's value instead of the False the setter leaves
    ''' behind.
    ''' </summary>
    Private _virginCaseSensitive As Boolean = True
#End Region 'Variables

#Region "Events"
    Event ColumnChanged As TMemColumnChangeEventHandler
    Event ColumnChanging As TMemColumnChangeEventHandler
    Event RowChanged As TMemRowChangeEventHandler
    Event RowChanging As TMemRowChangeEventHandler
    Event RowDeleted As TMemRowChangeEventHandler
    Event RowDeleting As TMemRowChangeEventHandler
#End Region 'Events

#Region "Methoden_erweitert"
    Private Sync As New Threading.ReaderWriterLock
    Private SyncTimeout As Integer = 10000

    Private _DataBase As meltalin.db.TDataBase

    ''' <summary>
    ''' Assigned by Open only after the reader, command and connection have been released, so a
    ''' statement that threw is never recorded here.
    ''' </summary>
    Private _CurrentSelectStatement As String

    ''' <summary>
    ''' Set to True by a successful Open and back to False by Close.
    ''' </summary>
    Private _Active As Boolean = False

    ''' <summary>
    ''' Created on first access of the Updater property.
    ''' </summary>
    Private _Updater As TMemUpdater
#End Region 'Methoden_erweitert

#Region "Constructors"

    ''' <summary>
    ''' _primaryKey starts as an empty array rather than Nothing, so LoadDataRow and CopyProperties
    ''' can test PrimaryKey.Length without a null check; the collections receive Me so each knows
    ''' its owning table.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _dataSet = Nothing
        _Columns = New TMemColumnCollection(Me)
        _extendedProperties = New PropertyCollection()
        _tableName = ""
        _nameSpace = Nothing
        _caseSensitive = False
        _displayExpression = Nothing
        _primaryKey = New TMemColumn() {}
        _site = Nothing
        _rows = New TMemRowCollection(Me)
        _minimumCapacity = 50
    End Sub


    Public Sub New(ByVal tableName As String)
        Me.New()
        _tableName = tableName
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, _
                    ByVal context As Runtime.Serialization.StreamingContext)

    End Sub

    Public Sub New(ByVal tableName As String, ByVal tbNamespace As String)
        Me.New(tableName)
        _nameSpace = tbNamespace
    End Sub

    ''' <summary>
    ''' An empty TableName leaves the "" set by New(); the database given here is what Open and
    ''' Load(String) later query.
    ''' </summary>
    Public Sub New(DataBase As meltalin.db.TDataBase, Optional TableName As String = "")
        Me.New()
        Me._DataBase = DataBase
        If TableName <> "" Then Me.TableName = TableName
    End Sub
#End Region 'Constructors

#Region "Properties"

    Public Property CaseSensitive() As Boolean
        Get
            Return _caseSensitive
        End Get
        Set(ByVal value As Boolean)
            ' Any explicit assignment, even of the current value, marks the setting as no longer
            ' the default.
            _virginCaseSensitive = False
            _caseSensitive = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the default-marker to CopyProperties, which must restore it after the CaseSensitive
    ''' setter has cleared it.
    ''' </summary>
    Friend Property VirginCaseSensitive() As Boolean
        Get
            Return _virginCaseSensitive
        End Get
        Set(ByVal value As Boolean)
            _virginCaseSensitive = value
        End Set
    End Property

#End Region 'Properties

#Region "Methods"

    Friend Sub ChangedDataColumn(ByVal dr As TMemRow, ByVal dc As TMemColumn, ByVal pv As Object)
        Dim e As New TMemColumnChangeEventArgs(dr, dc, pv)
        OnColumnChanged(e)
    End Sub

    Friend Sub ChangingDataColumn(ByVal dr As TMemRow, ByVal dc As TMemColumn, ByVal pv As Object)
        Dim e As New TMemColumnChangeEventArgs(dr, dc, pv)
        OnColumnChanging(e)
    End Sub

    Friend Sub DeletedDataRow(ByVal dr As TMemRow, ByVal action As System.Data.DataRowAction)
        Dim e As New TMemRowChangeEventArgs(dr, action, Nothing)
        OnRowDeleted(e)
    End Sub

    Friend Sub DeletingDataRow(ByVal dr As TMemRow, ByVal action As System.Data.DataRowAction)
        Dim e As New TMemRowChangeEventArgs(dr, action, Nothing)
        OnRowDeleting(e)
    End Sub

    Friend Sub ChangedDataRow(ByVal dr As TMemRow, ByVal action As System.Data.DataRowAction, ByVal OldValues() As Object)
        Dim e As New TMemRowChangeEventArgs(dr, action, OldValues)
        OnRowChanged(e)
    End Sub

    Friend Sub ChangingDataRow(ByVal dr As TMemRow, ByVal action As System.Data.DataRowAction)
        Dim e As New TMemRowChangeEventArgs(dr, action, Nothing)
        OnRowChanging(e)
    End Sub

    Public ReadOnly Property Columns() As TMemColumnCollection
        Get
            Return _Columns
        End Get
    End Property

    Public Property DisplayExpression() As String
        Get
            ' Concatenating with "" turns a Nothing field into "", so this getter never returns
            ' Nothing; Namespace, Prefix and TableName use the same pattern.
            Return System.String.Concat("", _displayExpression)
        End Get
        Set(ByVal value As String)
            _displayExpression = value
        End Set
    End Property

    Public ReadOnly Property ExtendedProperties() As System.Data.PropertyCollection
        Get
            Return _extendedProperties
        End Get
    End Property

    Public ReadOnly Property HasErrors() As Boolean
        Get
            ' Linear scan that stops at the first row reporting errors; an empty table yields
            ' False.
            For i As Integer = 0 To _rows.Count - 1
                If _rows(i).HasErrors Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Public Property Locale() As System.Globalization.CultureInfo
        Get
            ' Resolution order is the table's own culture, then the owning set's Locale, then the
            ' thread's CurrentCulture; with no own culture and no set, a thread running de-DE gets
            ' de-DE.
            If Not (_locale Is Nothing) Then
                Return _locale
            End If
            If Not (DataSet Is Nothing) Then
                Return DataSet.Locale
            End If
            Return System.Globalization.CultureInfo.CurrentCulture
        End Get
        Set(ByVal value As Globalization.CultureInfo)
            ' Assigning Nothing over an existing culture stores Nothing, which makes the getter
            ' fall back to the set or current culture again.
            If _locale Is Nothing OrElse Not _locale.Equals(value) Then
                _locale = value
            End If
        End Set
    End Property

    Public Property MinimumCapacity() As Integer
        Get
            Return _minimumCapacity
        End Get
        Set(ByVal value As Integer)
            ' Only stored here and carried over by CopyProperties; nothing in this class sizes a
            ' collection from it.
            _minimumCapacity = value
        End Set
    End Property

    Public Property [Namespace]() As String
        Get
            Return String.Concat("", _nameSpace)
        End Get
        Set(ByVal value As String)
            _nameSpace = value
        End Set
    End Property

    Public Property Prefix() As String
        Get
            Return System.String.Concat("", _prefix)
        End Get
        Set(ByVal value As String)
            _prefix = value
        End Set
    End Property

    Public Property PrimaryKey() As TMemColumn()
        Get
            Return _primaryKey
        End Get
        Set(ByVal value As TMemColumn())
            ' The array is stored as given; LoadDataRow reads each column's Ordinal and
            ' GetKeyValues each ColumnName from it.
            _primaryKey = value
        End Set
    End Property

    Public ReadOnly Property Rows() As TMemRowCollection
        Get
            Return _rows
        End Get
    End Property

    Public Overrides Property Site() As System.ComponentModel.ISite
        Get
            Return _site
        End Get
        Set(ByVal value As System.ComponentModel.ISite)
            _site = value
        End Set
    End Property

    ''' <summary>
    ''' The name used to look up this TMemTable in the TMemTableSet.
    ''' </summary>
    Public Property TableName() As String
        Get
            Return String.Concat("", _tableName)
        End Get
        Set(ByVal value As String)
            _tableName = value
        End Set
    End Property

    ''' <summary>
    ''' i starts at 0 and only advances when the row is not Detached after accepting; the loop
    ''' relies on a row that becomes Detached having left Rows, so the next row now sits at the same
    ''' index.
    ''' </summary>
    Public Sub AcceptChanges()
        Dim i As Integer
        While (i < Rows.Count)
            Dim row As TMemRow = Rows(i)
            row.AcceptChanges()
            If Not (row.RowState = System.Data.DataRowState.Detached) Then
                i = (i + 1)
            End If
        End While
    End Sub

    Public Sub BeginInit()

    End Sub

    ''' <summary>
    ''' Calling it again while a load is in progress changes nothing, so nested calls share one
    ''' EndLoadData.
    ''' </summary>
    Public Sub BeginLoadData()
        If Not _duringDataLoad Then
            _duringDataLoad = True
        End If
    End Sub

    Public Sub Clear()
        _rows.Clear()
    End Sub

    ''' <summary>
    ''' Produces the schema only, with no rows, and always as a plain TMemTable rather than through
    ''' CreateInstance.
    ''' </summary>
    Public Overridable Function Clone() As TMemTable
        Dim tbl As TMemTable
        tbl = New TMemTable()
        CopyProperties(tbl)
        Return tbl
    End Function

    Public Function Compute(ByVal expression As String, ByVal filter As String) As Object

    End Function

    Public Function Copy() As TMemTable
        Dim tbl As TMemTable = New TMemTable()
        CopyProperties(tbl)

        ' The load flag is lowered directly at the end instead of through EndLoadData, so the
        ' copied rows are never scanned for null-constraint violations.
        tbl._duringDataLoad = True
        For Each row As TMemRow In Rows
            Dim newRow As TMemRow = tbl.NewRow()
            ' Each new row is added to the copy first and filled afterwards.
            tbl.Rows.Add(newRow)
            row.CopyValuesToRow(newRow)
        Next

        tbl._duringDataLoad = False

        Return tbl
    End Function

    ''' <summary>
    ''' Locale is read through the getter, so a source that inherits its culture gives the copy an
    ''' explicit culture of that resolved value.
    ''' </summary>
    Private Sub CopyProperties(ByVal Copy As TMemTable)
        Copy.CaseSensitive = Me.CaseSensitive
        ' Must follow the CaseSensitive assignment, whose setter would otherwise leave the copy's
        ' flag False.
        Copy.VirginCaseSensitive = Me.VirginCaseSensitive
        Copy.DisplayExpression = Me.DisplayExpression
        Copy.Locale = Me.Locale
        Copy.MinimumCapacity = Me.MinimumCapacity
        Copy.Namespace = Me.Namespace
        Copy.Prefix = Me.Prefix
        ' The site object is shared by reference, not duplicated.
        Copy.Site = Me.Site
        Copy.TableName = Me.TableName

        For Each col As TMemColumn In Me.Columns
            Copy.Columns.Add(CopyColumn(col))
        Next

        ' Key columns are looked up by ColumnName in the copy's own collection so the new key
        ' points at the copy's column objects; with key ["Id"], pkarr(0) becomes the copy's "Id"
        ' column.
        If Me.PrimaryKey.Length > 0 Then

            Dim pkarr() As TMemColumn = New TMemColumn(Me.PrimaryKey.Length - 1) {}
            For i As Integer = 0 To pkarr.Length - 1
                pkarr(i) = Copy.Columns.Item(Me.PrimaryKey(i).ColumnName)
            Next
            Copy.PrimaryKey = pkarr
        End If
    End Sub

    Public Sub EndInit()

    End Sub

    ''' <summary>
    ''' The flag is cleared before the scan, so a thrown ConstraintException still leaves the table
    ''' out of load mode; the first violating row stops the scan.
    ''' </summary>
    Public Sub EndLoadData()
        If _duringDataLoad Then
            _duringDataLoad = False
            For i As Integer = 0 To Rows.Count - 1
                If Rows(i)._nullConstraintViolation Then
                    Throw New ConstraintException("Failed to enable constraints. One or more rows contain values violating non-null, unique, or foreign-key constraints.")
                End If
            Next
        End If
    End Sub


    Public Function GetChanges() As TMemTable
        ' Unchanged and Detached rows are left out of the default change set.
        Return GetChanges(DataRowState.Added Or DataRowState.Deleted Or DataRowState.Modified)
    End Function

    ''' <summary>
    ''' The clone is made only when the first matching row appears, so a table with no matching rows
    ''' returns Nothing rather than an empty table.
    ''' </summary>
    Public Function GetChanges(ByVal rowStates As DataRowState) As TMemTable
        Dim changedRowsClone As TMemTable = Nothing
        For Each row As TMemRow In Rows
            If row.IsRowChanged(rowStates) Then
                If changedRowsClone Is Nothing Then
                    changedRowsClone = Clone()
                End If
                Dim newRow As TMemRow = changedRowsClone.NewRow()
                changedRowsClone.Rows.Add(newRow)
                row.CopyValuesToRow(newRow)
            End If
        Next
        Return changedRowsClone
    End Function

    ''' <summary>
    ''' Returns an empty array when no row reports errors.
    ''' </summary>
    Public Function GetErrors() As TMemRow()
        Dim rowArr As New ArrayList
        For i As Integer = 0 To _rows.Count - 1
            If (_rows(i).HasErrors) Then
                rowArr.Add(_rows(i))
            End If
        Next
        Return DirectCast(rowArr.ToArray(GetType(TMemRow)), TMemRow())
    End Function

    Protected Overridable Function CreateInstance() As TMemTable
        ' Passing True lets Activator use a non-public parameterless constructor of the runtime
        ' type.
        Return DirectCast(Activator.CreateInstance(Me.GetType(), True), TMemTable)
    End Function

    Protected Overridable Function GetRowType() As System.Type
        Return GetType(DataRow)
    End Function

    Public Function ImportRow(ByVal row As TMemRow) As TMemRow
        ' The new row is filled before it is added to Rows, the reverse of the order Copy uses.
        Dim newRow As TMemRow = Me.NewRow()
        row.CopyValuesToRow(newRow)
        Rows.Add(newRow)
        Return row
    End Function

    Public Function LoadDataRow(ByVal values() As Object, ByVal fAcceptChanges As Boolean) As TMemRow
        Dim row As TMemRow = Nothing

        ' Without a key there is nothing to match on, so every call appends a row.
        If (PrimaryKey.Length = 0) Then ' always adding
            row = Rows.Add(values)
            If fAcceptChanges Then
                row.AcceptChanges()
            End If
            Return row
        End If

        Dim keyok As Boolean = True
        Dim keyvals() As Object = New Object(PrimaryKey.Length) {}
        ' Key values are taken from values by each key column's Ordinal; if any ordinal lies past
        ' the end of values, the Find is skipped and a new row is appended. Example: key column at
        ' ordinal 3 with values of length 2 gives keyok False.
        For i As Integer = 0 To _primaryKey.Length - 1
            If (_primaryKey(i).Ordinal < values.Length) Then
                keyvals(i) = values(PrimaryKey(i).Ordinal)
            Else
                keyok = False
            End If
        Next
        If (keyok) Then
            row = Rows.Find(keyvals)
        End If

        ' A key match overwrites the existing row's values through ItemArray instead of adding a
        ' second row.
        If row Is Nothing Then
            row = Rows.Add(values)
        Else
            row.ItemArray = values
        End If

        If fAcceptChanges Then
            row.AcceptChanges()
        End If

        Return row
    End Function

    Public Function NewRow() As TMemRow
        ' The overridable NewRowFromBuilder lets a derived table return its own row type; the row
        ' is created detached and is not added to Rows.
        Return NewRowFromBuilder(New TMemRowBuilder(Me))
    End Function

    ''' <summary>
    ''' The element type of the array comes from the overridable GetRowType.
    ''' </summary>
    Protected Friend Function NewRowArray(ByVal size As Integer) As DataRow()
        Return DirectCast(System.Array.CreateInstance(GetRowType(), size), DataRow())
    End Function

    Protected Overridable Function NewRowFromBuilder(ByVal builder As TMemRowBuilder) As TMemRow
        Return New TMemRow(builder)
    End Function

    Public Sub RejectChanges()
        ' Walks from the end so that, if rejecting a row removes it from Rows, the indexes still
        ' to visit are not shifted.
        For i As Integer = _rows.Count - 1 To 0 Step -1
            Dim row As TMemRow = _rows(i)
            If Not (row.RowState() = DataRowState.Unchanged) Then
                _rows(i).RejectChanges()
            End If
        Next
    End Sub

    Public Overridable Sub Reset()
        ' Rows are cleared before the columns they depend on.
        Clear()
        Columns.Clear()
    End Sub

    Public Function [Select]() As TMemRow()
        Return [Select](System.String.Empty, System.String.Empty, DataViewRowState.CurrentRows)
    End Function

    Public Function [Select](ByVal filterExpression As String) As TMemRow()
        Return [Select](filterExpression, System.String.Empty, DataViewRowState.CurrentRows)
    End Function

    Public Function [Select](ByVal filterExpression As String, ByVal sort As String) As TMemRow()
        Return [Select](filterExpression, sort, DataViewRowState.CurrentRows)
    End Function

    ''' <summary>
    ''' Pairs a column with the direction parsed for it from one comma-separated part of a sort
    ''' string.
    ''' </summary>
    Private Class SortableColumn
        Private col As TMemColumn
        Private dir As System.ComponentModel.ListSortDirection

        Friend Sub New(ByVal column As TMemColumn, ByVal direction As System.ComponentModel.ListSortDirection)
            col = column
            dir = direction
        End Sub

        Public ReadOnly Property Column() As TMemColumn
            Get
                Return col
            End Get
        End Property

        Public ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection
            Get
                Return dir
            End Get
        End Property
    End Class

    Public Function [Select](ByVal filterExpression As String, ByVal sort As String, ByVal recordStates As DataViewRowState) As TMemRow()
        Dim rc As TMemRow() = Nothing
        ' A Nothing filter is treated as empty, so element stays Nothing and only the row-state
        ' test decides.
        If filterExpression Is Nothing Then filterExpression = String.Empty
        Dim element As DataExpression.TExpressionElement = Nothing
        If Not (filterExpression Is Nothing) And Not (filterExpression.Length = 0) Then
            element = New DataExpression.TExpressionMainElement(filterExpression)
        End If
        Dim selectedRows As New ArrayList()
        ' The row state is tested as a bit mask. Example: CurrentRows (Added, ModifiedCurrent,
        ' Unchanged) becomes Added or Modified or Unchanged, so Deleted rows are left out.
        Dim rowstateFilter As Integer = GetRowStateFilter(recordStates)
        For Each row As TMemRow In Me.Rows
            If (row.RowState And rowstateFilter) <> 0 AndAlso ((element Is Nothing) OrElse element.Test(row)) Then
                selectedRows.Add(row)
            End If
        Next
        ' The filtered array is built first; sorting only reorders this array and never changes
        ' which rows are returned.
        rc = DirectCast(selectedRows.ToArray(GetType(TMemRow)), TMemRow())

        ' Only do additional processing if the sort criteria is not null or empty
        If Not (sort Is Nothing) AndAlso Not (sort.Equals(String.Empty)) Then
            'Parse the sort string. The result is an array of 
            'SortableColumn objects.
            Dim sortColumns As SortableColumn() = Nothing
            sortColumns = ParseTheSortString(sort)
            If sortColumns Is Nothing Then
                Throw New Exception("sort expression result is null")
            Else
                If sortColumns.Length = 0 Then
                    Throw New Exception("sort expression result is 0")
                Else
                    ' create a comparer class with the relevent information
                    Dim rowSorter As New RowSorter(rc, sortColumns)

                    ' sort the datarow in the order of Arraylist
                    rc = rowSorter.SortRows()

                    ' release the resources used to sort the rows
                    sortColumns = Nothing
                    rowSorter = Nothing
                End If
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Maps view-state flags to row-state flags; ModifiedCurrent and ModifiedOriginal both map to
    ''' Modified, and Detached is never added, so detached rows never match. Example: Deleted or
    ''' Unchanged gives 8 or 2 = 10.
    ''' </summary>
    Private Shared Function GetRowStateFilter(ByVal recordStates As DataViewRowState) As Integer
        Dim rowstateFilter As Integer = 0
        If Not ((recordStates And DataViewRowState.Added) = 0) Then
            rowstateFilter = rowstateFilter Or DataRowState.Added
        End If
        If Not ((recordStates And DataViewRowState.Deleted) = 0) Then
            rowstateFilter = rowstateFilter Or DataRowState.Deleted
        End If
        If Not ((recordStates And DataViewRowState.ModifiedCurrent) = 0) Then
            rowstateFilter = rowstateFilter Or DataRowState.Modified
        End If
        If Not ((recordStates And DataViewRowState.ModifiedOriginal) = 0) Then
            rowstateFilter = rowstateFilter Or DataRowState.Modified
        End If
        If Not ((recordStates And DataViewRowState.Unchanged) = 0) Then
            rowstateFilter = rowstateFilter Or DataRowState.Unchanged
        End If
        Return rowstateFilter
    End Function

    Public Overrides Function ToString() As String
        Dim s As String = TableName
        ' Produces "TableName + DisplayExpression", for example "Orders + Id"; since the getter
        ' never returns Nothing, an empty expression is what leaves the name alone.
        If Not (Me.DisplayExpression Is Nothing) And Not (Me.DisplayExpression = "") Then
            s = s & " + " & Me.DisplayExpression
        End If
        Return s
    End Function

    Protected Overridable Sub OnColumnChanged(ByVal e As TMemColumnChangeEventArgs)
        ' Each On... raiser is overridable so a derived table can react before or instead of
        ' raising; with no subscribers RaiseEvent does nothing.
        RaiseEvent ColumnChanged(Me, e)
    End Sub

    Protected Overridable Sub OnColumnChanging(ByVal e As TMemColumnChangeEventArgs)
        RaiseEvent ColumnChanging(Me, e)
    End Sub

    Protected Friend Overridable Sub OnPropertyChanging(ByVal pcevent As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    Protected Friend Overridable Sub OnRemoveColumn(ByVal column As DataColumn)
    End Sub

    Protected Overridable Sub OnRowChanged(ByVal e As TMemRowChangeEventArgs)
        RaiseEvent RowChanged(Me, e)
    End Sub

    Protected Overridable Sub OnRowChanging(ByVal e As TMemRowChangeEventArgs)
        RaiseEvent RowChanging(Me, e)
    End Sub

    Protected Overridable Sub OnRowDeleted(ByVal e As TMemRowChangeEventArgs)
        RaiseEvent RowDeleted(Me, e)
    End Sub

    Protected Overridable Sub OnRowDeleting(ByVal e As TMemRowChangeEventArgs)
        RaiseEvent RowDeleting(Me, e)
    End Sub

    ''' <summary>
    ''' Builds a detached column from the listed properties only; the caller adds it to the target
    ''' table.
    ''' </summary>
    Private Function CopyColumn(ByVal Column As TMemColumn) As TMemColumn
        Dim NewColumn As New TMemColumn

        NewColumn.AllowDBNull = Column.AllowDBNull
        NewColumn.AutoIncrement = Column.AutoIncrement
        NewColumn.AutoIncrementSeed = Column.AutoIncrementSeed
        NewColumn.AutoIncrementStep = Column.AutoIncrementStep
        NewColumn.Caption = Column.Caption
        NewColumn.ColumnMapping = Column.ColumnMapping
        NewColumn.ColumnName = Column.ColumnName
        NewColumn.DataType = Column.DataType
        NewColumn.DefaultValue = Column.DefaultValue
        NewColumn.Expression = Column.Expression
        NewColumn.MaxLength = Column.MaxLength
        NewColumn.Namespace = Column.Namespace
        NewColumn.Prefix = Column.Prefix
        NewColumn.ReadOnly = Column.ReadOnly

        Return NewColumn
    End Function

    ''' <summary>
    ''' Splits on commas, then each part on single spaces: "Name DESC, 2" gives Name descending and
    ''' column index 2 ascending. A part with two spaces between name and direction yields an empty
    ''' direction word and throws.
    ''' </summary>
    Private Function ParseTheSortString(ByVal sort As String) As SortableColumn()
        Dim sortList As ArrayList
        Dim result As SortableColumn() = Nothing
        sortList = Nothing
        If Not (sort Is Nothing) And Not sort.Equals("") Then
            sortList = New ArrayList()
            Dim sortParts As String() = sort.Trim().Split(New Char() {","c})
            For i As Integer = 0 To sortParts.Length - 1
                Dim parts As String() = sortParts(i).Trim().Split(New Char() {" "c})
                Dim columnName As String = parts(0).Trim()
                Dim order As String = "ASC"
                If parts.Length > 1 Then order = parts(1).Trim().ToUpper()
                Dim direction As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending
                Select Case order
                    Case "ASC"
                        direction = System.ComponentModel.ListSortDirection.Ascending
                    Case "DESC"
                        direction = System.ComponentModel.ListSortDirection.Descending
                    Case Else
                        ' Any direction word other than ASC or DESC, compared upper-cased, is
                        ' rejected here.
                        Throw New IndexOutOfRangeException("Could not find column: " & sortParts(i))
                End Select
                Dim columnIndex As Integer = 0
                Try
                    ' A numeric name selects the column by position; text that does not parse
                    ' falls back to lookup by name.
                    columnIndex = Integer.Parse(columnName)
                Catch ex As Exception
                    columnIndex = -1
                End Try
                Dim column As TMemColumn = Nothing
                If columnIndex = -1 Then
                    column = _Columns(columnName)
                Else
                    column = _Columns(columnIndex)
                End If
                Dim sortColumn As New SortableColumn(column, direction)
                sortList.Add(sortColumn)
            Next
            result = DirectCast(sortList.ToArray(GetType(SortableColumn)), SortableColumn())
        End If
        Return result
    End Function

#End Region 'Methods

    ''' <summary>
    ''' Sorts the array passed in place with itself as comparer and hands back that same array.
    ''' </summary>
    Private Class RowSorter
        Implements System.Collections.IComparer


        Friend Sub New(ByVal unsortedRows As TMemRow(), ByVal sortColumns As SortableColumn())
            _sortColumns = sortColumns
            rowsToSort = unsortedRows
        End Sub
        Private _sortColumns As SortableColumn()

        Public ReadOnly Property SortColumns() As SortableColumn()
            Get
                Return _sortColumns
            End Get
        End Property


        Private rowsToSort As TMemRow()

        Public Function SortRows() As TMemRow()
            ' Array.Sort is not stable, so rows equal on every sort column may come out in any
            ' order.
            System.Array.Sort(rowsToSort, Me)
            Return rowsToSort
        End Function


        ''' <summary>
        ''' Compares column by column in sort-string order; the first column that differs decides,
        ''' negated for descending. Example: sort "City, Age DESC" with equal City and ages 30 and
        ''' 40 returns 1, placing the older row first.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If x Is Nothing Then
                Throw New Exception("Object to compare is null: x")
            End If
            If y Is Nothing Then
                Throw New Exception("Object to compare is null: y")
            End If
            If (Not (TypeOf (x) Is TMemRow)) Then
                Throw New Exception("Object to compare is not DataRow: x is " + x.GetType().ToString())
            End If
            If (Not (TypeOf (y) Is TMemRow)) Then
                Throw New Exception("Object to compare is not DataRow: y is " + x.GetType().ToString())
            End If


            Dim rowA As TMemRow = CType(x, TMemRow)
            Dim rowB As TMemRow = CType(y, TMemRow)

            For Each myS As SortableColumn In SortColumns
                ' Try to sort on the columns in the order they appear
                Dim col As TMemColumn = myS.Column

                ' objA is the first value to compare
                Dim objA As Object = rowA(col)
                ' objB is the second value to compare
                Dim objB As Object = rowB(col)

                Dim sortVal As Integer = CompareObjects(objA, objB)

                ' If these two rows to not have the same values in the current column
                ' then we don't need to check any more sort criteria - we know which
                ' one comes first, given the ordering specified for the current sort
                ' column. If they match, we use the next column unless we've already
                ' processed them all
                If sortVal <> 0 Then
                    If myS.SortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                        Return sortVal
                    Else
                        Return -sortVal
                    End If
                End If
            Next

            ' Rows equal on all sort columns compare as equal.
            Return 0

        End Function


        Private Function CompareObjects(ByVal a As Object, ByVal b As Object) As Integer
            ' Two DBNull values are equal here, so they compare as 0 before the null checks below.
            If (a.Equals(b)) Then
                Return 0
            End If
            '
            ' Comparison check for null and DBNull
            If (a Is Nothing) Then
                ' Nothing and DBNull sort before any value; b's checks come only after a's, so a
                ' null a always gives -1.
                Return -1
            End If
            If (a Is DBNull.Value) Then
                Return -1
            End If

            If (b Is Nothing) Then
                Return 1
            End If
            If (b Is DBNull.Value) Then
                Return 1
            End If
            '
            ' Compare case-insensitively if both sides are strings
            '
            If (TypeOf (a) Is System.String And TypeOf (b) Is System.String) Then
                ' Upper-casing both strings makes the order case-insensitive: "apple" against
                ' "Banana" compares "APPLE" to "BANANA" and returns a negative value.
                a = CStr(a).ToUpper()
                b = CStr(b).ToUpper()
            End If
            If (TypeOf (a) Is IComparable) Then
                Return CType(a, IComparable).CompareTo(b)
            End If
            If (TypeOf (b) Is IComparable) Then
                ' When only b is comparable, its comparison against a is negated to keep the
                ' result from a's point of view.
                Return -(CType(b, IComparable).CompareTo(a))
            End If

            Throw New ArgumentException("Neither a nor b IComparable")

        End Function

    End Class

#Region "DB Adapters"
    Public ReadOnly Property DataBase() As meltalin.db.TDataBase
        Get
            Return _DataBase
        End Get
    End Property
    ''' <summary>
    ''' Copies the reader's current record into a new row, one column per schema-table entry,
    ''' matched by name; every reader column needs a same-named column here, and the row is not
    ''' added to Rows.
    ''' </summary>
    Public Function NewRow(FromReader As System.Data.IDataReader) As TMemRow
        NewRow = Me.NewRow()
        With NewRow
            .BeginEdit()
            For Each orgRow As DataRow In FromReader.GetSchemaTable.Rows
                Dim key As String = CStr(orgRow("ColumnName"))
                .Item(key) = DirectCast(FromReader, System.Data.IDataRecord).Item(key)
            Next
            .EndEdit()
        End With
        Return NewRow
    End Function
    ''' <summary>
    ''' Columns that were auto-incrementing become unique and read-only, so values loaded for them
    ''' are kept rather than generated.
    ''' </summary>
    Public Sub RemoveAutoIncrement()
        For Each C As TMemColumn In Columns
            If C.AutoIncrement Then
                C.AutoIncrement = False
                C.Unique = True
                C.ReadOnly = True
            End If
        Next
    End Sub

#Region " Methoden "

    ''' <summary>
    ''' The query is closed before the exception is rethrown, so it is released on failure as well
    ''' as after a successful load.
    ''' </summary>
    Public Sub Load(Command As String)
        With New meltalin.db.TQuery(DataBase)
            .Open(Command)
            Try
                Load(.Reader)
            Catch ex As Exception
                .Close()
                Throw ex
            End Try
            .Close()
        End With
    End Sub


    'ersetzt Select Running -> Look into TDataRowCollection for that!
    Public Sub AcquireReaderLock()
    End Sub
    Public Sub ReleaseReaderLock()
    End Sub
    Public Sub AcquireWriterLock()
    End Sub
    Public Sub ReleaseWriterLock()
    End Sub


    ''' <summary>
    ''' A reader with no fields returns before any locking or load mode begins.
    ''' </summary>
    Public Sub Load(Reader As System.Data.IDataReader)
        If Reader.FieldCount = 0 Then Exit Sub
        Try
            AcquireWriterLock()
            BeginLoadData()
            ' One buffer sized to the reader's field count is refilled by GetValues for each
            ' record.
            Dim RowData(0 To Reader.FieldCount - 1) As Object
            Try
                While Reader.Read()
                    Reader.GetValues(RowData)
                    _rows.Add(RowData).AcceptChanges()
                End While
            Finally
                ' The inner Finally ends load mode even when reading fails; an exception thrown by
                ' EndLoadData replaces any exception already in flight, and the outer Finally
                ' still releases the writer lock.
                EndLoadData()
            End Try
        Finally
            ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Imports a Row from a DataReader
    ''' </summary>
    Public Function LoadRow(Command As String, Import As Boolean) As TMemRow
        ' Only the first record is read; each of this table's columns is filled from the field of
        ' the same name, and the Finally closes the query on every return path.
        With New meltalin.db.TQuery(DataBase)
            Try
                .Open(Command)
                If .Next Then
                    Dim Row As TMemRow = Me.NewRow
                    For Each C As TMemColumn In Me.Columns
                        Row(C.ColumnName) = .Item(C.ColumnName)
                    Next
                    If Import Then
                        ' Here the row is copied into Rows and accepted. The object returned is
                        ' the copy the table holds.
                        Return ImportRow(Row, True)
                    End If
                    Return Row
                Else
                    ' No matching record gives Nothing.
                    Return Nothing
                End If
            Finally
                .Close()
            End Try
        End With
    End Function
    Public Function ImportRow(Row As TMemRow, AcceptChanges As Boolean) As TMemRow
        Return ImportAndReturnRow(Row, AcceptChanges)
    End Function
    ''' <summary>
    ''' AcceptChanges is applied to the imported copy only; the source row keeps its state.
    ''' </summary>
    Public Function ImportAndReturnRow(Row As TMemRow, AcceptChanges As Boolean) As TMemRow
        Dim ImportedRow As TMemRow
        Try
            AcquireWriterLock()
            Me.ImportRow(Row)
            ' The added copy is the last row of the collection, because ImportRow returns the
            ' source row and not the new one.
            ImportedRow = Me.Rows(Me.Rows.Count - 1)
            If AcceptChanges Then ImportedRow.AcceptChanges()
        Finally
            ReleaseWriterLock()
        End Try
        Return ImportedRow
    End Function
    ''' <summary>
    ''' Each row is imported under its own acquire/release pair rather than one lock for the whole
    ''' batch.
    ''' </summary>
    Public Sub ImportRows(Rows() As TMemRow, AcceptChanges As Boolean)
        For Each Row As TMemRow In Rows
            ImportAndReturnRow(Row, AcceptChanges)
        Next
    End Sub
    Public Sub ImportRows(Table As TMemTable, AcceptChanges As Boolean)
        For Each Row As TMemRow In Table.Rows
            ImportAndReturnRow(Row, AcceptChanges)
        Next
    End Sub

    ''' <summary>
    ''' Collects the row's values in PrimaryKey order, read by column name; a table without a key
    ''' yields an empty array.
    ''' </summary>
    Private Function GetKeyValues(Row As TMemRow) As Object()
        Dim Result(0 To Me.PrimaryKey.Length - 1) As Object
        Dim Column As TMemColumn
        For Index As Integer = 0 To Me.PrimaryKey.Length - 1
            Column = Me.PrimaryKey(Index)
            Result(Index) = Row(Column.ColumnName)
        Next
        Return Result
    End Function

#End Region 'Methoden


#Region " Eigenschaften "
    Public ReadOnly Property HasDataset() As Boolean
        Get
            Return Not (DataSet Is Nothing)
        End Get
    End Property
    Public ReadOnly Property DataSet() As TMemTableSet
        Get
            Return _dataSet
        End Get
    End Property
    Public ReadOnly Property CurrentSelectStatement() As String
        Get
            Return _CurrentSelectStatement
        End Get
    End Property
#End Region 'Eigenschaften

#Region " Interne Funktionen "

    ''' <summary>
    ''' Returns how many rows the fill added: 5 rows before and 12 after gives 7; with NoFill the
    ''' count stays 0. The schema is always read, and its columns are appended to Columns.
    ''' </summary>
    Private Function Open(SelectStatement As String, NoFill As Boolean) As Integer
        Dim DbCommand As System.Data.IDbCommand = Nothing
        Dim DbConnection As System.Data.IDbConnection = Nothing
        Dim DbReader As System.Data.IDataReader = Nothing
        Dim Rows As Integer
        Try
            DbConnection = DataBase.CreateConection()
            DataBase.WriteLineToLogFile(DbConnection, "TDataTable.Open(): " & SelectStatement)

            DbCommand = DataBase.CreateCommand(SelectStatement, DbConnection)

            Dim Mode As System.Data.CommandBehavior
            ' SchemaOnly makes the reader return column metadata without rows; KeyInfo is
            ' requested in both modes so the schema table carries IsKey for FillSchema.
            If NoFill Then
                Mode = System.Data.CommandBehavior.SchemaOnly _
                Or System.Data.CommandBehavior.KeyInfo
            Else
                Mode = System.Data.CommandBehavior.KeyInfo
            End If


            DbReader = DbCommand.ExecuteReader(Mode)
            FillSchema(DbReader)
            If NoFill = False Then
                Rows = Me.Rows.Count
                Fill(DbReader)
                Rows = Me.Rows.Count - Rows
            End If

        Finally
            ' Each release runs in its own Try, so a failure closing one object, or one still
            ' Nothing because an earlier step threw, does not stop the others.
            Try : DbReader.Close() : Catch : End Try
            Try : DataBase.FreeCommand(DbCommand) : Catch : End Try
            Try : DataBase.FreeConnection(DbConnection) : Catch : End Try
        End Try
        _CurrentSelectStatement = SelectStatement
        _Active = True
        ' Logs the table's total row count, which can differ from the added count that is
        ' returned.
        DataBase.WriteLineToLogFile(DbConnection, "RowsAffected: " & CStr(Me.Rows.Count))
        Return Rows
    End Function
    ''' <summary>
    ''' Builds one column per schema-table row; any schema field that is DBNull leaves the column's
    ''' default for that property.
    ''' </summary>
    Private Sub FillSchema(dr As System.Data.IDataReader)
        Dim primaryKeyCols As New ArrayList
        For Each schemaRow As DataRow In dr.GetSchemaTable().Rows
            ' create column
            Dim column As TMemColumn = New TMemColumn()
            If schemaRow.Item("ColumnName").Equals(DBNull.Value) Then
                ' A nameless result column gets "Column" followed by a random number from 0 to
                ' 999.
                column.ColumnName = "Column" & Int(Rnd() * 1000)
            Else
                column.ColumnName = CStr(schemaRow.Item("ColumnName"))
            End If

            If Not schemaRow.Item("IsUnique").Equals(DBNull.Value) Then
                column.Unique = CBool(schemaRow.Item("IsUnique"))
            End If
            If Not schemaRow.Item("IsIdentity").Equals(DBNull.Value) Then
                Dim isIdentity As Boolean = CBool(schemaRow.Item("IsIdentity"))
            End If
            If Not schemaRow.Item("IsKey").Equals(DBNull.Value) Then
                Dim isKey As Boolean = CBool(schemaRow.Item("IsKey"))
                ' Key columns are gathered in schema order and become the whole primary key below,
                ' replacing any earlier key; with none the key becomes an empty array.
                If isKey Then primaryKeyCols.Add(column)
            End If
            If Not schemaRow.Item("AllowDBNull").Equals(DBNull.Value) Then
                column.AllowDBNull = CBool(schemaRow.Item("AllowDBNull"))
            End If
            If Not schemaRow.Item("IsAutoIncrement").Equals(DBNull.Value) Then
                column.AutoIncrement = CBool(schemaRow.Item("IsAutoIncrement"))
            End If
            If Not schemaRow.Item("IsReadOnly").Equals(DBNull.Value) Then
                column.ReadOnly = CBool(schemaRow.Item("IsReadOnly"))
            End If
            If Not schemaRow.Item("DataType").Equals(DBNull.Value) Then
                column.DataType = CType(schemaRow.Item("DataType"), Type)
            End If
            Me.Columns.Add(column)
        Next
        Me.PrimaryKey() = CType(primaryKeyCols.ToArray(GetType(TMemColumn)), TMemColumn())
    End Sub
    Private Sub Fill(dr As System.Data.IDataReader)
        Load(dr)
    End Sub
#End Region 'Interne Funktionen

#Region " SelectSum "
    ''' <summary>
    ''' Sums Column over the given rows as Integers, skipping DBNull values; each item must be a
    ''' TMemRow and an empty collection gives 0. CInt rounds fractional values to the nearest even
    ''' integer.
    ''' </summary>
    Public Shared Function SelectSum(ByVal Column As String, ByVal Rows As ICollection) As Integer
        Dim CountOfRows As Integer = 0
        For Each dr As TMemRow In Rows
            If Not IsDBNull(dr.Item(Column)) Then CountOfRows += CInt(dr.Item(Column))
        Next
        Return CountOfRows
    End Function
#End Region 'SelectSum

#Region " Methoden "

    Public Sub Close()
        ' Disposes through the base component first, then marks the table inactive.
        Me.Dispose()
        _Active = False
    End Sub
    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property

    Public Sub Delete(ByVal Filter As String, ByVal OnlyFromCollection As Boolean)
        ' The string filter runs through Select with CurrentRows, so rows already marked deleted
        ' are not passed on.
        Delete(Me.Select(Filter), OnlyFromCollection)
    End Sub

    Public Sub Delete(ByVal RowTester As meltalin.db.IDataRowTester, ByVal OnlyFromCollection As Boolean)
        Delete(Me.Select(RowTester), OnlyFromCollection)
    End Sub

    ''' <summary>
    ''' Löscht Row(s) aus der Datenbank und/oder DataSet
    ''' </summary>
    ''' <param name="Rows">Rows die gelöscht werden sollen</param>
    ''' <param name="OnlyFromCollection">
    ''' True = Nur aus Collection Entfernen
    ''' False = Aus Collection und Datenbank Entfernen
    ''' </param>
    Public Sub Delete(ByVal Rows() As TMemRow, ByVal OnlyFromCollection As Boolean)
        Try
            ' The lock is held across the whole set of rows rather than per row.
            AcquireWriterLock()
            For Each Row As TMemRow In Rows
                If OnlyFromCollection Then
                    Me.Rows.Remove(Row)
                Else
                    Row.Delete()
                End If
            Next
        Finally
            ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Liest Rows aus dem DataSet
    ''' </summary>
    ''' <param name="RowTester">Der Tester der für Filtern der Rows verwendet werden soll</param>
    ''' <returns>Die ausgewählten Rows</returns>
    Public Function [Select](ByVal RowTester As meltalin.db.IDataRowTester) As TMemRow()
        Dim list As New ArrayList
        For Each Row As TMemRow In Me.Rows
            ' Skips rows for which StateActive reports the Deleted state; the result keeps
            ' collection order with no sorting.
            If Not meltalinFunctions.StateActive(Row.RowState, DataRowState.Deleted) AndAlso RowTester.Test(Row) Then
                list.Add(Row)
            End If
        Next
        Return DirectCast(list.ToArray(GetType(TMemRow)), TMemRow())
    End Function


    Public Function SelectLimit(ByVal Filter As String, ByVal Sort As String, ByVal Start As Integer, ByVal Count As Integer) As TMemRow()
        ' The trailing 0 is a literal, so the filtered count written through ByRef is discarded.
        Return SelectLimit(Filter, Sort, Start, Count, 0)
    End Function
    Public Function SelectLimit(ByVal Filter As String, ByVal Sort As String, ByVal Start As Integer, ByVal Count As Integer, ByRef FilteredRowCount As Integer) As TMemRow()
        Dim Rows() As TMemRow = Me.Select(Filter, Sort)
        ' Reports the count before paging, so 40 matching rows give 40 here whatever page Start
        ' and Count select.
        FilteredRowCount = Rows.Length
        Return meltalin.db.DBGlobal.SelectLimit(Rows, Start, Count)
    End Function
    Public Function SelectMax(Column As String) As Integer
        ' Starts at 0 and skips deleted and DBNull entries, so an empty table or one with only
        ' negative values returns 0.
        Dim Result As Integer = 0
        For Each Row As TMemRow In Me.Rows
            If Row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Row(Column)) Then Result = Math.Max(CInt(Row(Column)), Result)
        Next
        Return Result
    End Function
    Public Function SelectSum(Column As String) As Integer
        ' Sums only current rows, since Select() uses CurrentRows.
        Return SelectSum(Column, CType(Me.Select(), ICollection))
    End Function
    Public Function SelectSum(Column As String, Filter As String) As Integer
        Return SelectSum(Column, CType(Me.Select(Filter), ICollection))
    End Function

    Public Function OpenTable(Table As String) As Integer
        ' The name is stored before querying and also forms the FROM clause of the SELECT *
        ' statement.
        Me.TableName = Table
        Return Open("SELECT * FROM " & Table, False)
    End Function
    Public Function OpenQuery(Command As String) As Integer
        Return Open(Command, False)
    End Function
    Public Sub FillSchemaFromTable(Table As String)
        Me.TableName = Table
        ' Reads the table's columns and key without loading any rows.
        Open("SELECT * FROM " & Table, True)
    End Sub
    Public Sub FillSchemaFromQuery(Table As String)
        ' The argument is used as the complete statement, not as a table name.
        Open(Table, True)
    End Sub

    Public ReadOnly Property Updater() As TMemUpdater
        Get
            ' Created on first use and reused by every later Update.
            If Me._Updater Is Nothing Then Me._Updater = New TMemUpdater
            Return Me._Updater
        End Get
    End Property
    Public Function Update() As Integer
        ' Hands the whole table to the shared updater.
        Me.Updater.Update(Me)
    End Function

#End Region 'Methoden

#End Region 'DB Adapters

End Class
