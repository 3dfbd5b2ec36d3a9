Imports System.Text

Friend Module CollEnv

    Friend Sub Reset()
        ' Empties the item, log and audit tables so row and log checks see only what the current
        ' test writes.
        Sql("DELETE FROM tblCollItem", "DELETE FROM tblCollLog", "DELETE FROM tblAuditLog")
    End Sub

    ''' <summary>Sets the auditing rows of tblConfigure to the name/value pairs given (none: removes them).</summary>
    Friend Sub Configure(ByVal ParamArray pairs As String())
        Sql("DELETE FROM tblConfigure WHERE Configure_strName IN ('AuditingEnabled', 'AuditingRecordSQL', 'HeadOfficeFlag', 'AuditingCustomDLLName')")
        ' Arguments are read two at a time: pairs(0) is a name and pairs(1) its value, and so on.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Sql(String.Format("INSERT INTO tblConfigure VALUES ('{0}', '{1}')", pairs(i), pairs(i + 1)))
        Next
    End Sub

    ''' <summary>The rows of a query, fields joined by "|", rows by ";".</summary>
    Friend Function Rows(ByVal query As String) As String
        Using engine As DCEngine = NewEngine()
            Dim list As DCList = Nothing
            Assert.True(engine.GetList(query, list), query)
            ' A DBNull field turns into an empty string, so a row with NULLs reads like "K1||Y|"
            ' and no rows at all give "".
            Return String.Join(";", list.DataTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        End Using
    End Function

    Friend Function Log(ByVal text As String) As String
        ' The text is spliced into the SQL as is, so callers pass a quoted literal such as
        ' "'first'" or the [PK] token.
        Return "INSERT INTO tblCollLog (Log_strText) VALUES (" & text & ")"
    End Function

End Module

Public Class CollectionTests

    ''' <summary>
    ''' The collection is keyed by Item_strCode with SKIPAUTOCREATE, so the keys set by the test are
    ''' used. Its hooks append log inserts to the save batch to show when each one runs.
    ''' </summary>
    Private Class HookCollection
        Inherits BusinessObjectCollection(Of BusinessObject)

        Public Sub New(ByVal engine As DCEngine)
            MyBase.New(engine, "tblCollItem", "Item_strCode", BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE)
        End Sub

        Protected Overrides Sub OnBeforeSaveBusinessObjects(ByVal deleted As List(Of BusinessObject), ByVal changed As List(Of BusinessObject), ByVal sql As List(Of String))
            sql.Add(Log("'first'"))
        End Sub

        Protected Overrides Sub OnAfterSaveBusinessObject(ByVal bizObj As BusinessObject, ByVal sql As List(Of String))
            ' Runs once per saved object, and the expected log shows the [PK] token replaced by
            ' that object's key.
            sql.Add(Log("[PK]"))
        End Sub

        Protected Overrides Sub OnAfterSaveBusinessObjects(ByVal deleted As List(Of BusinessObject), ByVal changed As List(Of BusinessObject), ByVal sql As List(Of String))
            sql.Add(Log("'last'"))
        End Sub
    End Class

    <Fact>
    Public Sub D8_BusinessObjectCollection()
        Reset()
        Using engine As DCEngine = NewEngine()
            Dim items As New HookCollection(engine)
            For Each code As String In {"A1", "A2"}
                Dim item As New BusinessObject
                items.Add(item)
                item.PrSet("Item_strCode", code)
                item.PrSet("Item_strName", "Name " & code)
            Next
            items.Save()
            ' The log holds the before-all row, then one after-each row per item in order, then
            ' the after-all row.
            Assert.Equal("A1|Name A1;A2|Name A2", Rows("SELECT Item_strCode, Item_strName FROM tblCollItem ORDER BY 1"))
            Assert.Equal("first;A1;A2;last", Rows("SELECT Log_strText FROM tblCollLog ORDER BY Log_intId"))

            Dim loaded As New HookCollection(engine)
            Assert.True(loaded.LoadBusinessObjectsForSQL("SELECT * FROM tblCollItem ORDER BY Item_strCode"))
            ' A failing query returns False but leaves the two items already loaded in place.
            Assert.False(loaded.LoadBusinessObjectsForSQL("SELECT * FROM tblNoSuchTable"))
            Assert.Equal(2, loaded.Count)
            Assert.Same(loaded(1), loaded.GetBusinessObjectByPK("A2"))
            Assert.Null(loaded.GetBusinessObjectByPK("A9"))
            ' The DataTable carries every column of tblCollItem in table order, not only the two
            ' that were saved.
            Assert.Equal("Item_strCode,Item_strName,Item_strActive,Item_intQty", String.Join(",", loaded.DataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            ' An item loaded again by index reads the row loaded.
            Dim list As DCList = Nothing
            Assert.True(engine.GetList("SELECT * FROM tblCollItem ORDER BY Item_strCode", list))
            ' Loading row 1 into item 0 overwrites its fields with that row. Row 0 is loaded back
            ' so later steps see A1 again.
            Assert.True(loaded(0).LoadBusinessObjectFromDCList(list, 1))
            Assert.Equal("A2", loaded(0).Pr("Item_strCode"))
            Assert.True(loaded(0).LoadBusinessObjectFromDCList(list, 0))

            loaded.OverrideDelimiterChar = "|"
            loaded.PKPadding = False
            loaded.ErrorIfFieldNotExist = True
            loaded.Add(New BusinessObject)
            ' Settings changed on the collection are pushed to its items, including one added
            ' afterwards.
            Assert.All(loaded.Items, Sub(i) Assert.True(i.OverrideDelimiterChar = "|" AndAlso Not i.PKPadding AndAlso i.ErrorIfFieldNotExist))
            loaded.RemoveAt(2)
            loaded.OverrideDelimiterChar = ""

            Sql("DELETE FROM tblCollLog")
            loaded(0).PrSet("Item_strName", "Changed")
            loaded(1).PrSet("Item_strName", New String("x"c, 30))
            ' The 30-character name makes Save(deleted, changed) raise
            ' BusinessObjectSaveException. The checks below show neither the A1 rename nor any
            ' hook row was committed.
            Assert.Throws(Of BusinessObjectSaveException)(Sub() loaded.Save(New List(Of BusinessObject), loaded.Items))
            Assert.Equal("A1|Name A1;A2|Name A2", Rows("SELECT Item_strCode, Item_strName FROM tblCollItem ORDER BY 1"))
            Assert.Equal("", Rows("SELECT Log_strText FROM tblCollLog"))

            loaded(0).PrSet("Item_strName", "Changed")
            ' A2 is deleted and A1 updated. The log still has an after-each row for A2, so the
            ' per-object hook runs for deleted objects too.
            loaded.Save(New List(Of BusinessObject) From {loaded(1)})
            Assert.Equal("A1|Changed", Rows("SELECT Item_strCode, Item_strName FROM tblCollItem"))
            Assert.Equal("first;A1;A2;last", Rows("SELECT Log_strText FROM tblCollLog ORDER BY Log_intId"))
        End Using
    End Sub

    <Fact>
    Public Sub D8_UntypedCollectionAsIList()
        Using engine As DCEngine = NewEngine()
            ' Drives the collection through the non-generic IList and checks that each item's
            ' Parent follows its membership.
            Dim list As IList = New HookCollection(engine)
            Dim a As New BusinessObject, b As New BusinessObject
            Assert.Equal(0, list.Add(a))
            list.Insert(0, b)
            Assert.Equal(1, list.IndexOf(a))
            Assert.True(list.Contains(b) AndAlso a.Parent Is list AndAlso b.Parent Is list)
            Dim copy(2) As BusinessObject
            list.CopyTo(copy, 1)
            ' CopyTo starts at the given index and leaves slot 0 as Nothing.
            Assert.Equal({Nothing, b, a}, copy)
            Assert.Equal({b, a}, list.Cast(Of BusinessObject))
            list.Remove(a)
            Assert.Null(a.Parent)
            list.RemoveAt(0)
            Assert.Null(b.Parent)
            list.Add(a)
            Assert.Equal(1, list.Add(b))
            Dim c As New BusinessObject
            ' Replacing an item by index detaches the old item and attaches the new one.
            list(1) = c
            Assert.True(b.Parent Is Nothing AndAlso c.Parent Is list)
            list.Clear()
            Assert.True(list.Count = 0 AndAlso a.Parent Is Nothing AndAlso c.Parent Is Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Each property writes its column through SetField. Name and quantity pass True, and the
    ''' expected INSERT below writes the empty name and zero quantity as NULL.
    ''' </summary>
    Public Class Item
        Inherits TransactionalBusinessObject

        Private _name As String
        Private _active As Boolean
        Private _qty As Integer

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                SetField(_name, value, "Item_strName", True)
            End Set
        End Property

        Public Property Active As Boolean
            Get
                Return _active
            End Get
            Set(ByVal value As Boolean)
                SetField(_active, value, "Item_strActive")
            End Set
        End Property

        Public Function SetQty(ByVal value As Integer) As Boolean
            ' Returns SetField's answer, which is False when the value equals the current one, as
            ' SetQty(0) on a fresh item shows.
            Return SetField(_qty, value, "Item_intQty", True)
        End Function
    End Class

    ''' <summary>
    ''' Without SKIPAUTOCREATE, new items get their keys from BulkKeyGenerator. The four hooks mark
    ''' each step's place in the generated script.
    ''' </summary>
    Private Class ItemCollection
        Inherits TransactionalBusinessObjectCollection(Of Item)

        Public Sub New(ByVal engine As DCEngine)
            MyBase.New(engine, "tblCollItem", "Item_strCode")
        End Sub

        Protected Overrides Sub OnBeforeSaveBusinessObjects(ByVal deleted As List(Of BusinessObject), ByVal changed As List(Of BusinessObject), ByVal sql As List(Of String))
            sql.Add(Log("'first'"))
        End Sub

        Protected Overrides Sub OnBeforeSaveBusinessObject(ByVal bizObj As BusinessObject, ByVal sql As List(Of String))
            sql.Add(Log("'before'"))
        End Sub

        Protected Overrides Sub OnAfterSaveBusinessObject(ByVal bizObj As BusinessObject, ByVal sql As List(Of String))
            sql.Add(Log("'after'"))
        End Sub

        Protected Overrides Sub OnAfterSaveBusinessObjects(ByVal deleted As List(Of BusinessObject), ByVal changed As List(Of BusinessObject), ByVal sql As List(Of String))
            sql.Add(Log("'last'"))
        End Sub
    End Class

    ''' <summary>
    ''' Ignores the requested count and hands out K1, K2 and so on from a counter, so the single new
    ''' item below gets K1.
    ''' </summary>
    Private Class KeyGenerator
        Implements IBulkPrimaryKeyGenerator

        Private _count As Integer

        Public Sub SetNumberOfKeysToRequest(ByVal numberOfKeys As Integer) Implements IBulkPrimaryKeyGenerator.SetNumberOfKeysToRequest
        End Sub

        Public Function GenerateNextKey(ByVal engine As DCEngine) As String Implements IBulkPrimaryKeyGenerator.GenerateNextKey
            _count += 1
            Return "K" & _count
        End Function
    End Class

    <Fact>
    Public Sub D9_TransactionalCollectionSaveToString()
        Reset()
        Sql("INSERT INTO tblCollItem (Item_strCode, Item_strName) VALUES ('OLD1', 'Old'), ('OLD2', 'Gone')")
        Using engine As DCEngine = NewEngine()
            Dim items As New ItemCollection(engine) With {.BulkKeyGenerator = New KeyGenerator}
            Assert.True(items.LoadBusinessObjectsForSQL("SELECT * FROM tblCollItem ORDER BY Item_strCode"))
            items(0).Name = "Renamed"
            Dim added As New Item With {.IsNewRecord = True}
            items.Add(added)
            ' On a new item, setting the quantity to its current 0 is no change: the call returns
            ' False and the item is not dirty. Going to 5 and back to 0 reports a change both
            ' times and leaves it dirty.
            Assert.False(added.SetQty(0) OrElse added.IsDirty)
            added.Name = ""
            added.Active = True
            Assert.True(added.SetQty(5) AndAlso added.SetQty(0) AndAlso added.IsDirty)
            ' A plain Save is expected to throw for this collection, so the changes are turned
            ' into a script with SaveToString instead.
            Assert.Throws(Of InvalidOperationException)(Sub() items.Save())

            Dim script As New StringBuilder
            items.SaveToString(New List(Of BusinessObject) From {items(1)}, items.Items, script)
            ' Each object gets a before log, its statement and an after log, except the deleted
            ' OLD2, whose after log comes before the DELETE. The UPDATE sets only the changed
            ' column, and the INSERT lists columns in the order they were set with the generated
            ' key last. The whole script ends with a newline.
            Dim expected As String() = {Log("'first'"), Log("'before'"), "UPDATE tblCollItem SET Item_strName = N'Renamed' WHERE Item_strCode = 'OLD1'", Log("'after'"),
                Log("'before'"), Log("'after'"), "DELETE tblCollItem FROM tblCollItem WHERE Item_strCode = 'OLD2'",
                Log("'before'"), "INSERT INTO tblCollItem (Item_strName, Item_strActive, Item_intQty, Item_strCode) VALUES (NULL, N'Y', NULL, 'K1')", Log("'after'"), Log("'last'"), ""}
            Assert.Equal(String.Join(Environment.NewLine, expected), script.ToString)
            ' The script goes only to the StringBuilder, and the new item's own buffer stays
            ' empty.
            Assert.Equal("", added.GetBufferContents())

            Assert.True(engine.Exec(script.ToString))
            Assert.Equal("K1||Y|;OLD1|Renamed||", Rows("SELECT * FROM tblCollItem ORDER BY 1"))
            ' Eight log rows are the first and last rows plus a before and an after row for each
            ' of the three objects.
            Assert.Equal(8, Rows("SELECT * FROM tblCollLog").Split(";"c).Length)

            Dim lone As New Item
            lone.InitDataPack("tblCollItem", "Item_strCode", engine)
            lone.PKCreateMode = BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE
            lone.PrSet("Item_strCode", "S1")
            lone.Name = "Solo"
            ' Save("INSERT") buffers the statement instead of running it. The buffer holds an
            ' INSERT naming only the two columns set, and no S1 row exists.
            lone.Save("INSERT")
            Assert.Equal("INSERT INTO tblCollItem (Item_strCode, Item_strName) VALUES ('S1', N'Solo')" & Environment.NewLine, lone.GetBufferContents())
            Assert.Equal("", Rows("SELECT * FROM tblCollItem WHERE Item_strCode = 'S1'"))
        End Using
    End Sub

End Class
