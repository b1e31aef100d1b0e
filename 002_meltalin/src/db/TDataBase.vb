Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace db
''' <summary>
''' Holds one connection string and provider choice and hands out ADO.NET objects (connections,
''' commands, data adapters, command builders) of the matching OleDb or SqlClient type, so callers
''' can work through the IDb interfaces; the data methods further down forward to DBGlobal and pass
''' this instance along.
''' </summary>
Public Class TDataBase

#Region "Con String und Provider"
    Public ReadOnly Property ConnectionString As String
    ''' <summary>
    ''' Read by InitCommand when a command is created, so changing it affects only commands made
    ''' afterwards; ADO.NET measures CommandTimeout in seconds.
    ''' </summary>
    Public Property CommandTimeout As Integer = 30
    Public ReadOnly Property DataBaseProvider As EDataBaseProvider

    Sub New(ByVal ConnectionString As String, ByVal DataBaseProvider As EDataBaseProvider)
        ' The provider is checked by CheckEnum before either property is set, so a failed check
        ' leaves no half-built instance.
        If Not CheckEnum(DataBaseProvider) Then Throw New Exception("TDataBase.New(): Ungültiges EDataBaseProvider")
        Me.DataBaseProvider = DataBaseProvider
        Me.ConnectionString = ConnectionString
    End Sub
#End Region

#Region "Connection"
    ''' <summary>
    ''' Returns a connection that is already open; the caller owns it and can pass it back to
    ''' FreeConnection, which closes and disposes it.
    ''' </summary>
    Function CreateConection() As IDbConnection
        Dim Connection As IDbConnection
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                Connection = New OleDbConnection(ConnectionString)
            Case EDataBaseProvider.SqlClient
                Connection = New SqlConnection(ConnectionString)
        End Select
        ' Opening happens here, so a bad connection string or an unreachable server raises its
        ' error from this call rather than later.
        Connection.Open()
        Return Connection
    End Function

    Sub FreeConnection(ByVal DBConnection As IDbConnection)
        DBConnection.Close()
        DBConnection.Dispose()
        DBConnection = Nothing
    End Sub
#End Region

#Region "Command"
    ''' <summary>
    ''' All four CreateCommand overloads follow the provider command constructors (text only; text
    ''' and connection; text, connection and transaction; empty), and each goes through InitCommand
    ''' to pick up CommandTimeout.
    ''' </summary>
    Function CreateCommand(ByVal cmdText As String) As IDbCommand
        Dim cmd As IDbCommand
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                cmd = InitCommand(New OleDbCommand(cmdText))
            Case EDataBaseProvider.SqlClient
                cmd = InitCommand(New SqlCommand(cmdText))
        End Select
        Return cmd
    End Function

    Function CreateCommand(ByVal cmdText As String, ByVal Connection As IDbConnection) As IDbCommand
        Dim cmd As IDbCommand
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ' The connection must come from the same provider, for example from
                ' CreateConection on this instance; DirectCast throws InvalidCastException for a
                ' connection of the other provider's type.
                cmd = InitCommand(New OleDbCommand(cmdText, DirectCast(Connection, OleDbConnection)))
            Case EDataBaseProvider.SqlClient
                cmd = InitCommand(New SqlCommand(cmdText, DirectCast(Connection, SqlConnection)))
        End Select
        Return cmd
    End Function

    Function CreateCommand(ByVal cmdText As String, ByVal Connection As IDbConnection, ByVal Transaction As IDbTransaction) As IDbCommand
        Dim cmd As IDbCommand
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ' The transaction is cast the same way as the connection, so it must also be the
                ' provider's own transaction type.
                cmd = InitCommand(New OleDbCommand(cmdText, DirectCast(Connection, OleDbConnection), DirectCast(Transaction, OleDbTransaction)))
            Case EDataBaseProvider.SqlClient
                cmd = InitCommand(New SqlCommand(cmdText, DirectCast(Connection, SqlConnection), DirectCast(Transaction, SqlTransaction)))
        End Select
        Return cmd
    End Function

    Function CreateCommand() As IDbCommand
        Dim cmd As IDbCommand
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                cmd = InitCommand(New OleDbCommand())
            Case EDataBaseProvider.SqlClient
                cmd = InitCommand(New SqlCommand())
        End Select
        Return cmd
    End Function

    ''' <summary>
    ''' Every CreateCommand overload uses this, so each new command starts with the instance's
    ''' current CommandTimeout.
    ''' </summary>
    Private Function InitCommand(ByVal cmd As IDbCommand) As IDbCommand
        cmd.CommandTimeout = CommandTimeout
        Return cmd
    End Function

    ''' <summary>
    ''' Disposes only the command; a connection the command refers to stays open and is freed
    ''' separately through FreeConnection.
    ''' </summary>
    Sub FreeCommand(ByVal Command As IDbCommand)
        Command.Dispose()
        Command = Nothing
    End Sub
#End Region

#Region "DataAdapter"
    ''' <summary>
    ''' The same provider rule as for commands applies: the select command must be the matching
    ''' OleDbCommand or SqlCommand.
    ''' </summary>
    Function CreateDataAdapter(ByVal selectCommand As IDbCommand) As DbDataAdapter
        Dim ret As DbDataAdapter
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbDataAdapter(DirectCast(selectCommand, OleDbCommand))
            Case EDataBaseProvider.SqlClient
                ret = New SqlDataAdapter(DirectCast(selectCommand, SqlCommand))
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' This overload gets a connection string instead of a connection, so the adapter builds its
    ''' own connection from it.
    ''' </summary>
    Function CreateDataAdapter(ByVal selectCommandText As String, ByVal selectConnectionString As String) As DbDataAdapter
        Dim ret As DbDataAdapter
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbDataAdapter(selectCommandText, selectConnectionString)
            Case EDataBaseProvider.SqlClient
                ret = New SqlDataAdapter(selectCommandText, selectConnectionString)
        End Select
        Return ret
    End Function

    Function CreateDataAdapter(ByVal selectCommandText As String, ByVal selectConnection As IDbConnection) As DbDataAdapter
        Dim ret As DbDataAdapter
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbDataAdapter(selectCommandText, DirectCast(selectConnection, OleDbConnection))
            Case EDataBaseProvider.SqlClient
                ret = New SqlDataAdapter(selectCommandText, DirectCast(selectConnection, SqlConnection))
        End Select
        Return ret
    End Function

    Function CreateDataAdapter() As DbDataAdapter
        Dim ret As DbDataAdapter
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbDataAdapter
            Case EDataBaseProvider.SqlClient
                ret = New SqlDataAdapter
        End Select
        Return ret
    End Function

    Sub FreeDataAdapter(ByVal DataAdapter As DbDataAdapter)
        DataAdapter.Dispose()
        DataAdapter = Nothing
    End Sub
#End Region

#Region "DataReader"

#End Region

#Region "Command Builder"
    ''' <summary>
    ''' Declared without a return type, so the result is Object: an OleDbCommandBuilder or
    ''' SqlCommandBuilder that callers must cast; the adapter passed in must be the provider's
    ''' concrete adapter, such as one from CreateDataAdapter.
    ''' </summary>
    Function CreateCommandBuilder(ByVal DataAdapter As IDataAdapter)
        Dim ret
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbCommandBuilder(DirectCast(DataAdapter, OleDbDataAdapter))
            Case EDataBaseProvider.SqlClient
                ret = New SqlCommandBuilder(DirectCast(DataAdapter, SqlDataAdapter))
        End Select
        Return ret
    End Function

    Function CreateCommandBuilder()
        Dim ret
        Select Case DataBaseProvider
            Case EDataBaseProvider.OleDb
                ret = New OleDbCommandBuilder()
            Case EDataBaseProvider.SqlClient
                ret = New SqlCommandBuilder()
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' CommandBuilder is untyped, so Dispose is bound late at run time; any exception from that
    ''' call, including a Nothing argument, is caught and discarded.
    ''' </summary>
    Sub FreeCommandBuilder(ByVal CommandBuilder)
        Try
            CommandBuilder.Dispose()
        Catch

        End Try
    End Sub
#End Region 

#Region "Data"

    ''' <summary>
    ''' Only the single-string form passes the extra True to DBGlobal.ExecSQL; the list form passes
    ''' none, and these data methods all forward to DBGlobal with this instance as the database.
    ''' </summary>
    Public Function ExecSQL(ByVal SQL As String) As Integer
        Return DBGlobal.ExecSQL(Me, SQL, True)
    End Function

    Public Function ExecSQL(ByVal SQL As TStringList) As Integer
        Return DBGlobal.ExecSQL(Me, SQL)
    End Function

    Public Function getDBValue(ByVal SQL As String) As Object
        Return DBGlobal.getDBValue(Me, SQL)
    End Function

    Public Function getDBValues(ByVal SQL As String) As Object()
        Return DBGlobal.getDBValues(Me, SQL)
    End Function

    Public Function InsertIntoDB(ByVal Table As String, ByVal DBParamList As TDBParamList) As Boolean
        Return DBGlobal.InsertIntoDB(Me, Table, DBParamList)
    End Function

    Public Function LoadDataRow(ByVal SqlCommand As String, Optional ByVal TableName As String = "") As DataRow
        Return DBGlobal.LoadDataRow(Me, SqlCommand, TableName)
    End Function

    ''' <summary>
    ''' Unlike the other data methods, these overloads and the Exists pair pass only the schema
    ''' table and key to DBGlobal, not this instance; the Object form takes one key value and the
    ''' Object() form an array of them.
    ''' </summary>
    Function LoadDataRow(ByVal SchemaTable As TDataTable, ByVal Index As Object) As DataRow
        Return DBGlobal.LoadDataRow(SchemaTable, Index)
    End Function

    Function LoadDataRow(ByVal SchemaTable As TDataTable, ByVal Index() As Object) As DataRow
        Return DBGlobal.LoadDataRow(SchemaTable, Index)
    End Function

    Public Function GetTableSchema(ByVal Table As String) As TDataTable
        Return DBGlobal.GetTableSchema(Me, Table)
    End Function

    Public Function GetQuerySchema(ByVal SqlCommand As String) As TDataTable
        Return DBGlobal.GetQuerySchema(Me, SqlCommand)
    End Function

    Function Exists(ByVal SchemaTable As TDataTable, ByVal Index As Object) As Boolean
        Return DBGlobal.Exists(SchemaTable, Index)
    End Function

    Function Exists(ByVal SchemaTable As TDataTable, ByVal Index() As Object) As Boolean
        Return DBGlobal.Exists(SchemaTable, Index)
    End Function

    Public Sub UpdateDataRow(ByVal Row As DataRow)
        DBGlobal.UpdateDataRow(Row)
    End Sub

    Public Sub UpdateDataRow(ByVal Row As DataRow, ByVal SchemaTable As DataTable)
        DBGlobal.UpdateDataRow(Row, SchemaTable)
    End Sub

    ''' <summary>
    ''' Row.Delete changes only the in-memory DataRow; the UpdateDataRow call that follows is what
    ''' hands the change to DBGlobal.
    ''' </summary>
    Public Sub DeleteDataRow(ByVal Row As DataRow)
        Row.Delete()
        UpdateDataRow(Row)
    End Sub

    Public Sub DeleteDataRow(ByVal Row As DataRow, ByVal SchemaTable As DataTable)
        Row.Delete()
        UpdateDataRow(Row, SchemaTable)
    End Sub
#End Region 


#Region "Log"
    ''' <summary>
    ''' Optional; while it is Nothing, both log methods return at once and nothing is written.
    ''' </summary>
    Public Property LogFile As TLogFile

    Friend Sub WriteLineToLogFile(ByVal Connection As IDbConnection, ByVal Value As String)
        If LogFile Is Nothing Then Exit Sub
        ' Each line is tagged with the connection object's hash code, so lines written for the
        ' same connection share a prefix such as "Connection 4711: ".
        LogFile.WriteLine("Connection " & DirectCast(Connection, Object).GetHashCode & ": " & Value)
    End Sub

    Friend Sub WriteToLogFile(ByVal Value As String)
        If LogFile Is Nothing Then Exit Sub
        ' Unlike WriteLineToLogFile, the text is written as given, with no connection prefix and
        ' no line end added here.
        LogFile.Write(Value)
    End Sub

#End Region

End Class
End Namespace
