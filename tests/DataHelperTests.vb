Imports System.Reflection

Public Class DataHelperTests

    ''' <summary>
    ''' One connection description shared by every CachedRepository built in these tests, tied to
    ''' AppId with UseINI set.
    ''' </summary>
    Private Shared ReadOnly Info As New ConnectionInfo With {.AppId = AppId, .UseINI = True}

    <Fact>
    Public Sub D12_CachedRepository()
        Reset()
        Sql("INSERT INTO tblCollItem (Item_strCode, Item_strName) VALUES ('A1', 'Alpha'), ('A2', 'Beta')")
        Dim loads As Integer = 0
        ' Counts how often the repository builds its dictionary, so the test can tell lazy loading
        ' from eager loading. Column 0 of each row becomes the key and column 1 the value.
        Dim generate = Function(list As DCList)
                           loads += 1
                           Return list.DataTable.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r(0)), Function(r) CStr(r(1)))
                       End Function
        Const Query As String = "SELECT Item_strCode, Item_strName FROM tblCollItem"

        ' This instance is built without the eager flag, so the constructor runs no query and
        ' loads stays 0.
        Dim lazy As New CachedRepository(Of String, String)("Items", Info, Query, generate)
        Assert.Equal(0, loads)
        ' A Nothing key is answered False without starting the load, because loads still reads 0
        ' afterwards.
        Assert.False(lazy.ContainsKey(Nothing))
        Assert.Equal(0, loads)
        ' The first real lookup loads the data once, and a key that is not present gives Nothing
        ' from GetData rather than an exception.
        Assert.True(lazy.ContainsKey("A1") AndAlso lazy.GetData("A2") = "Beta" AndAlso lazy.GetData("A9") Is Nothing)
        ' ClearData drops one key from the cached dictionary and ClearAllData empties it. Neither
        ' one reloads the data.
        lazy.ClearData("A1")
        Assert.Equal({"A2"}, lazy.Select(Function(p) p.Key))
        lazy.ClearAllData()
        Assert.Empty(lazy)
        ' All the lookups and both clears together cost exactly one load.
        Assert.Equal(1, loads)

        ' Passing True loads the data during construction, so loads reaches 2 before any lookup is
        ' made.
        Using immediate As New CachedRepository(Of String, String)("Items", Info, Query, generate, True)
            Assert.Equal(2, loads)
            Assert.Equal("Alpha", immediate.GetData("A1"))
            ' Dispose is called by hand to check that it empties Repository. The Using block then
            ' disposes the object a second time, and that second call must not throw.
            immediate.Dispose()
            Assert.Empty(immediate.Repository)
        End Using

        ' A failing query only shows up on first use, as an InvalidOperationException whose
        ' message names the repository.
        Dim failing As New CachedRepository(Of String, String)("Broken", Info, "SELECT * FROM tblNoSuchTable", generate)
        Assert.Contains("Broken", Assert.Throws(Of InvalidOperationException)(Function() failing.ContainsKey("A1")).Message)
        ' With eager loading, the same failure escapes from the constructor instead.
        Assert.Throws(Of InvalidOperationException)(Function() New CachedRepository(Of String, String)("Broken", Info, "SELECT * FROM tblNoSuchTable", generate, True))
    End Sub

    <Fact>
    Public Sub D14_SerializeSQL()
        Reset()
        Sql("INSERT INTO tblCollItem (Item_strCode, Item_strName) VALUES ('A1', 'Alpha')")
        ' A 2-by-N array: row 0 holds the element name and row 1 holds the SQL, with one column
        ' per query.
        Dim queries(1, 1) As Object
        queries(0, 0) = "Item"
        queries(1, 0) = "SELECT Item_strCode, Item_intQty FROM tblCollItem"
        queries(0, 1) = "Cinema"
        queries(1, 1) = "SELECT Cinema_strCode FROM tblCinema"
        Dim file As String = Path.Combine(Root, "data.xml")
        Dim message As String = ""
        Using engine As DCEngine = NewEngine()
            Dim writer As New XMLWriter
            ' Each column becomes a Name_Items element holding one element per row, with the
            ' columns as attributes. A database NULL is written as the text NULL, as Item_intQty
            ' shows.
            Assert.Equal(XMLWriter.visXMLWriterError.visXWErrOK, writer.SerializeSQL(queries, engine, file, message))
            Dim doc As New Xml.XmlDocument
            doc.Load(file)
            Assert.Equal("CalrevelData", doc.DocumentElement.Name)
            Assert.Equal("<Item_Items xmlns=""""><Item Item_strCode=""A1"" Item_intQty=""NULL"" /></Item_Items>" &
                         "<Cinema_Items xmlns=""""><Cinema Cinema_strCode=""0001"" /></Cinema_Items>",
                         String.Join("", doc.DocumentElement.ChildNodes.OfType(Of Xml.XmlElement).Select(Function(e) e.OuterXml)))

            ' A plain string in place of the 2-D array is rejected with visXWErrArgument.
            Assert.Equal(XMLWriter.visXMLWriterError.visXWErrArgument, writer.SerializeSQL("SELECT 1", engine, file, message))
            ' The file is joined into the check because SerializeSQL empties the ByRef file
            ' argument when it fails.
            Assert.Equal("|SQL Array Not Initialised As Array", file & "|" & message)
            file = Path.Combine(Root, "missing", "data.xml")
            ' A folder that does not exist makes the save fail with visXWErrFile, and the message
            ' names the path.
            Assert.Equal(XMLWriter.visXMLWriterError.visXWErrFile, writer.SerializeSQL(queries, engine, file, message))
            Assert.Equal("|Error Persisting XML to File: " & Path.Combine(Root, "missing", "data.xml"), file & "|" & message)
            queries(1, 1) = "SELECT Cinema_strCode FROM tblNoSuchTable"
            file = Path.Combine(Root, "data.xml")
            ' A bad query in column 1 gives visXWErrDBExecute, and the message carries the
            ' zero-based column index and its SQL.
            Assert.Equal(XMLWriter.visXMLWriterError.visXWErrDBExecute, writer.SerializeSQL(queries, engine, file, message))
            Assert.Equal("|Error Opening Recordset 1 SQL=: SELECT Cinema_strCode FROM tblNoSuchTable", file & "|" & message)
        End Using
    End Sub

    <Fact>
    Public Sub D16_WebHelpService()
        ' Seeds a language row that the service looks up by INI file name. The row is deleted
        ' first so a rerun starts clean.
        Sql("DELETE FROM tblLanguage WHERE Lang_strINIFile = 'TESTHELP.INI'", "INSERT INTO tblLanguage (Lang_strCode, Lang_strINIFile, Lang_strIETF_Tag) VALUES ('TH', 'TESTHELP.INI', 'en-GB')")
        Try
            Using engine As DCEngine = NewEngine()
                Dim started As ProcessStartInfo = Nothing
                ' The non-public constructor takes the engine and a launcher. The test stores the
                ' ProcessStartInfo it receives instead of opening a browser.
                Dim create = Function(db As DCEngine) CType(Activator.CreateInstance(GetType(WebHelpService), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
                                                                                     New Object() {db, New Action(Of ProcessStartInfo)(Sub(p) started = p)}, Nothing), WebHelpService)
                Dim help As WebHelpService = create(engine)
                Dim wiki As New Uri("https://help.example.com/wiki")
                ' The URL is built under the base path as api with appCode, objectId and ietfTag.
                ' An INI file with no language row leaves ietfTag empty.
                Assert.Equal("https://help.example.com/wiki/api?appCode=ADM&objectId=12&ietfTag=en-GB", help.BuildUri(wiki, "ADM", 12, "TESTHELP.INI").ToString)
                Assert.Equal("https://help.example.com/wiki/api?appCode=ADM&objectId=12&ietfTag=", help.BuildUri(wiki, "ADM", 12, "NONE.INI").ToString)

                ' A base with a trailing slash gives the same URL as a base without one.
                help.ShowWebHelp(New Uri("https://help.example.com/wiki/"), "POS", 3, "TESTHELP.INI")
                Assert.True(started.UseShellExecute)
                Assert.Equal("https://help.example.com/wiki/api?appCode=POS&objectId=3&ietfTag=en-GB", started.FileName)
                ' Without an engine, ShowWebHelp raises ApplicationException.
                Assert.Throws(Of ApplicationException)(Sub() create(Nothing).ShowWebHelp(wiki, "POS", 3, "TESTHELP.INI"))
            End Using
        Finally
            Sql("DELETE FROM tblLanguage WHERE Lang_strINIFile = 'TESTHELP.INI'")
        End Try
    End Sub

End Class
