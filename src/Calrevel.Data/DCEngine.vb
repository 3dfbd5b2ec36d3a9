Imports System.Data.Common
Imports System.Globalization

Namespace Global.Calrevel.Data

    ''' <summary>
    ''' Database access over ADO.NET. The connect string is the ADO form that Config builds
    ''' ("Provider=…;Server=…;Database=…;UID=…;PWD=…;"): SQL Server's OLE DB providers mean
    ''' System.Data.SqlClient, any other Provider is the invariant name of a registered provider.
    ''' A new engine takes it from the configuration of its AppId (UseINI) until given one.
    ''' Errors are logged to the DCEngine log and reported through DBErrorType and DBErrorNumbers.
    ''' </summary>
    Public Class DCEngine
        Implements IDisposable

        ''' <summary>
        ''' Runs SQL text and stored procedures over one lazily opened ADO.NET connection, returning
        ''' rows as DCList tables, single values, a forward-only reader or the engine's own current
        ''' result set. Every public call goes through CreateCommand, which opens the connection on
        ''' first use and attaches any open transaction, so statements issued between
        ''' BeginTransaction and CommitTransaction or RollBackTransaction run inside it. Each call
        ''' clears the error state first, and on an exception SetError records DBErrorType and
        ''' DBErrorNumbers and logs the message and SQL, while the method returns False or Nothing
        ''' instead of throwing. Changing the connect string or the ConnectionInfo closes the
        ''' connection, so the next call reopens it with the new settings.
        ''' </summary>
        Private Const LOG_NAME As String = "DCEngine"

        Private m_connection As DbConnection
        Private m_transaction As DbTransaction
        Private m_results As DCList
        Private ReadOnly m_execBuffer As New List(Of String)
        Private m_strConnectionString As String = ""

        Public Property AppId As String = ""
        Public Property UseINI As Boolean = True
        Public Property DBErrorType As DBErrorType = DBErrorType.NONE
        Public Property DBErrorNumbers As New List(Of Integer)

        ''' <summary>
        ''' Read lazily: with UseINI and nothing cached, the connect string is fetched from the
        ''' configuration of AppId once and kept until set again or reset by SetConnectionInfo.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                If UseINI AndAlso m_strConnectionString = "" Then
                    m_strConnectionString = Config.Invoke(New Object() {"GetADOConnectString", AppId})
                End If
                Return m_strConnectionString
            End Get
            Set(ByVal value As String)
                ' Closing first makes the next GetConnection open with the new string rather than
                ' keep using the old connection.
                CloseConnection()
                m_strConnectionString = value
            End Set
        End Property

        Public Sub SetConnectionInfo(ByVal info As ConnectionInfo)
            CloseConnection()
            AppId = info.AppId
            UseINI = info.UseINI
            ' With UseINI the cached string is emptied so the getter reads the configuration of
            ' the new AppId on next use.
            m_strConnectionString = If(info.UseINI, "", info.ConnectionString)
        End Sub

        ''' <summary>The Server part of the connect string.</summary>
        Public ReadOnly Property ServerName As String
            Get
                ' For "Provider=SQLOLEDB;Server=db1;Database=x;" the part " Server=db1" gives
                ' "db1"; a string with no Server part gives "".
                For Each part As String In ConnectionString.Split(";"c)
                    If part.Trim.StartsWith("Server=", StringComparison.OrdinalIgnoreCase) Then Return part.Substring(part.IndexOf("="c) + 1).Trim
                Next
                Return ""
            End Get
        End Property

