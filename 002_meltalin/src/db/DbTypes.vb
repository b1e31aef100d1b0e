' Database enums and row contracts for the data layer: sort direction, provider choice and SQL
' value kinds. IDataRowRecord reads and writes a row by column name or index, and IDataRow adds
' row versions, edit control and null checks. IDataRowTester accepts or rejects a row.
Namespace db
Public Enum EDBAscending As Integer
    ASC = 0
    DESC = 1
End Enum

Public Enum EDataBaseProvider As Integer
    OleDb = 0
    MSSql = 1
    ''' <summary>
    ''' SqlClient aliases MSSql, so both equal 1 and a stored value cannot say which name was
    ''' written.
    ''' </summary>
    SqlClient = MSSql
End Enum

Public Enum ESQLVarType As Byte
    vtNotSet = 0
    vtVariant = 1
    vtString = 2
    vtInteger = 3
    vtBoolean = 4
    vtDouble = 5
    vtDateTime = 6
    vtBinary = 7
    vtDBNull = 8
    vtLong = 9
    ''' <summary>Bytes written as text by CVert.ToAlphaNumeric.</summary>
    vtAlphaNumeric = 10
    ''' <summary>The value is passed on as it is.</summary>
    vtUnknown = 11
    ''' <summary>
    ''' The SQL_ names alias vt members, e.g. SQL_VARCHAR = vtString = 2, so the same byte serves
    ''' both naming schemes.
    ''' </summary>
    SQL_VARCHAR = vtString
    SQL_INTEGER = vtInteger
    SQL_DATE = vtDateTime
    SQL_BINARY = vtBinary
End Enum

Public Interface IDataRow
    Inherits IDataRowRecord

    ''' <summary>
    ''' Overloads adds DataColumn-based and version-based indexers next to the name and index ones
    ''' inherited from IDataRowRecord.
    ''' </summary>
    Overloads Default Property Item(ByVal Column As DataColumn) As Object
    Overloads Default ReadOnly Property Item(ByVal Column As String, ByVal Version As DataRowVersion) As Object
    Overloads Default ReadOnly Property Item(ByVal Index As Integer, ByVal Version As DataRowVersion) As Object
    Overloads Default ReadOnly Property Item(ByVal Column As DataColumn, ByVal Version As DataRowVersion) As Object
    Sub BeginEdit()
    Sub EndEdit()
    Sub AcceptChanges()
    Sub RejectChanges()
    Sub CancelEdit()
    Function HasVersion(ByVal Version As DataRowVersion) As Boolean
    Function IsNull(ByVal Column As String) As Boolean
    Function IsNull(ByVal Index As Integer) As Boolean
    Function IsNull(ByVal Column As DataColumn) As Boolean
    Function IsNull(ByVal Column As DataColumn, ByVal Version As DataRowVersion) As Boolean
    ReadOnly Property RowState As DataRowState
    ReadOnly Property Table As DataTable
    Property ItemArray As Object()
    Sub Dispose()
End Interface

Public Interface IDataRowRecord
    Default Property Item(ByVal Column As String) As Object
    Default Property Item(ByVal Index As Integer) As Object
    Function GetColumnIndex(ByVal Column As String) As Integer
    Sub Update()
    Sub Delete()
End Interface

Public Interface IDataRowTester
    Function Test(ByVal Row As IDataRowRecord) As Boolean
End Interface
End Namespace
