' Stand-in for SQL Server's client provider over MariaDB: the factory that DbProviderFactories hands out.
Imports System.Data.Common
Imports MySqlConnector

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerStandInConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New SqlServerStandInCommand
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New MySqlParameter
    End Function
End Class