#Region " Connection "

        Private Function GetConnection() As DbConnection
            If m_connection Is Nothing Then
                Dim provider As String = ""
                Dim rest As New Text.StringBuilder
                ' Splits off the Provider part and passes all other non-blank parts on, so
                ' "Provider=SQLOLEDB;Server=s;Database=d;" becomes provider "SQLOLEDB" and
                ' connection string "Server=s;Database=d;".
                For Each part As String In ConnectionString.Split(";"c)
                    If part.Trim.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                        provider = part.Substring(part.IndexOf("="c) + 1).Trim
                    ElseIf part.Trim <> "" Then
                        rest.Append(part).Append(";")
                    End If
                Next
                Dim upper As String = provider.ToUpperInvariant
                ' No Provider at all, or any of SQL Server's OLE DB providers, maps to SqlClient;
                ' anything else must be a registered provider invariant name or GetFactory throws.
                If upper = "" OrElse upper.StartsWith("SQLOLEDB") OrElse upper.StartsWith("SQLNCLI") OrElse upper.StartsWith("MSOLEDBSQL") Then
                    provider = "System.Data.SqlClient"
                End If
                Dim connection As DbConnection = DbProviderFactories.GetFactory(provider).CreateConnection()
                connection.ConnectionString = rest.ToString
                connection.Open()
                ' Stored only after Open succeeds, so a failed open leaves m_connection Nothing
                ' and SetError classifies the failure as CONNECTION_ERROR.
                m_connection = connection
            End If
            Return m_connection
        End Function

        Private Sub CloseConnection()
            If m_connection IsNot Nothing Then
                m_connection.Dispose()
                m_connection = Nothing
                ' The transaction belongs to the disposed connection, so it is dropped too and
                ' later commands do not reference it.
                m_transaction = Nothing
            End If
        End Sub

        Private Function CreateCommand(ByVal sql As String) As DbCommand
            Dim command As DbCommand = GetConnection().CreateCommand()
            command.CommandText = sql
            ' Binding the current transaction to every command keeps statements issued during a
            ' transaction inside it; Nothing outside one.
            command.Transaction = m_transaction
            Return command
        End Function

        Private Sub ClearError()
            DBErrorType = DBErrorType.NONE
            ' A new list rather than Clear, so a list a caller took from DBErrorNumbers earlier
            ' keeps the numbers it had.
            DBErrorNumbers = New List(Of Integer)
        End Sub

        ''' <summary>Records and logs a failure; SQL Server's error numbers pick the error type.</summary>
        Private Sub SetError(ByVal ex As Exception, ByVal sql As String)
            DBErrorNumbers = New List(Of Integer)
            If TypeOf ex Is DbException Then
                Try
                    ' The Number property is read late-bound so any provider exception that has
                    ' one works; when it is absent the late-bound call throws and the generic
                    ' ErrorCode is used.
                    DBErrorNumbers.Add(CInt(CObj(ex).Number))
                Catch
                    DBErrorNumbers.Add(CType(ex, DbException).ErrorCode)
                End Try
            End If
            ' Order matters: no open connection wins over any number, then 547 gives
            ' FK_CONSTRAINT, 2627 or 2601 DUPLICATE_KEY, anything else SQL_ERROR.
            If m_connection Is Nothing Then
                DBErrorType = DBErrorType.CONNECTION_ERROR
            ElseIf DBErrorNumbers.Contains(547) Then
                DBErrorType = DBErrorType.FK_CONSTRAINT
            ElseIf DBErrorNumbers.Contains(2627) OrElse DBErrorNumbers.Contains(2601) Then
                DBErrorType = DBErrorType.DUPLICATE_KEY
            Else
                DBErrorType = DBErrorType.SQL_ERROR
            End If
            ' A failure to log is swallowed so error reporting never turns into an exception for
            ' the caller.
            Try
                Config.LogMessage(LOG_NAME, ex.Message & " SQL: " & sql)
            Catch
            End Try
        End Sub

#End Region

#Region " Queries "

        Private Function Fill(ByVal command As DbCommand) As DCList
            ' The whole result is buffered into a DataTable before the reader is closed, so the
            ' returned DCList does not hold the connection.
            Using reader As DbDataReader = command.ExecuteReader()
                Dim table As New DataTable
                Call New ReaderAdapter().FillTable(table, reader)
                Return New DCList(table)
            End Using
        End Function

        ''' <summary>
        ''' Fills as a data adapter does, with column names and types only (DataTable.Load would add the
        ''' source's NOT NULL, key and read-only rules, and callers add rows of their own to the table).
        ''' </summary>
        Private Class ReaderAdapter
            Inherits DataAdapter

            Public Sub FillTable(ByVal table As DataTable, ByVal reader As IDataReader)
                ' DataAdapter.Fill taking a data reader is protected, which is why this nested
                ' subclass exists to call it.
                Fill(table, reader)
            End Sub
        End Class

        Public Function GetList(ByVal sql As String, ByRef list As DCList) As Boolean
            Return FillList(Function() CreateCommand(sql), sql, list)
        End Function

        Public Function GetList(ByVal procedureName As String, ByVal params As DCProcedureParam(), ByRef list As DCList) As Boolean
            Return FillList(Function() CreateProcedureCommand(procedureName, params), procedureName, list)
        End Function

        ''' <summary>
        ''' The command is built inside the Try through the delegate, so a connection failure while
        ''' creating it is caught and recorded like a query error; on failure list is left as it
        ''' was.
        ''' </summary>
        Private Function FillList(ByVal createCommand As Func(Of DbCommand), ByVal text As String, ByRef list As DCList) As Boolean
            ClearError()
            Try
                Using command As DbCommand = createCommand()
                    list = Fill(command)
                End Using
                Return True
            Catch ex As Exception
                SetError(ex, text)
                Return False
            End Try
        End Function

        ''' <summary>The first column of the first row; Nothing when there is no row or the query fails.</summary>
        Public Function GetValue(ByVal sql As String) As Object
            Dim list As DCList = Nothing
            ' OrElse keeps MoveNext from running on a list that a failed GetList left Nothing; an
            ' empty result also gives Nothing.
            If Not GetList(sql, list) OrElse Not list.MoveNext Then Return Nothing
            Return list.FieldValue(0)
        End Function

        Public Function GetValue(ByVal table As String, ByVal fields As String, ByVal where As String) As Object
            Return GetValue(SelectSql(table, fields, where))
        End Function

        Public Function GetValueNoNull(ByVal sql As String, ByVal defaultValue As Object) As Object
            Dim value As Object = GetValue(sql)
            ' Both a missing row and a NULL first column give defaultValue.
            Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value)
        End Function

        Public Function GetValueNoNull(ByVal table As String, ByVal fields As String, ByVal where As String, ByVal defaultValue As Object) As Object
            Return GetValueNoNull(SelectSql(table, fields, where), defaultValue)
        End Function

        ''' <summary>SELECT fields FROM table, with the where clause given bare or starting with WHERE.</summary>
        Private Shared Function SelectSql(ByVal table As String, ByVal fields As String, ByVal where As String) As String
            ' For table "tblCinema", fields "Cinema_strName" and where "Cinema_strCode = '0001'"
            ' this builds "SELECT Cinema_strName FROM tblCinema WHERE Cinema_strCode = '0001'"; a
            ' where already starting with "WHERE " is appended as it is, and a blank one adds no
            ' clause.
            Dim sql As String = "SELECT " & fields & " FROM " & table
            If where.Trim <> "" Then
                sql &= If(where.Trim.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase), " ", " WHERE ") & where
            End If
            Return sql
        End Function

        Public Function OpenReader(ByVal sql As String) As IDCDataReader
            ClearError()
            Try
                ' The reader stays open on the shared connection until the caller disposes it;
                ' disposing it disposes both the reader and its command.
                Return New DataReader(CreateCommand(sql))
            Catch ex As Exception
                SetError(ex, sql)
                Return Nothing
            End Try
        End Function

        Private Class DataReader
            Implements IDCDataReader

            Private ReadOnly m_command As DbCommand
            Private ReadOnly m_reader As DbDataReader

            Public Sub New(ByVal command As DbCommand)
                m_command = command
                ' Executed in the constructor so a failing query throws into OpenReader's Catch
                ' and is recorded there.
                m_reader = command.ExecuteReader()
            End Sub

            Public Function Read() As Boolean Implements IDCDataReader.Read
                Return m_reader.Read()
            End Function

            Public Function GetString(ByVal index As Integer) As String Implements IDCDataReader.GetString
                ' A NULL converts to an empty string; numbers and dates use invariant formatting.
                Return Convert.ToString(m_reader.GetValue(index), CultureInfo.InvariantCulture)
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                m_reader.Dispose()
                m_command.Dispose()
            End Sub
        End Class

