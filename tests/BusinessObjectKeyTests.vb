Public Class BusinessObjectKeyTests
    Implements IDisposable

    ''' <summary>
    ''' These are the table and key column most tests use; Bo defaults to them, so only the identity
    ''' tests name another table.
    ''' </summary>
    Private Const Table As String = "tblBoKey", Code As String = "BoKey_strCode"
    Private ReadOnly Engine As DCEngine = NewEngine()

    Private Function Bo(ByVal mode As BusinessObject.PrimaryKeyCreateMode, Optional ByVal table As String = Table, Optional ByVal key As String = Code) As BusinessObject
        Dim result As New BusinessObject With {.PKCreateMode = mode}
        result.InitDataPack(table, key, Engine)
        Return result
    End Function

    ''' <summary>
    ''' This replaces tblBoKey's rows with exactly these codes in one multi-row INSERT:
    ''' Codes("0001", "0003") sends VALUES ('0001'), ('0003').
    ''' </summary>
    Private Sub Codes(ByVal ParamArray values As String())
        Sql("DELETE FROM tblBoKey", "INSERT INTO tblBoKey (BoKey_strCode) VALUES ('" & String.Join("'), ('", values) & "')")
    End Sub

    ''' <summary>
    ''' This runs after each test, so every test starts with no rows in the three key tables and
    ''' without the head-office flag.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM tblBoKey", "DELETE FROM tblUniqueKey", "DELETE FROM tblBoIdent", "DELETE FROM tblConfigure WHERE Configure_strName = 'HEADOFFICEFLAG'")
        Engine.Dispose()
    End Sub

    <Fact>
    Public Sub D5_AutoCreateStandard()
        Dim std As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        std.PrSet("BoKey_strName", "first")
        std.Save("INSERT")
        Assert.Equal("0001", std.Pr(Code))
        Assert.Equal("first", Engine.GetValue("SELECT BoKey_strName FROM tblBoKey WHERE BoKey_strCode = '0001'"))

        ' With 0001, 0002, 0004 and ABC stored, the next code is 0005, one above the highest
        ' numeric code: the gap 0003 is not offered and ABC is passed over. The call without True
        ' reserves nothing, so the call with True gives 0005 again and keeps it as used, and the
        ' next one gives 0006.
        Codes("0001", "0002", "0004", "ABC")
        Assert.Equal("0005", std.GetNewCode(Table, Code))
        Assert.Equal("0005", std.GetNewCode(Table, Code, True))
        Assert.Equal("0006", std.GetNewCode(Table, Code, True))
        Assert.Equal("0005|0006", std.GetUsedPkCodes(Table, Code))
        Dim other As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        ' Handing the used list to a second object makes it skip 0005 and 0006 too, giving 0007;
        ' without padding its code is 5, not 0005.
        other.SetUsedPkCodes(Table, Code, "0005|0006")
        Assert.Equal("0007", other.GetNewCode(Table, Code, True))
        other.PKPadding = False
        Assert.Equal("5", other.GetNewCode(Table, Code))

        ' Here the highest code is 9999, the four-digit limit, so the gap 0002 is given. With only
        ' 9998 and 9999 stored, no code comes out although 0001 is free.
        Codes("0001", "0003", "9999")
        Assert.Equal("0002", std.GetNewCode(Table, Code))
        Codes("9998", "9999")
        Assert.Equal("A new unique key could not be auto generated for this record.", Assert.Throws(Of ApplicationException)(Function() std.GetNewCode(Table, Code)).Message)

        ' With HEADOFFICEFLAG set to Y the prefix is HO, and since HO01 is taken the code is HO02.
        ' Without the flag the expected prefix is 01, and 0101 is the first code with it.
        Codes("HO01", "0001")
        Sql("INSERT INTO tblConfigure VALUES ('HEADOFFICEFLAG', 'Y')")
        Dim branch As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        branch.IncludeBranchCodeInKey = True
        Assert.Equal("HO02", branch.GetNewCode(Table, Code))
        Sql("DELETE FROM tblConfigure WHERE Configure_strName = 'HEADOFFICEFLAG'")
        branch = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        branch.IncludeBranchCodeInKey = True
        Assert.Equal("0101", branch.GetNewCode(Table, Code))
    End Sub

    <Fact>
    Public Sub D5_KeyProcedures()
        ' Codes 0001 to 0009 are stored except 0005. Alphanumeric mode with its default
        ' KeysToSelect gives no code; asking for two keys, the save takes the gap 0005 and buffers
        ' 000A, which follows 0009 in this mode.
        Codes("0001", "0002", "0003", "0004", "0006", "0007", "0008", "0009")
        Dim alpha As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.ALPHANUMERIC)
        Assert.Throws(Of ApplicationException)(Function() alpha.GetNewCode(Table, Code))
        alpha.KeysToSelect = 2
        alpha.Save("INSERT")
        Assert.Equal("0005", alpha.Pr(Code))
        Assert.Equal({"000A"}, alpha.GetBufferedPkCodes(Table, Code).Keys)
        ' Once the buffer is emptied and 000A is marked used, a reserving call gives 000B, and
        ' 000B joins the used list.
        alpha.SetBufferedPkCodes(Table, Code, New Dictionary(Of String, String))
        alpha.KeysToSelect = 1
        alpha.SetUsedPkCodes(Table, Code, "000A")
        Assert.Equal("000B", alpha.GetNewCode(Table, Code, True))
        Assert.Equal("000A|000B", alpha.GetUsedPkCodes(Table, Code))

        ' The table now holds 0001 to 0009 without 0002. Fill-gaps mode gives 0002, then 0010 even
        ' though 0002 was never saved.
        Dim gaps As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.FILLGAPS)
        Sql("DELETE FROM tblBoKey WHERE BoKey_strCode = '0002'")
        gaps.KeysToSelect = 2
        Assert.Equal("0002", gaps.GetNewCode(Table, Code))
        Assert.Equal("0010", gaps.GetNewCode(Table, Code))

        ' Asking for three keys returns 0010 and buffers 0011 and 0012. A buffer set by hand is
        ' drawn from, so 0099 comes back.
        Dim block As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        block.KeysToSelect = 3
        Assert.Equal("0010", block.GetNewCode(Table, Code))
        Assert.Equal({"0011", "0012"}, block.GetBufferedPkCodes(Table, Code).Keys)
        block.SetBufferedPkCodes(Table, Code, New Dictionary(Of String, String) From {{"0099", "0099"}})
        Assert.Equal("0099", block.GetNewCode(Table, Code))
        ' A fresh object expects 0013, so codes handed out earlier stay taken although none
        ' reached the table.
        block = Bo(BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
        block.KeysToSelect = 1
        Assert.Equal("0013", block.GetNewCode(Table, Code))
    End Sub

    <Fact>
    Public Sub D5_SqlIdentity()
        ' The database assigns BoIdent_intId. The extra statement's [PK] takes the new value, so
        ' the quantity it writes equals the identity, and LastIdentityPK and the key property must
        ' both match it.
        Dim ident As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.SQLIDENTITY, "tblBoIdent", "BoIdent_intId")
        ident.PrSet("BoIdent_strName", "sql")
        ident.Save("INSERT", New List(Of String) From {"UPDATE tblBoIdent SET BoIdent_intQty = [PK] WHERE BoIdent_intId = [PK]"})
        Dim id As Integer = Engine.GetValue("SELECT BoIdent_intQty FROM tblBoIdent WHERE BoIdent_strName = 'sql'")
        Assert.Equal((id, id), (ident.LastIdentityPK, ident.Pr("BoIdent_intId")))

        ident.InitStoredProcedure("spBoIdentAdd", BusinessObject.StoredProcedureTypeFlag.INSERT)
        ident.PrSet("BoIdent_strName", "proc")
        ident.Save("INSERT")
        Assert.Equal(Engine.GetValue("SELECT BoIdent_intId FROM tblBoIdent WHERE BoIdent_strName = 'proc'"), ident.LastIdentityPK)
        Assert.Equal(ident.LastIdentityPK, ident.Pr("BoIdent_intId"))
    End Sub

    <Fact>
    Public Sub D6_StoredProcedures()
        Dim ident As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.SQLIDENTITY, "tblBoIdent", "BoIdent_intId")
        ident.InitStoredProcedure("spBoIdentInsert", BusinessObject.StoredProcedureTypeFlag.INSERT)
        ident.PrSet("BoIdent_strName", "first")
        ident.PrSet("BoIdent_intQty", 1)
        ident.Save("INSERT")
        Dim id As Integer = ident.LastIdentityPK
        Assert.Equal(Engine.GetValue("SELECT BoIdent_intId FROM tblBoIdent WHERE BoIdent_strName = 'first'"), id)
        ' The test expects the insert procedure to reject a quantity of -1.
        ident.PrSet("BoIdent_intQty", -1)
        Assert.Throws(Of BusinessObjectSaveException)(Sub() ident.Save("INSERT"))

        Dim proc As BusinessObject = Bo(BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE, "tblBoIdent", "BoIdent_intId")
        ' This maps the key property to the parameter named id for the read and update procedures;
        ' the delete procedure gets no map.
        Dim map As New Dictionary(Of String, String) From {{"BoIdent_intId", "id"}}
        proc.InitStoredProcedure("spBoIdentRead", BusinessObject.StoredProcedureTypeFlag.READ, map)
        proc.InitStoredProcedure("spBoIdentUpdate", BusinessObject.StoredProcedureTypeFlag.UPDATE, map)
        proc.InitStoredProcedure("spBoIdentDelete", BusinessObject.StoredProcedureTypeFlag.DELETE)
        Assert.True(proc.Load(id))
        Assert.Equal("first", proc.Pr("BoIdent_strName"))
        proc.PrSet("BoIdent_strName", "second")
        proc.Save("UPDATE")
        ' The failed update leaves the row with name second and quantity 1.
        proc.PrSet("BoIdent_intQty", -1)
        Assert.Throws(Of BusinessObjectSaveException)(Sub() proc.Save("UPDATE"))
        Assert.Equal("second~1", Engine.GetValue("SELECT CONCAT_WS('~', BoIdent_strName, BoIdent_intQty) FROM tblBoIdent"))

        ' With the procedures cleared, the update runs as plain SQL and stores -1.
        proc.ClearStoredProcedure()
        proc.PrSet("BoIdent_intQty", -1)
        proc.Save("UPDATE")
        Assert.Equal(-1, Engine.GetValue("SELECT BoIdent_intQty FROM tblBoIdent"))
        ' A delete through the procedure empties the table, and a second delete of the same key
        ' throws.
        proc.InitStoredProcedure("spBoIdentDelete", BusinessObject.StoredProcedureTypeFlag.DELETE)
        proc.Save("DELETE")
        Assert.Equal(0L, Engine.GetValue("SELECT COUNT(*) FROM tblBoIdent"))
        Assert.Throws(Of BusinessObjectSaveException)(Sub() proc.Save("DELETE"))
    End Sub

End Class
