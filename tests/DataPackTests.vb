Imports System.Threading

Namespace Global.CalrevelCommon.Tests

    ''' <summary>The custom auditor named "CalrevelCommon.Tests" in tblConfigure: this assembly, beside the application.</summary>
    Public Class Auditor
        Implements ICustomAuditor

        ''' <summary>
        ''' Shared so the test can read the calls made on an instance it never holds. The list keeps
        ''' every interface call in order so D11 can compare the exact sequence.
        ''' </summary>
        Public Shared ReadOnly Calls As New List(Of String)

        Public Function Init(ByVal stamp As Date, ByVal program As String, ByVal dll As String, ByVal userId As String, ByVal userName As String, ByVal workstation As String) As Boolean Implements ICustomAuditor.Init
            Calls.Add(String.Join("|", "Init", program, dll, userId, userName, workstation))
            Return True
        End Function

        Public Function SetDbEngine(ByRef engine As DCEngine) As Boolean Implements ICustomAuditor.SetDbEngine
            Calls.Add("Engine")
            Return True
        End Function

        Public Function Add(ByVal action As DbAction, ByVal table As String, ByVal where As String, ByVal reserved As String) As Boolean Implements ICustomAuditor.Add
            ' action is an enum, so Join writes its name: Insert for the code i and Unknown for
            ' LO, as D11 expects.
            Calls.Add(String.Join("|", "Add", action, table, where, reserved))
            Return True
        End Function

        Public Function DoActionsBeforeDBWrite() As Boolean Implements IAuditor.DoActionsBeforeDBWrite
            Calls.Add("Before")
            Return True
        End Function

        Public Function WriteAuditDetails() As Boolean Implements IAuditor.WriteAuditDetails
            Calls.Add("Write")
            Return True
        End Function
    End Class

End Namespace

Public Class DataPackTests

    ''' <summary>
    ''' Common projection for the audit checks. The expected strings join the columns with a bar and
    ''' the rows with a semicolon.
    ''' </summary>
    Private Const AuditColumns As String = "SELECT User_intUserNo, Workstation_strCode, Aud_strProgramDesc, Aud_strProgramCode, Aud_strDBAction, Aud_strDBObject, Aud_strWhereClause, Aud_strSQL FROM tblAuditLog "

    ''' <summary>
    ''' Gives an empty string when no log exists, so the Contains and DoesNotContain checks still
    ''' run instead of throwing.
    ''' </summary>
    Private Shared Function ReadLog(ByVal name As String) As String
        Dim file As String = Path.Combine(Root, "Log", name & ".log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>
    ''' Reads the audit timestamps in ascending order through a fresh engine.
    ''' </summary>
    Private Shared Function Stamps() As Date()
        Using engine As DCEngine = NewEngine()
            Dim list As DCList = Nothing
            engine.GetList("SELECT Aud_dtmDateTime FROM tblAuditLog ORDER BY Aud_dtmDateTime", list)
            Return list.DataTable.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))).ToArray
        End Using
    End Function

    <Fact>
    Public Sub D7_SetAuditEnvironment()
        Reset()
        ' Auditing is switched on for this test only. The Finally block calls Configure with no
        ' arguments.
        Configure("AuditingEnabled", "Y")
        Try
            Using engine As DCEngine = NewEngine()
                Dim item As New BusinessObject
                item.InitDataPack("tblCollItem", "Item_strCode", engine)
                item.PKCreateMode = BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE
                ' Each of the three writers gets its own program, DLL, user and workstation, so
                ' every expected row shows which writer audited which change.
                item.SetAuditEnvironment("Items", "ITEMS.DLL", "5", "WS1")
                item.PrSet("Item_strCode", "A1")
                item.Save("INSERT")

                Dim pack As New DataPack With {.DBEngine = engine}
                pack.SetTable("tblCollItem")
                pack.SetPrimaryKey("Item_strCode")
                pack.SetAuditEnvironment("Pack", "PACK.DLL", "6", "WS2")
                pack.SetField("Item_strCode", "A1")
                pack.SetField("Item_strName", "Alpha")
                Assert.True(pack.SaveData(DataPack.SaveMode.UPDATE))

                Dim items As New BusinessObjectCollection(Of BusinessObject)(engine, "tblCollItem", "Item_strCode", BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE)
                items.SetAuditEnvironment("Collection", "COLL.DLL", "7", "WS3")
                items.LoadBusinessObjectsForSQL("SELECT * FROM tblCollItem")
                items.Save(items.Items)
                ' Waiting over a second before CaptureAuditTime gives the last batch a later
                ' stamp. The final assertion needs the last two stamps to differ, which a gap of
                ' less than a second might not give.
                Thread.Sleep(1100)
                items.CaptureAuditTime()
                items.Clear()
                items.Add(New BusinessObject)
                items(0).PrSet("Item_strCode", "A2")
                items.Save()
            End Using
            ' Where clauses use N-prefixed literals. The SQL column stays empty because
            ' AuditingRecordSQL is not set.
            Assert.Equal("5|WS1|Items|ITEMS.DLL|I|tblCollItem|Item_strCode = N'A1'|;6|WS2|Pack|PACK.DLL|U|tblCollItem|Item_strCode = N'A1'|;" &
                         "7|WS3|Collection|COLL.DLL|D|tblCollItem|Item_strCode = N'A1'|;7|WS3|Collection|COLL.DLL|I|tblCollItem|Item_strCode = N'A2'|",
                         Rows(AuditColumns & "ORDER BY User_intUserNo, Aud_dtmDateTime"))
            Dim times As Date() = Stamps()
            Assert.True(times(3) > times(2))
        Finally
            Configure()
        End Try
    End Sub

    ''' <summary>
    ''' Runs one auditing round under the given tblConfigure settings and returns the resulting log
    ''' rows. Calls is cleared first so that each round's custom-auditor calls stand alone.
    ''' </summary>
    Private Shared Function Audit(ByVal ParamArray settings As String()) As String
        Sql("DELETE FROM tblAuditLog")
        Configure(settings)
        CalrevelCommon.Tests.Auditor.Calls.Clear()
        Dim auditor As New DataPack.Auditor
        ' The last argument shifts the audit timestamps. D11 checks that the stored stamp is about
        ' two hours ahead of Now.
        auditor.Init("Program", "PROG.DLL", "9", "WS9", "", AppId, TimeSpan.FromHours(2))
        ' A lower-case i is stored as I, and the leading spaces and the word where are stripped
        ' from the clause, as the expected rows show.
        auditor.Add("i", "tblCinema", "  where Cinema_strCode = '1'", "INSERT 1")
        ' A Nothing where clause is stored as empty.
        auditor.Add("LO", "tblUser", Nothing, "")
        ' An unrecognised action code throws and adds no row.
        Assert.Throws(Of ApplicationException)(Function() auditor.Add("X", "tblUser", "", ""))
        Assert.True(auditor.DoActionsBeforeDBWrite())
        Assert.True(auditor.WriteAuditDetails())
        Return Rows(AuditColumns & "ORDER BY Aud_strDBAction")
    End Function

    <Fact>
    Public Sub D11_Auditor()
        Try
            ' The value yes counts as enabled, and AuditingRecordSQL keeps the SQL text. The
            ' custom auditor sees Init, then the engine, each Add, Before, and finally Write.
            Assert.Equal("9|WS9|Program|PROG.DLL|I|tblCinema|Cinema_strCode = '1'|INSERT 1;9|WS9|Program|PROG.DLL|LO|tblUser||",
                         Audit("AuditingEnabled", "yes", "AuditingRecordSQL", "Y", "AuditingCustomDLLName", "CalrevelCommon.Tests"))
            Assert.Equal("Init|Program|PROG.DLL|9||WS9;Engine;Add|Insert|tblCinema|Cinema_strCode = '1'|;Add|Unknown|tblUser||;Before;Write",
                         String.Join(";", CalrevelCommon.Tests.Auditor.Calls))
            ' The two-hour offset given to Init shows up in the stored time, within 5 seconds.
            Assert.InRange((Stamps()(0) - Now.AddHours(2)).TotalSeconds, -5, 5)
            ' The stamp is sent as a value: the DCEngine log holds no GETDATE.
            Assert.DoesNotContain("GETDATE", ReadLog("DCEngine"))

            ' With HeadOfficeFlag set, the custom auditor gets no calls at all, yet the two
            ' built-in rows are still written, without SQL text.
            Assert.Equal("9|WS9|Program|PROG.DLL|I|tblCinema|Cinema_strCode = '1'|;9|WS9|Program|PROG.DLL|LO|tblUser||",
                         Audit("AuditingEnabled", "Y", "HeadOfficeFlag", "Y", "AuditingCustomDLLName", "CalrevelCommon.Tests"))
            Assert.Empty(CalrevelCommon.Tests.Auditor.Calls)

            ' An unknown custom auditor is logged, including a VB6 message, and both built-in rows
            ' are still written.
            Assert.Equal(2, Audit("AuditingEnabled", "Y", "AuditingCustomDLLName", "NoSuchAuditor").Split(";"c).Length)
            Assert.Contains("Unable to locate Custom Auditor 'NoSuchAuditor'", ReadLog("visDataPack.Auditor"))
            Assert.Contains("VB6 Custom Auditor 'NoSuchAuditor'", ReadLog("visDataPack.Auditor"))

            ' N turns auditing off: no rows are written and no custom calls are made.
            Assert.Equal("", Audit("AuditingEnabled", "N", "AuditingCustomDLLName", "CalrevelCommon.Tests"))
            Assert.Empty(CalrevelCommon.Tests.Auditor.Calls)
        Finally
            Configure()
        End Try
    End Sub

    <Fact>
    Public Sub D10_DataPack()
        Reset()
        Using engine As DCEngine = NewEngine()
            Dim pack As New DataPack With {.DBEngine = engine}
            pack.SetTable("tblCollItem")
            pack.SetPrimaryKey("Item_strCode")
            ' Loads the column metadata. GetFieldLen then gives 10 for the code column,
            ' Integer.MaxValue for the numeric column and -1 for an unknown name.
            Assert.True(pack.GetTableStructureInfo())
            Assert.Equal({10, Integer.MaxValue, -1}, {pack.GetFieldLen("Item_strCode"), pack.GetFieldLen("Item_intQty"), pack.GetFieldLen("Item_strNone")})
            ' A smallint with precision 5 is capped at its type limit, 32767, rather than at
            ' 99999.
            Assert.Equal(32767, DataPack.GetMaxWholeValue("smallint", 5, 0))
            ' An empty table gives the first code, zero-padded to the column length of 10.
            Assert.Equal("0000000001", pack.GetNewCode("tblCollItem", "Item_strCode"))

            ' The key is supplied by hand, so the pack must not generate one.
            pack.PKCreateMode = DataPack.PrimaryKeyCreateMode.SKIPAUTOCREATE
            pack.SetField("Item_strCode", "A1")
            pack.SetField("Item_strName", "Alpha")
            Assert.True(pack.SaveData(DataPack.SaveMode.INSERT))
            pack.SetField("Item_strCode", "A1")
            ' A duplicate-key insert through the string overload returns False instead of
            ' throwing.
            Assert.False(pack.SaveData("INSERT"))
            Assert.Equal("Alpha", pack.GetBusinessObject("A1").Pr("Item_strName"))

            Dim other As New BusinessObject
            other.InitDataPack("tblCollItem", "Item_strCode", engine)
            other.PKCreateMode = BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE
            other.PrSet("Item_strCode", "A2")
            other.PrSet("Item_strName", "Beta")
            ' The extra statement built from Log with PK leaves exactly one row, A2, in
            ' tblCollLog. The UPDATE passes no list and adds nothing.
            pack.SaveBusinessObject(other, "INSERT", New List(Of String) From {Log("[PK]")})
            other.PrSet("Item_strName", "Gamma")
            pack.SaveBusinessObject(other, "UPDATE")
            Assert.Equal("A2", Rows("SELECT Log_strText FROM tblCollLog"))

            ' This adds a second key column, so GetBusinessObject takes the values joined with a
            ' tilde in key order. A single value, or a list whose values don't match, finds
            ' nothing.
            pack.SetPrimaryKey("Item_strName")
            Assert.Equal("A2", pack.GetBusinessObject("A2~Gamma").Pr("Item_strCode"))
            Assert.Null(pack.GetBusinessObject("A2"))
            Assert.Null(pack.GetBusinessObject(New List(Of String) From {"A2", "Beta"}))
            ' With no key columns left, every lookup returns Nothing.
            pack.ClearPrimaryKeys()
            Assert.Null(pack.GetBusinessObject("A2"))

            ' Returns the first row of the query (A2 here, because of DESC order), or Nothing when
            ' the query gives no rows.
            Assert.Equal("Gamma", pack.GetBusinessObjectForSQL("SELECT * FROM tblCollItem ORDER BY Item_strCode DESC").Pr("Item_strName"))
            Assert.Null(pack.GetBusinessObjectForSQL("SELECT * FROM tblCollItem WHERE 1 = 0"))
            Dim all As BusinessObjectCollection = pack.GetBusinessObjectsForSQL("SELECT * FROM tblCollItem ORDER BY Item_strCode")
            Assert.Equal("A1,A2", String.Join(",", all.Items.Select(Function(i) i.Pr("Item_strCode"))))
            ' A query with no rows gives an empty collection, whereas a failing query gives
            ' Nothing.
            Assert.Equal(0, pack.GetBusinessObjectsForSQL("SELECT * FROM tblCollItem WHERE 1 = 0").Count)
            Assert.Null(pack.GetBusinessObjectsForSQL("SELECT * FROM tblNoSuchTable"))

            ' SQLIDENTITY lets the database assign Log_intId, and the value is read back into
            ' LastIdentityPK.
            Dim logs As New DataPack With {.DBEngine = engine, .PKCreateMode = DataPack.PrimaryKeyCreateMode.SQLIDENTITY}
            logs.SetTable("tblCollLog")
            logs.SetPrimaryKey("Log_intId")
            logs.SetField("Log_strText", "identity")
            Assert.True(logs.SaveData())
            Dim id As Integer = CInt(engine.GetValue("SELECT Log_intId FROM tblCollLog WHERE Log_strText = 'identity'"))
            Assert.Equal(id, logs.LastIdentityPK)
            ' Another session's insert does not change this session's identity.
            Sql(Log("'other'"))
            Assert.True(logs.WriteData())
            Assert.Equal(id, logs.LastIdentityPK)
        End Using
    End Sub

End Class