#End Region

#Region " Result set "

        Public Function OpenResultSet(ByVal sql As String) As Boolean
            ' The previous result set is disposed first, so after a failed query m_results is
            ' Nothing and ResultsCount returns 0.
            ResultsClear()
            Return GetList(sql, m_results)
        End Function

        Public Function ResultsMoveFirstRow() As Boolean
            If m_results Is Nothing Then Return False
            ' Rewinds to before the first row and steps onto it, returning False for an empty or
            ' missing result set.
            m_results.ResetPointer()
            Return m_results.MoveNext
        End Function

        Public Function ResultsMoveNextRow() As Boolean
            Return m_results IsNot Nothing AndAlso m_results.MoveNext
        End Function

        Public Function ResultsValue(ByVal field As Object) As Object
            ' Valid only after a Move call returned True; the field is a column name or index.
            Return m_results.FieldValue(field)
        End Function

        ''' <summary>A NULL gives defaultValue, or when none is given the empty value of the column's type: 0 for a number, else "".</summary>
        Public Function ResultsValueNoNull(ByVal field As Object, Optional ByVal defaultValue As Object = Nothing) As Object
            If defaultValue Is Nothing Then
                ' The column is looked up by name for a String field, else by index, to decide the
                ' default from its data type.
                Dim code As TypeCode = Type.GetTypeCode(If(TypeOf field Is String, m_results.DataTable.Columns(CStr(field)), m_results.DataTable.Columns(CInt(field))).DataType)
                ' TypeCode SByte through Decimal covers the integer types, Single, Double and
                ' Decimal, so a NULL Int32 column gives 0 while a NULL Boolean, Char, Date or text
                ' column gives "".
                defaultValue = If(code >= TypeCode.SByte AndAlso code <= TypeCode.Decimal, CObj(0), "")
            End If
            Return m_results.FieldValueNoNull(field, defaultValue)
        End Function

        Public Function ResultsNumCols() As Integer
            Return If(m_results Is Nothing, 0, m_results.DataTable.Columns.Count)
        End Function

        Public Function ResultsColName(ByVal index As Integer) As String
            Return m_results.DataTable.Columns(index).ColumnName
        End Function

        Public Function ResultsCount() As Integer
            Return If(m_results Is Nothing, 0, m_results.RowCount)
        End Function

        Public Sub ResultsClear()
            If m_results IsNot Nothing Then m_results.Dispose()
            m_results = Nothing
        End Sub

#End Region

#Region " Execution "

        ''' <summary>
        ''' Runs a statement; with minRowsAffected set, fewer affected rows than that count as a failure.
        ''' </summary>
        Public Function Exec(ByVal sql As String, Optional ByVal minRowsAffected As Integer = 0) As Boolean
            ClearError()
            Try
                Using command As DbCommand = CreateCommand(sql)
                    ' With minRowsAffected 1, an UPDATE that matches no rows returns False yet
                    ' leaves DBErrorType at NONE, since nothing threw.
                    Return command.ExecuteNonQuery() >= minRowsAffected
                End Using
            Catch ex As Exception
                SetError(ex, sql)
                Return False
            End Try
        End Function

        Public Sub ExecBufferClear()
            m_execBuffer.Clear()
        End Sub

        Public Function ExecBufferAdd(ByVal sql As String) As Boolean
            m_execBuffer.Add(sql)
            ' Only queues the text, so the result is always True; errors show up when ExecBuffer
            ' runs.
            Return True
        End Function

        ''' <summary>Runs the buffered statements in one transaction and clears the buffer.</summary>
        Public Function ExecBuffer() As Boolean
            Dim statements As New List(Of String)(m_execBuffer)
            ' The buffer is emptied before running, so it is empty afterwards whether the batch
            ' commits or rolls back.
            m_execBuffer.Clear()
            If Not BeginTransaction() Then Return False
            For Each sql As String In statements
                ' Exec clears the error state per statement, so after a rollback DBErrorType and
                ' DBErrorNumbers describe the statement that failed.
                If Not Exec(sql) Then
                    RollBackTransaction()
                    Return False
                End If
            Next
            Return CommitTransaction()
        End Function

        Private Function CreateProcedureCommand(ByVal procedureName As String, ByVal params As DCProcedureParam()) As DbCommand
            Dim command As DbCommand = CreateCommand(procedureName)
            command.CommandType = CommandType.StoredProcedure
            If params IsNot Nothing Then
                For Each param As DCProcedureParam In params
                    ' Nothing entries in params are skipped here and again when output values are
                    ' copied back in ExecSP.
                    If param Is Nothing Then Continue For
                    Dim dbParam As DbParameter = command.CreateParameter()
                    dbParam.ParameterName = param.Name
                    dbParam.Value = If(param.Value, DBNull.Value)
                    ' Every parameter is InputOutput so ExecSP can copy any value the procedure
                    ' sets back into params.
                    dbParam.Direction = ParameterDirection.InputOutput
                    command.Parameters.Add(dbParam)
                Next
            End If
            Return command
        End Function

        ''' <summary>
        ''' Runs a stored procedure; returnCode is its return value and output values are written
        ''' back into params.
        ''' </summary>
        Public Function ExecSP(ByVal procedureName As String, ByVal params As DCProcedureParam(), ByRef returnCode As Integer) As Boolean
            ClearError()
            Try
                Using command As DbCommand = CreateProcedureCommand(procedureName, params)
                    ' The return value parameter is added after the caller's parameters and read
                    ' after execution; a NULL or missing value gives returnCode 0.
                    Dim returnParam As DbParameter = command.CreateParameter()
                    returnParam.ParameterName = "@RETURN_VALUE"
                    returnParam.DbType = DbType.Int32
                    returnParam.Direction = ParameterDirection.ReturnValue
                    command.Parameters.Add(returnParam)
                    command.ExecuteNonQuery()
                    returnCode = CInt(If(IsDBNull(returnParam.Value) OrElse returnParam.Value Is Nothing, 0, returnParam.Value))
                    If params IsNot Nothing Then
                        For Each param As DCProcedureParam In params
                            ' Output values are matched back to params by name through the
                            ' command's parameter collection.
                            If param IsNot Nothing Then param.Value = command.Parameters(param.Name).Value
                        Next
                    End If
                End Using
                Return True
            Catch ex As Exception
                SetError(ex, procedureName)
                Return False
            End Try
        End Function

        Public Function BeginTransaction() As Boolean
            ClearError()
            Try
                ' Opens the connection if needed; the transaction is kept in m_transaction so
                ' CreateCommand attaches it to every following command.
                m_transaction = GetConnection().BeginTransaction()
                Return True
            Catch ex As Exception
                SetError(ex, "BEGIN TRANSACTION")
                Return False
            End Try
        End Function

        Public Function CommitTransaction() As Boolean
            Try
                m_transaction.Commit()
                Return True
            Catch ex As Exception
                SetError(ex, "COMMIT")
                Return False
            Finally
                ' Cleared whether or not the commit succeeded, so later commands run outside any
                ' transaction.
                m_transaction = Nothing
            End Try
        End Function

        Public Function RollBackTransaction() As Boolean
            ' With no open transaction this returns False without recording an error.
            If m_transaction Is Nothing Then Return False
            Try
                m_transaction.Rollback()
                Return True
            Catch ex As Exception
                SetError(ex, "ROLLBACK")
                Return False
            Finally
                m_transaction = Nothing
            End Try
        End Function

#End Region

#Region " Literals "

        ''' <summary>A SQL Server literal: N'…' with quotes doubled, NULL, an invariant number or an ISO date.</summary>
        Public Shared Function SQLServerStr(ByVal value As Object) As String
            ' For "O'Neil" SqlKeyStr gives 'O''Neil' and this gives N'O''Neil'; non-text values
            ' get no prefix.
            If TypeOf value Is String OrElse TypeOf value Is Char Then Return "N" & SqlKeyStr(value)
            Return SqlKeyStr(value)
        End Function

        ''' <summary>As SQLServerStr, with no N before a string.</summary>
        Public Shared Function SqlKeyStr(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"
            ' Dates are written in the culture-independent yyyy-MM-ddTHH:mm:ss form.
            If TypeOf value Is Date Then Return "'" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
            ' Checked before the numeric case because IsNumeric accepts a Boolean, which would
            ' otherwise be written as "True" instead of 1.
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            ' Strings and Chars are excluded so numeric text such as "123" stays a quoted literal;
            ' a Decimal 1.5 is written as 1.5 whatever the current culture.
            If TypeOf value Is IConvertible AndAlso IsNumeric(value) AndAlso Not TypeOf value Is String AndAlso Not TypeOf value Is Char Then
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
            Return "'" & value.ToString.Replace("'", "''") & "'"
        End Function

#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Results are disposed before the connection is closed.
            ResultsClear()
            CloseConnection()
        End Sub

    End Class

End Namespace
