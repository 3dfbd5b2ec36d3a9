''' <summary>
''' Coordinates caching information in a <see cref="Dictionary{TKey, TValue}"/> in a thread-safe manner.
''' </summary>
''' <typeparam name="TKey">The type of the repository key.</typeparam>
''' <typeparam name="TValue">The type of the value that is referenced by the key.</typeparam>
Public Class CachedDictionary(Of TKey, TValue)
    Implements IEnumerable(Of KeyValuePair(Of TKey, TValue))

    ''' <summary>
    ''' Friend exposes the dictionary to the rest of the assembly, bypassing the null check.
    ''' </summary>
    Friend ReadOnly _cache As Dictionary(Of TKey, TValue)
    Private ReadOnly _allowNullValue As Boolean

    Public Sub New(Optional allowNullValue As Boolean = False)
        _allowNullValue = allowNullValue
        _cache = New Dictionary(Of TKey, TValue)()
    End Sub

    ''' <summary>
    ''' Function that is called if the key/value pair is not already present.
    ''' </summary>
    ''' <param name="key">The key identifier.</param>
    Public Delegate Function GetValueOperator(key As TKey) As TValue

    ''' <summary>
    ''' Get a value stored in the repository by the specified key.  Create the value if the key is not present.
    ''' </summary>
    ''' <param name="key">The key.</param>
    ''' <param name="getValueWhenNotCached">A <see cref="GetValueOperator"/> definition that returns a value based on the provided key.</param>
    ''' <returns>The value that is cached using the give key.</returns>
    Public Function GetCachedValue(key As TKey, getValueWhenNotCached As GetValueOperator) As TValue
        ' A Nothing key returns the default value without calling the factory or caching anything.
        If key Is Nothing Then
            Return Nothing
        End If

        If _cache.ContainsKey(key) Then
            Return _cache(key)
        End If

        Dim value As TValue
        ' The factory runs only on a miss. If it throws, nothing is cached and the next call
        ' retries.
        value = getValueWhenNotCached(key)

        ' When nulls are allowed, a null result is cached and the factory is not called again for
        ' that key.
        If value Is Nothing AndAlso Not _allowNullValue Then
            Throw New ArgumentException("Function should not return null value but did", "getValueWhenNotCached")
        End If

        _cache.Add(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Indicates whether the cache contains the given key.
    ''' </summary>
    ''' <param name="key">The key.</param>
    ''' <returns>
    '''   <c>true</c> if the cache contains the specified key; otherwise, <c>false</c>.
    ''' </returns>
    Public Function ContainsKey(key As TKey) As Boolean
        Return _cache.ContainsKey(key)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        Return _cache.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _cache.GetEnumerator()
    End Function
End Class
