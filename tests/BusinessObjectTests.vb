''' <summary>
''' Checks BusinessObject's table binding, loading, property values and saving against tblBoGroup
''' and tblBoGroupMember on a shared engine. Group returns a fresh object with automatic key
''' creation off, so each test sets its own codes. Test rows use codes starting with BO. Dispose
''' deletes those rows, members before groups because members refer to groups, and then disposes the
''' engine.
''' </summary>
Public Class BusinessObjectTests
    Implements IDisposable

    Private ReadOnly Engine As DCEngine = NewEngine()

    Private Function Group(Optional ByVal table As String = "tblBoGroup", Optional ByVal key As String = "UserGroup_strCode") As BusinessObject
        Dim bo As New BusinessObject With {.PKCreateMode = BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE}
        bo.InitDataPack(table, key, Engine)
        Return bo
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM tblBoGroupMember WHERE Member_strCode LIKE 'BO%'", "DELETE FROM tblBoGroup WHERE UserGroup_strCode LIKE 'BO%'")
        Engine.Dispose()
    End Sub

    ''' <summary>
    ''' GetFieldLen gives a string column's character length, a largest value for a numeric column,
    ''' and -1 for a name that is not in the table.
    ''' </summary>
    <Fact>
    Public Sub D1_TableBinding()
        Dim bo As BusinessObject = Group()
        Assert.Equal(5, bo.TableColumnInfo.Count)
        Assert.Equal(10, bo.GetFieldLen("UserGroup_strCode"))
        Assert.Equal(Integer.MaxValue, bo.GetFieldLen("UserGroup_intLevel"))
        Assert.Equal(9999999, bo.GetFieldLen("UserGroup_decRate"))
        Assert.Equal(-1, bo.GetFieldLen("Nope"))
        ' A key given as a list makes a composite key, reported in the order given; InitDataPack
        ' and SetTableName both replace the column info.
        bo.InitDataPack("tblBoGroupMember", New List(Of String) From {"Member_strCode", "UserGroup_strCode"}, Engine)
        Assert.Equal({"Member_strCode", "UserGroup_strCode"}, bo.PrimaryKeyFields)
        Assert.Equal(50, bo.GetFieldLen("Member_strName"))
        bo.SetTableName("tblCinema")
        Assert.True(bo.TableColumnInfo.ContainsKey("Cinema_strBranchNo"))
        ' These are whole-number limits by type, precision and scale. For smallmoney, 214748 is
        ' the whole part of its largest value; float gives Long.MaxValue.
        Assert.Equal(9, BusinessObject.GetMaxWholeValue("DECIMAL", 1, 0))
        Assert.Equal(9999, BusinessObject.GetMaxWholeValue("numeric", 5, 0))
        Assert.Equal(Long.MaxValue, BusinessObject.GetMaxWholeValue("float", 53, 0))
        Assert.Equal(214748, BusinessObject.GetMaxWholeValue("smallmoney", 0, 0))
    End Sub

    <Fact>
    Public Sub D2_Loading()
        Sql("INSERT INTO tblBoGroup (UserGroup_strCode) VALUES ('BOG')",
            "INSERT INTO tblBoGroupMember VALUES ('BO1', 'BOG', 'One'), ('BO2', 'BOG', 'Two')")
        Dim cinema As New BusinessObject With {.DBEngine = Engine}
        ' This loads a row by table, key and value with only DBEngine set and no InitDataPack.
        cinema.LoadDataForDatabaseRecord("tblCinema", "Cinema_strCode", "0001")
        Assert.Equal("LIC-0001", cinema.Pr("Cinema_strLicenceNo"))

        Dim keys As New List(Of String) From {"Member_strCode", "UserGroup_strCode"}
        Dim member As New BusinessObject With {.DBEngine = Engine}
        ' A composite key's values are joined with ~ in key order, or passed as a list.
        member.LoadDataForDatabaseRecord("tblBoGroupMember", keys, "BO1~BOG")
        Assert.Equal("One", member.Pr("Member_strName"))
        Assert.True(member.Load(New List(Of Object) From {"BO2", "BOG"}))
        Assert.Equal("Two", member.Pr("Member_strName"))
        ' One value for a two-field key fails. A complete key with no matching row still returns
        ' True but leaves the object empty, so True does not mean a row was found.
        Assert.False(member.Load("BO2"))
        Assert.True(member.Load("BO3~BOG"))
        Assert.True(member.IsEmpty)

        Dim list As DCList = Nothing
        Assert.True(Engine.GetList("SELECT * FROM tblBoGroupMember WHERE Member_strCode LIKE 'BO%' ORDER BY Member_strCode", list))
        ' Row 0 is used when no index is given; index 2 is past the two rows and throws.
        Assert.True(member.LoadBusinessObjectFromDCList(list))
        Assert.Equal("BO1", member.Pr("Member_strCode"))
        Assert.True(member.LoadBusinessObjectFromDCList(list, 1))
        Assert.Equal("BO2", member.Pr("Member_strCode"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() member.LoadBusinessObjectFromDCList(list, 2))
    End Sub

    <Fact>
    Public Sub D3_Values()
        Dim bo As BusinessObject = Group()
        Assert.True(bo.IsEmpty)
        bo.PrSet("UserGroup_strCode", "BOV")
        bo.PrSet("UserGroup_dtmCreated", #1/2/2024 3:04:05 AM#)
        ' An empty string for an integer field is stored as DBNull, and a name that is not a table
        ' column is accepted with Nothing.
        bo.PrSet("UserGroup_intLevel", "")
        bo.PrSet("Extra", Nothing)
        ' The test expects this call to leave UserGroup_strName present but DBNull, without the
        ' text; it counts among the five properties below.
        bo.PrSet("UserGroup_strName~x", "ignored")
        Assert.True(bo.IsNotEmpty)
        ' Names joined by ~ read back as their values joined by ~, with the date written as
        ' yyyy-MM-dd HH:mm:ss.
        Assert.Equal("BOV~2024-01-02 03:04:05", bo.Pr("UserGroup_strCode~UserGroup_dtmCreated"))
        Assert.Equal(DBNull.Value, bo.Pr("UserGroup_intLevel"))
        ' PrNoNull replaces DBNull with the default but keeps Nothing unless its third argument is
        ' True.
        Assert.Equal(5, bo.PrNoNull("UserGroup_intLevel", 5))
        Assert.Null(bo.PrNoNull("Extra", 5))
        Assert.Equal(5, bo.PrNoNull("Extra", 5, True))
        Assert.Equal("d", bo.PrWithDefault("Nope", "d"))
        Assert.Equal(DBNull.Value, bo.Pr("UserGroup_strName"))
        ' Text that is not a number is refused for an integer field.
        Assert.Throws(Of ArgumentException)(Sub() bo.PrSet("UserGroup_intLevel", "abc"))
        Assert.True(bo.ContainsPr("Extra") AndAlso bo.ContainsPr("UserGroup_strName"))
        Assert.False(bo.ContainsPr("Nope"))
        Assert.Equal(5, bo.PropertyDictionary.Count)
        Assert.Equal(1, bo.CNull(DBNull.Value, 1))
        ' CNull treats a default Date as null, in the same way as DBNull.
        Assert.Equal("x", bo.CNull(New Date, "x"))
        bo.Clear()
        Assert.True(bo.IsEmpty)
        ' After Clear, a name reads as Nothing rather than DBNull.
        Assert.Null(bo.Pr("UserGroup_strCode"))
    End Sub

    <Fact>
    Public Sub D4_Saving()
        Dim bo As BusinessObject = Group()
        bo.PrSet("UserGroup_strCode", "BOS")
        bo.PrSet("UserGroup_strName", "New")
        bo.PrSet("UserGroup_decRate", 1.5)
        ' A save mode can be given as an enum value or a name; E updates the loaded row.
        bo.Save(BusinessObject.SaveMode.INSERT)
        Assert.Equal("New", Engine.GetValue("SELECT UserGroup_strName FROM tblBoGroup WHERE UserGroup_strCode = 'BOS'"))

        bo = Group()
        Assert.True(bo.Load("BOS"))
        bo.PrSet("UserGroup_strName", "Edited")
        bo.Save("E")
        Assert.Equal("Edited", Engine.GetValue("SELECT UserGroup_strName FROM tblBoGroup WHERE UserGroup_strCode = 'BOS'"))

        bo = Group()
        bo.PrSet("UserGroup_strCode", "BOS")
        bo.PrSet("UserGroup_intLevel", 3)
        ' AUTODETECT updates BOS, which exists, changing only the level so the name and rate stay;
        ' it inserts BOT, which does not exist.
        bo.Save(BusinessObject.SaveMode.AUTODETECT)
        bo.PrSet("UserGroup_strCode", "BOT")
        bo.PrSet("UserGroup_intLevel", 4)
        bo.Save("AUTODETECT")
        Assert.Equal("Edited~3~1.50", Engine.GetValue("SELECT CONCAT_WS('~', UserGroup_strName, UserGroup_intLevel, UserGroup_decRate) FROM tblBoGroup WHERE UserGroup_strCode = 'BOS'"))
        Assert.Equal(4, Engine.GetValue("SELECT UserGroup_intLevel FROM tblBoGroup WHERE UserGroup_strCode = 'BOT'"))

        ' D deletes BOT; changing the code to BOS then aims the delete at that row. COUNT comes
        ' back as a Long.
        bo.Save("D")
        bo.PrSet("UserGroup_strCode", "BOS")
        bo.Save(BusinessObject.SaveMode.DELETE)
        Assert.Equal(0L, Engine.GetValue("SELECT COUNT(*) FROM tblBoGroup WHERE UserGroup_strCode LIKE 'BO%'"))
    End Sub

    <Fact>
    Public Sub D4_SaveErrorsAndAdditionalSql()
        Dim bo As BusinessObject = Group()
        bo.PrSet("UserGroup_strCode", "BOK")
        ' A value starting with [SQL] is sent as an expression, so the name is stored as ABC. In
        ' the extra statement, [PK] takes the key and {who} takes the delegate's text, here
        ' N'bok'.
        bo.PrSet("UserGroup_strName", "[SQL]UPPER(N'abc')")
        bo.PlaceHolderDelegates.Add("{who}", Function(b) "N'" & CStr(b.Pr("UserGroup_strCode")).ToLower & "'")
        bo.Save("INSERT", New List(Of String) From {"INSERT INTO tblBoGroupMember VALUES ('BOM', [PK], {who})"})
        Assert.Equal("ABC~BOK~bok", Engine.GetValue("SELECT CONCAT_WS('~', UserGroup_strName, m.UserGroup_strCode, Member_strName) FROM tblBoGroup g JOIN tblBoGroupMember m ON m.UserGroup_strCode = g.UserGroup_strCode"))

        Dim ex = Assert.Throws(Of BusinessObjectSaveException)(Sub() bo.Save("DELETE"))
        Assert.Equal((DBErrorType.FK_CONSTRAINT, True), (ex.DBErrorType, ex.DBErrorNumbers.Contains(547)))
        Assert.Contains("could not be deleted", ex.Message)

        bo.PrSet("UserGroup_strCode", "BOL")
        ' The second identical member insert is a duplicate key. The count staying at 1 shows that
        ' BOL's own insert was undone with it.
        ex = Assert.Throws(Of BusinessObjectSaveException)(Sub() bo.Save("A", New List(Of String) From {
            "INSERT INTO tblBoGroupMember VALUES ('BON', [PK], NULL)", "INSERT INTO tblBoGroupMember VALUES ('BON', [PK], NULL)"}))
        Assert.Equal(DBErrorType.DUPLICATE_KEY, ex.DBErrorType)
        Assert.Equal(1L, Engine.GetValue("SELECT COUNT(*) FROM tblBoGroup WHERE UserGroup_strCode LIKE 'BO%'"))

        bo = Group()
        bo.PrSet("UserGroup_strName", "x")
        ' A delete with no key and an unknown mode X both report MISSING_ARGS_ERROR.
        Assert.Equal(DBErrorType.MISSING_ARGS_ERROR, Assert.Throws(Of BusinessObjectSaveException)(Sub() bo.Save("DELETE")).DBErrorType)
        bo.PrSet("UserGroup_strCode", "BOZ")
        Assert.Equal(DBErrorType.MISSING_ARGS_ERROR, Assert.Throws(Of BusinessObjectSaveException)(Sub() bo.Save("X")).DBErrorType)
        bo.PrSet("UserGroup_strName", "x")
        ' Updating BOZ, which was never inserted, throws with the default setting; with
        ' ErrorIfFieldNotExist turned off, the same update goes through.
        Assert.StartsWith("An error was encountered while attempting to save", Assert.Throws(Of BusinessObjectSaveException)(Sub() bo.Save("UPDATE")).Message)
        bo.ErrorIfFieldNotExist = False
        bo.PrSet("UserGroup_strName", "x")
        bo.Save("UPDATE")
    End Sub

End Class
