''' <summary>
''' Checks that GetCachedValue calls the factory once per key and reuses the result, and that it
''' returns Nothing for a Nothing key without calling it. By default, a Nothing result throws
''' ArgumentException and stores nothing. A dictionary built with True caches the Nothing, so a
''' second "none" lookup makes no call and the count only goes from 2 to 3.
''' </summary>
Public Class CachedDictionaryTests

    <Fact>
    Public Sub D12_CachedDictionary()
        Dim calls As Integer = 0
        Dim cache As New CachedDictionary(Of String, String)
        Dim make As CachedDictionary(Of String, String).GetValueOperator = Function(k)
                                                                                calls += 1
                                                                                Return If(k = "none", Nothing, k.ToUpper)
                                                                            End Function
        Assert.Equal("A", cache.GetCachedValue("a", make))
        Assert.Equal("A", cache.GetCachedValue("a", make))
        Assert.Null(cache.GetCachedValue(Nothing, make))
        Assert.Throws(Of ArgumentException)(Function() cache.GetCachedValue("none", make))
        Assert.Equal(2, calls)
        Assert.False(cache.ContainsKey("none"))
        Assert.Equal({"a"}, cache.Select(Function(p) p.Key))

        Dim nulls As New CachedDictionary(Of String, String)(True)
        Assert.Null(nulls.GetCachedValue("none", make))
        Assert.Null(nulls.GetCachedValue("none", make))
        Assert.Equal(3, calls)
        Assert.True(nulls.ContainsKey("none"))
    End Sub

End Class
