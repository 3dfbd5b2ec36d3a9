' Stand-in for SQL Server's client provider over MariaDB: a command that rewrites its T-SQL at execution time and
' hands it on to MySqlConnector.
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

    ' MariaDB procedures have no return code: the ReturnValue parameter stays out of the call and gets SQL Server's
    ' 0 for success. MySqlExceptions come back as SqlServerStandInException with SQL Server's error number.
    Private Function Run(Of T)(execute As Func(Of T)) As T
        Dim all = Inner.Parameters.Cast(Of MySqlParameter).ToArray()
        Dim returns = all.Where(Function(p) p.Direction = ParameterDirection.ReturnValue).ToArray()
        For Each p In returns
            Inner.Parameters.Remove(p)
        Next
        Inner.CommandText = TSqlRewriter.Rewrite(CommandText)
        Try
            Dim result = execute()
            For Each p In returns
                p.Value = 0
            Next
            Return result
        Catch ex As MySqlException
            Throw New SqlServerStandInException(ex)
        Finally
            If returns.Length > 0 Then
                Inner.Parameters.Clear()
                Inner.Parameters.AddRange(all)
            End If
        End Try
    End Function
End Class
