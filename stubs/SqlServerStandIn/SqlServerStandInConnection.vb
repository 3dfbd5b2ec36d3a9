' Stand-in for SQL Server's client provider over MariaDB: a connection handing on to MySqlConnector.
Imports System.Data.Common
Imports MySqlConnector

''' <summary>
''' Runs shared key tests against tblBoKey, tblBoIdent and tblConfigure through one engine. It
''' covers how BusinessObject produces primary keys in the standard, alphanumeric and fill-gaps
''' modes, and the used and buffered code lists that stop a code being given twice. It also covers
''' capturing a SQL identity and stored procedures bound to insert, read, update and delete. Codes
''' empties tblBoKey before seeding it, so each expectation follows from the rows it writes. Dispose
''' deletes what the tests added and removes the head-office flag.
''' </summary>
Public Class SqlServerStandInConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New MySqlConnection

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' The transaction comes from MySqlConnector, so its Connection is the inner
        ' MySqlConnection rather than this object, unlike SqlTransaction.
        Return Inner.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerStandInCommand With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
