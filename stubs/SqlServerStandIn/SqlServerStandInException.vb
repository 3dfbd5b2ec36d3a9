' Stand-in for SQL Server's client provider over MariaDB: a MariaDB error carrying SQL Server's error number.
Imports System.Data.Common
Imports MySqlConnector

Public Class SqlServerStandInException
    Inherits DbException

    Public ReadOnly Property Number As Integer

    Friend Sub New(ex As MySqlException)
        MyBase.New(ex.Message, ex)
        Select Case ex.Number
            Case 1451, 1452 : Number = 547   ' foreign key
            Case 1062 : Number = 2627        ' duplicate key
            Case Else : Number = ex.Number
        End Select
    End Sub
End Class
