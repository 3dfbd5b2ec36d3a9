Imports Calrevel.Data

''' <summary>
'''   Build a repository that uses a key identifier reference to a data element.
'''   The <see cref="CachedRepository(Of TKey, TData)" /> class populates an in-memory data store with the results from execution of a SQL Query statement.
'''   The store may be cleared out by one of the subsequent methods.  There are three methods available that enable selected data to be removed from the store.
'''   Note that unused or rarely used data does not need to be assigned a structure definition.  Only referenced classes or properties need to be defined to
'''   support operations in applicable production environments.
''' </summary>
''' <typeparam name="TKey">The type to use for the cache key.</typeparam>
''' <typeparam name="TData">The type to use for the cache data.</typeparam>
''' <example>
''' This example shows how to instantiate and use a logged on user cache object using SQL query definitions stored in the DDS Function file.
''' <code>
'''    CurrentUserStore = New CachedRepository(Of String, LogonBO)("CurrentUserStore", ConnectionInfo,
'''                                   "select A2[1,1], IP[1,1], SIGNON[1,1], NAME[1,1], " +
'''                                   "FLD8.7[1,1], FLD8.6[1,1], SAC[1,1] from Function 9.2*^N",
'''                                   Function(list As DcList)
'''                                                 Return New Dictionary(Of String, LogonBO) From {
'''                                                         {list.Rows("1.A2").TrimNull,
'''                                                          New LogonBO(list.TrimCol("1.IP"),
'''                                                                      list.TrimCol("1.SIGNON"),
'''                                                                      list.TrimCol("1.NAME"),
'''                                                                      If(list.TrimCol("1.FLD8.7").Chars(0) = "F", "1", "F"),
'''                                                                      list.TrimCol("1.SAC"),
'''                                                                      If(list.TrimCol("1.FLD8.6") = "NONE", String.Empty, list.TrimCol("1.FLD8.6")),
'''                                                                     )
'''                                                         }
'''                                                 }
'''                                   End Function)
''' </code>
''' </example>
<Serializable()>
Public Class CachedRepository(Of TKey, TData)
    Implements IEnumerable(Of KeyValuePair(Of TKey, TData)), IDisposable

    Private ReadOnly _name As String
    Private ReadOnly _sqlQuery As String
    Private ReadOnly _connectionInfo As ConnectionInfo
    Private ReadOnly _generateRepository As GenerateRepositoryFunction
    ''' <summary>
    ''' Nothing means not loaded yet. ClearAllData and Dispose empty the dictionary but keep it, so
    ''' the query is not re-run and Repository then stays empty.
    ''' </summary>
    Private _repository As Dictionary(Of TKey, TData)

    Public ReadOnly Property Repository As Dictionary(Of TKey, TData)
        Get
            If _repository Is Nothing Then
                ' If the query throws, or the generator returns Nothing, _repository stays Nothing
                ' and the next access runs the query again.
                Return CreateRepository()
            End If

            Return _repository
        End Get
    End Property

    ''' <summary>
    '''   Initializes a new instance of the <see cref="CachedRepository(Of TKey, TData)" /> class and does not
    '''   immediately populate the cache repository.
    '''   The SQL query will be executed when a request is made to examine the repository.</summary>
    ''' <example>
    '''   This example shows how to instantiate and use a logged on user cache object
    '''   using SQL query definitions stored in the DDS Function file.
    '''   <code>
    '''     CurrentUserStore = New CachedRepository(Of String, LogonBO)("CurrentUserStore", ConnectionInfo,
    '''                                   "select A2[1,1], IP[1,1], SIGNON[1,1], NAME[1,1], " +
    '''                                   "FLD8.7[1,1], FLD8.6[1,1], SAC[1,1] from Function 9.2*^N",
    '''                                   Function(list As DcList)
    '''                                                 Return New Dictionary(Of String, LogonBO) From {
    '''                                                         {list.Rows("1.A2").TrimNull,
    '''                                                          New LogonBO(list.TrimCol("1.IP"),
    '''                                                                      list.TrimCol("1.SIGNON"),
    '''                                                                      list.TrimCol("1.NAME"),
    '''                                                                      If(list.TrimCol("1.FLD8.7").Chars(0) = "F", "1", "F"),
    '''                                                                      list.TrimCol("1.SAC"),
    '''                                                                      If(list.TrimCol("1.FLD8.6") = "NONE", String.Empty, list.TrimCol("1.FLD8.6")),
    '''                                                                     )
    '''                                                         }
    '''                                                 }
    '''                                   End Function)
    '''    </code>
    ''' </example>
    ''' <param name="repositoryName">Name of the repository.</param>
    ''' <param name="connectionInfo">The connection information.</param>
    ''' <param name="sqlQuery">The SQL query.</param>
    ''' <param name="GenerateRepository">The user-defined function that converts the <see cref="DCList"/> data into an in-memory store.</param>
    ''' <param name="getRepositoryImmediately">If set to <c>true</c>, immediately perform the SQL query and parse the results into the in-memory store.</param>
    Public Sub New(repositoryName As String,
                   connectionInfo As ConnectionInfo,
                   sqlQuery As String,
                   GenerateRepository As GenerateRepositoryFunction,
                   Optional getRepositoryImmediately As Boolean = False)
        _name = repositoryName
        _connectionInfo = connectionInfo
        _sqlQuery = sqlQuery
        _generateRepository = GenerateRepository

        ' Loading here makes query failures surface from the constructor instead of from the first
        ' access.
        If getRepositoryImmediately Then
            CreateRepository()
        End If
    End Sub

    ''' <summary>
    '''   Converts a <see cref="DCList" /> into a <see cref="Dictionary(Of TKey, TData)" /> and returns with the results.
    ''' </summary>
    ''' <param name="list">The list.</param>
    ''' <returns>The collection of parsed results.</returns>
    Public Delegate Function GenerateRepositoryFunction(list As DCList) As Dictionary(Of TKey, TData)

    ''' <summary>
    '''   Creates and caches the repository.  This does not check if the repository has already been previously
    '''   defined; for most uses, it should only be called once.</summary>
    ''' <returns>The created (or generated) repository.</returns>
    Private Function CreateRepository() As Dictionary(Of TKey, TData)
        ' Stores the result in _repository and returns the same dictionary.
        Return InlineAssignHelper(_repository, PerformSqlQuery())
    End Function

    ''' <summary>
    ''' Returns an enumerator that iterates through the collection.
    ''' </summary>
    ''' <returns>An enumerator that can be used to iterate through the collection.</returns>
    Private Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TData)) Implements IEnumerable(Of KeyValuePair(Of TKey, TData)).GetEnumerator
        ' Enumerating loads the repository if it is not loaded yet.
        Return Repository.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Repository.GetEnumerator()
    End Function

    ''' <summary>Determines if the dictionary contains the specified key.</summary>
    ''' <param name="key">The key for return.</param>
    ''' <returns>TRUE if the key exists in the dictionary; FALSE otherwise.</returns>
    Public Function ContainsKey(key As TKey) As Boolean
        ' A Nothing key is rejected before Repository is touched, so it never triggers the query.
        If key Is Nothing Then
            Return False
        End If

        Return Repository.ContainsKey(key)
    End Function

    ''' <summary>Get a single object for a specified key.</summary>
    ''' <param name="key">The key for return.</param>
    ''' <returns>A single object specified by the key if it exists; otherwise, nothing.</returns>
    Public Function GetData(key As TKey) As TData
        If key Is Nothing Then
            Return Nothing
        End If

        If Not Repository.ContainsKey(key) Then
            Return Nothing
        End If

        Return Repository(key)
    End Function

    ''' <summary>Clears information cached for specified key.</summary>
    ''' <param name="keyToClear">The key to clear.</param>
    Public Sub ClearData(keyToClear As TKey)
        ' This does not trigger a load. A removed key is not fetched again, so GetData returns
        ' Nothing for it afterwards.
        If _repository IsNot Nothing Then _repository.Remove(keyToClear)
    End Sub

    ''' <summary>Clears all information cached.</summary>
    Public Sub ClearAllData()
        If _repository IsNot Nothing Then _repository.Clear()
    End Sub

    ''' <summary>
    '''   Executes the SQL query and converts the result into a <see cref="Dictionary(Of TKey, TData)" />.</summary>
    ''' <returns>The results of the SQL query converted into a <see cref="Dictionary(Of TKey, TData)" />.</returns>
    Private Function PerformSqlQuery() As Dictionary(Of TKey, TData)
        Using dce = New DCEngine()
            Dim list As DCList = Nothing

            dce.SetConnectionInfo(_connectionInfo)
            ' A failed query throws with the repository name and the query text rather than
            ' caching an empty result.
            If Not dce.GetList(_sqlQuery, list) Then
                Throw New InvalidOperationException(String.Format("SQL did not complete successfully in cached repository {0}: {1}", _name, _sqlQuery))
            End If

            ' The list is disposed as soon as the generator returns, so the generator must copy
            ' any values it keeps.
            Using list
                Return _generateRepository(list)
            End Using
        End Using
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' The instance stays usable after disposal, but it serves an empty repository.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Tidy-up resources
        If _repository IsNot Nothing Then _repository.Clear()
    End Sub
End Class
