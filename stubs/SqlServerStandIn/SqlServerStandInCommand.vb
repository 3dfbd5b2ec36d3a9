' Stand-in for SQL Server's client provider over MariaDB: a command that rewrites its T-SQL at execution time and
' hands it on to MySqlConnector.
' Return codes: MariaDB procedures have none, so a procedure gives SQL Server's RETURN n through an OUT parameter
' named RETURN_VALUE, declared last (INFORMATION_SCHEMA.PARAMETERS does not show it); the command's ReturnValue
' parameter gets its value, or 0 (success) when the procedure has no such parameter or leaves it NULL.
Imports System.Data.Common
Imports MySqlConnector

Public Class SqlServerStandInCommand
    Inherits DbCommand

    Private ReadOnly Inner As New MySqlCommand
    Private _connection As SqlServerStandInConnection
    Private _transaction As DbTransaction

    Public Overrides Property CommandText As String
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Inner.CommandType
        End Get
        Set(value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(value As DbConnection)
            _connection = value
            Inner.Connection = _connection?.Inner
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _transaction
        End Get
        Set(value As DbTransaction)
            _transaction = value
            Inner.Transaction = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Run(Function() Inner.ExecuteReader(behavior))
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Run(Function() Inner.ExecuteNonQuery())
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Run(Function() Inner.ExecuteScalar())
    End Function

    ' Each procedure call gets an output parameter RETURN_VALUE (MySqlConnector leaves it out when the procedure has
    ' none) that gives the ReturnValue parameter its value. MySqlExceptions come back as SqlServerStandInException
    ' with SQL Server's error number.
    Private Function Run(Of T)(execute As Func(Of T)) As T
        Dim all = Inner.Parameters.Cast(Of MySqlParameter).ToArray()
        Dim returns = all.Where(Function(p) p.Direction = ParameterDirection.ReturnValue).ToArray()
        For Each p In returns
            Inner.Parameters.Remove(p)
        Next
        Dim returnCode As New MySqlParameter("@RETURN_VALUE", DBNull.Value) With {.Direction = ParameterDirection.Output}
        If CommandType = CommandType.StoredProcedure Then Inner.Parameters.Add(returnCode)
        Inner.CommandText = TSqlRewriter.Rewrite(CommandText, AddressOf ProcedureParameters)
        Try
            Dim result = execute()
            For Each p In returns
                p.Value = If(IsDBNull(returnCode.Value), 0, returnCode.Value)
            Next
            Return result
        Catch ex As MySqlException
            Throw New SqlServerStandInException(ex)
        Finally
            Inner.Parameters.Clear()
            Inner.Parameters.AddRange(all)
        End Try
    End Function

    ' The parameters ({name, mode}) of a procedure of the connection's database in declared order, for EXEC.
    Private Function ProcedureParameters(name As String) As List(Of String())
        Dim list As New List(Of String())
        Using command As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE FROM INFORMATION_SCHEMA.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE()" &
                                          " AND SPECIFIC_NAME = @name AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", Inner.Connection, Inner.Transaction)
            command.Parameters.AddWithValue("@name", name)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    list.Add({reader.GetString(0), reader.GetString(1)})
                End While
            End Using
        End Using
        Return list
    End Function
End Class
