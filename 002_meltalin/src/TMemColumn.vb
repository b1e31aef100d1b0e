' Describes one column of a TMemTable: its name, type, default, nullability, read-only and
' auto-increment settings, with setters that keep these settings consistent with each other.
' Choosing AutoIncrement forces an integer DataType, a non-integer DataType turns AutoIncrement
' off, and a non-empty Expression marks the column read-only. Auto-increment numbers come from a
' counter that AutoIncrementSeed resets, AutoIncrementValue hands out and advances by
' AutoIncrementStep, and UpdateAutoIncrementValue pushes forward past values already in use. The
' owning table and the column's position are attached through SetTable and SetOrdinal rather than
' public setters.
Imports System.ComponentModel
Imports System.Data

Public Class TMemColumn
    Inherits MarshalByValueComponent

#Region " MEMBERS AND ACCESSORS "

    Friend Event ValidateColumnValueChange As DelegateColumnValueChange
    Friend Event ColumnValueChanging As DelegateColumnValueChange

    Private _allowDBNull As Boolean = True
    Private _autoIncrement As Boolean = False
    Private _autoIncrementSeed As Long = 0
    Private _autoIncrementStep As Long = 1
    ''' <summary>
    ''' Next number AutoIncrementValue will hand out; it starts at the seed and is reset whenever
    ''' AutoIncrementSeed is assigned.
    ''' </summary>
    Private _nextAutoIncrementValue As Long = 0
    ''' <summary>
    ''' Once true, the DataType setter refuses any change.
    ''' </summary>
    Private _dataHasBeenSet As Boolean = False
    ''' <summary>
    ''' Nothing here makes Caption fall back to ColumnName.
    ''' </summary>
    Private _caption As String = Nothing
    Private _columnMapping As MappingType = MappingType.Element
    Private _columnName As String = Nothing
    Private _dataType As Type = Type.GetType("System.String")
    Private _defaultValue As Object = DBNull.Value
    Private _expression As String = ""
    Private _extendedProperties As New PropertyCollection
    Private _maxLength As Integer = -1
    Private _nameSpace As String = ""
    ''' <summary>
    ''' Stays -1 until TMemColumnCollection.Add assigns the column's list position through
    ''' SetOrdinal.
    ''' </summary>
    Private _ordinal As Integer = -1
    Private _prefix As String = ""
    Private _readOnly As Boolean = False
    ''' <summary>
    ''' Owning table, assigned by the column collection; Nothing for a free-standing column, in
    ''' which case AllowDBNull skips its row check.
    ''' </summary>
    Private _table As TMemTable = Nothing
    Private _unique As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal columnName As String)
        MyBase.New()
        _columnName = columnName
    End Sub

    Public Sub New(ByVal columnName As String, ByVal dataType As Type)
        Me.New(columnName)
        ' Checked after the name is stored, so the column never holds a Nothing type.
        If Nothing Is dataType Then Throw New ArgumentNullException("dataType can't be null.")
        Me.dataType = dataType
    End Sub

    Public Sub New(ByVal columnName As String, ByVal dataType As Type, ByVal expr As String)
        Me.New(columnName, dataType)
        ' A Nothing expression keeps the empty default; a non-empty one also makes the column
        ' read-only through the Expression setter.
        If Not Nothing Is expr Then Me.Expression = expr
    End Sub

    Public Sub New(ByVal columnName As String, ByVal dataType As Type, ByVal expr As String, ByVal type As MappingType)
        Me.New(columnName, dataType, expr)
        Me.ColumnMapping = type
    End Sub

    Public Property AllowDBNull() As Boolean
        Get
            Return _allowDBNull
        End Get
        Set(Value As Boolean)
            ' Allowing nulls needs no check; forbidding them is refused while any existing row of
            ' the owning table holds a null in this column.
            If Value Then
                _allowDBNull = True
            Else
                ' Without a table, or with zero rows, the new value is accepted unchecked.
                If Not _table Is Nothing Then
                    If _table.Rows.Count > 0 Then
                        Dim gotOne As Boolean = False
                        For i As Integer = 0 To _table.Rows.Count - 1
                            Dim r As TMemRow = _table.Rows(i)
                            ' Stops at the first null, since one is enough to refuse the change.
                            If r.IsNull(Me) Then
                                gotOne = True
                                Exit For
                            End If
                        Next
                        If gotOne Then Throw New DataException("Column '" & ColumnName & "' has null values in it.")
                    End If
                End If
                _allowDBNull = Value
            End If

        End Set
    End Property

    Public Property AutoIncrement() As Boolean
        Get
            Return _autoIncrement
        End Get
        Set(Value As Boolean)
            If Value Then
                ' Computed columns cannot generate numbers, so Expression must be empty before
                ' AutoIncrement can be turned on.
                If Expression <> String.Empty Then
                    Throw New ArgumentException("Can not Auto Increment a computed column.")
                End If
                ' Any type other than Int16, Int32 or Int64 is replaced by Int32, written to the
                ' field directly, so the DataHasBeenSet check in the DataType setter does not run;
                ' a String column becomes Int32, while an Int64 column keeps its type.
                Dim tc As TypeCode = Type.GetTypeCode(_dataType)
                If Not (tc = TypeCode.Int16) And Not (tc = TypeCode.Int32) And Not (tc = TypeCode.Int64) Then
                    _dataType = GetType(System.Int32)
                End If
            End If

            _autoIncrement = Value
        End Set
    End Property

    Public Property AutoIncrementSeed() As Long
        Get
            Return _autoIncrementSeed
        End Get
        Set(Value As Long)
            ' Restarts the counter: after setting the seed to 100 with step 10, the values handed
            ' out are 100, 110, 120.
            _autoIncrementSeed = Value
            _nextAutoIncrementValue = _autoIncrementSeed
        End Set
    End Property

    Public Property AutoIncrementStep() As Long
        Get
            Return _autoIncrementStep
        End Get
        Set(Value As Long)
            ' Only affects numbers handed out from now on; the counter already waiting is not
            ' recalculated.
            _autoIncrementStep = Value
        End Set
    End Property

    ''' <summary>
    ''' Moves the counter past a value already present in the column when that value is greater than
    ''' the next number. With next at 3 and step 1, passing 7 sets next to 7 and AutoIncrementValue
    ''' then consumes it, leaving 8; passing 2 changes nothing.
    ''' </summary>
    Friend Sub UpdateAutoIncrementValue(value As Long)
        If value > _nextAutoIncrementValue Then
            _nextAutoIncrementValue = value
            AutoIncrementValue()
        End If

    End Sub

    ''' <summary>
    ''' Returns the current counter and advances it by the step, so successive calls yield seed,
    ''' seed+step, seed+2*step; a negative step counts downwards.
    ''' </summary>
    Friend Function AutoIncrementValue() As Long
        Dim tmp As Long = _nextAutoIncrementValue
        _nextAutoIncrementValue += AutoIncrementStep
        Return tmp
    End Function

    Friend Property DataHasBeenSet As Boolean
        Get
            Return _dataHasBeenSet
        End Get
        Set(value As Boolean)
            _dataHasBeenSet = value
        End Set
    End Property

    Public Property Caption As String
        Get
            ' Only Nothing triggers the fallback; an empty string set explicitly is returned as
            ' is.
            If Nothing Is _caption Then
                Return ColumnName
            Else
                Return _caption
            End If
        End Get
        Set(Value As String)
            _caption = Value
        End Set
    End Property

    Public Overridable Property ColumnMapping As MappingType
        Get
            Return _columnMapping
        End Get
        Set(Value As MappingType)
            _columnMapping = Value
        End Set
    End Property

    Public Property ColumnName As String
        Get
            Return _columnName
        End Get
        Set(value As String)
            _columnName = value
        End Set
    End Property

    Public Property DataType As Type
        Get
            Return _dataType
        End Get
        Set(value As Type)
            If DataHasBeenSet Then
                Throw New ArgumentException("The column already has data stored.")
            End If
            Dim tc As TypeCode = Type.GetTypeCode(value)

            ' An auto-increment column that gets a non-integer type stops auto-incrementing
            ' instead of rejecting the type, the reverse of the AutoIncrement setter, which
            ' changes the type.
            If Me.AutoIncrement Then
                If Not (tc = TypeCode.Int16) And Not (tc = TypeCode.Int32) And Not (tc = TypeCode.Int64) Then
                    Me.AutoIncrement = False
                End If
            End If
            _dataType = value
        End Set
    End Property

    Public Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
        Set(Value As Object)
            ' Assigning a value equal to the current default does nothing, so neither the
            ' AutoIncrement check nor the conversion runs.
            If _defaultValue Is Nothing Or Not _defaultValue.Equals(Value) Then
                If Me.AutoIncrement Then
                    Throw New ArgumentException("Can not set default value while AutoIncrement is true on this column.")
                End If
                Dim defaultVal As Object
                ' Nothing is stored as DBNull.Value, so after a set the default is never Nothing.
                If Value Is Nothing Then
                    defaultVal = DBNull.Value
                Else
                    defaultVal = Value
                End If
                ' Values are converted to the column type unless the column holds Object or the
                ' value is DBNull; for an Int32 column the string "42" is stored as the integer
                ' 42, while "abc" fails Convert.ChangeType and surfaces as InvalidCastException.
                If Not DataType Is GetType(System.Object) And Not defaultVal Is DBNull.Value Then
                    Try
                        defaultVal = Convert.ChangeType(defaultVal, Me.DataType)
                    Catch
                        Throw New InvalidCastException("Default Value type is not compatible with column type.")
                    End Try
                End If
                _defaultValue = defaultVal
            End If
        End Set
    End Property

    Public Property Expression As String
        Get
            Return _expression
        End Get
        Set(Value As String)
            _expression = Value
            ' A non-empty expression makes the column read-only; clearing it later leaves ReadOnly
            ' as it was.
            If _expression <> String.Empty Then
                _readOnly = True
            End If
        End Set
    End Property

    Public ReadOnly Property ExtendedProperties As PropertyCollection
        Get
            Return _extendedProperties
        End Get
    End Property

    Public Property MaxLength As Integer
        Get
            Return _maxLength
        End Get
        Set(Value As Integer)
            _maxLength = Value
        End Set
    End Property

    Public Property [Namespace]() As String
        Get
            Return _nameSpace
        End Get
        Set(Value As String)
            _nameSpace = Value
        End Set
    End Property

    Public ReadOnly Property Ordinal As Integer
        Get
            Return _ordinal
        End Get
    End Property

    ''' <summary>
    ''' The column collection sets this to the index returned by its list's Add.
    ''' </summary>
    Friend Sub [SetOrdinal](ordinal As Integer)
        _ordinal = ordinal
    End Sub

    Public Property Prefix As String
        Get
            Return _prefix
        End Get
        Set(Value As String)
            _prefix = Value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return _readOnly
        End Get
        Set(Value As Boolean)
            _readOnly = Value
        End Set
    End Property

    Public ReadOnly Property Table As TMemTable
        Get
            Return _table
        End Get
    End Property

    Public Property Unique As Boolean
        Get
            Return _unique
        End Get
        Set(Value As Boolean)
            If _unique <> Value Then
                _unique = Value
            End If
        End Set
    End Property

    Friend Sub SetUnique()
        _unique = True
    End Sub

#End Region 'MEMBERS AND ACCESSORS


#Region " PUBLIC INSTANCE METHODS "

    Friend Sub AssertCanAddToCollection()

    End Sub

    Protected Friend Overridable Sub OnPropertyChanging(pcevent As ComponentModel.PropertyChangedEventArgs)
    End Sub

    Protected Friend Sub RaisePropertyChanging(name As String)
    End Sub

    Public Overrides Function ToString() As String
        ' Computed columns show their expression after the name, such as "Total + Price * Qty".
        If Expression <> String.Empty Then
            Return ColumnName & " + " & Expression
        End If
        Return ColumnName
    End Function

    Friend Sub SetTable(table As TMemTable)
        _table = table
    End Sub

    ''' <summary>
    ''' Compares two column arrays as sets of references: order is ignored and each column of the
    ''' first must be the very same object somewhere in the second. Both Nothing counts as equal;
    ''' only one Nothing, or different lengths, as not equal.
    ''' </summary>
    Friend Shared Function AreColumnSetsTheSame(columnSet() As DataColumn, compareSet() As DataColumn) As Boolean
        'Shortcut for if the column sets are both null.
        If Nothing Is columnSet And compareSet Is Nothing Then
            Return True
        End If

        'If one set is null, then they're obviously not equal.
        If Nothing Is columnSet Or compareSet Is Nothing Then
            Return False
        End If

        'Not equal if different lengths.
        If Not (columnSet.Length = compareSet.Length) Then
            Return False
        End If

        For Each c1 As DataColumn In columnSet
            Dim colFound As Boolean = False

            ' Scans the whole second set; colFound records whether any element is the same
            ' instance as c1.
            For Each c2 As DataColumn In compareSet
                If c1 Is c2 Then
                    colFound = True
                End If
            Next

            If colFound = False Then
                Return False
            End If
        Next

        Return True
    End Function


#End Region 'PUBLIC INSTANCE METHODS

End Class
