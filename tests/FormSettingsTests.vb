''' <summary>
''' Saves a settings object to the database through an engine and loads it into a second one. The
''' test checks that values come back as text with markup characters intact, that loading drops
''' entries already held, and that saving no settings leaves nothing to load.
''' </summary>
Public Class FormSettingsTests

    Private Shared Function NewSettings() As FormSettings
        Return New FormSettings With {.DomainId = "SalesV4", .FormId = "frmOrders", .UserNo = 7}
    End Function

    <Fact>
    Public Sub D15_PersistThenLoad()
        Using engine As DCEngine = NewEngine()
            Dim saved As FormSettings = NewSettings()
            saved.Write("Width", 640)
            saved.Write("Caption", "Orders <all> & more")
            Assert.True(saved.PersistToDB(engine))
            ' A DomainId of SalesV4 is expected to be stored under the app id Sales for user 7.
            Assert.Equal("Sales", engine.GetValue("SELECT ModOption_strAppId FROM tblModuleOption WHERE ModOption_intUserNo = 7"))

            Dim loaded As FormSettings = NewSettings()
            loaded.Write("Stale", "x")
            Assert.True(loaded.LoadFromDB(engine))
            Assert.Equal("640", loaded.Read("Width"))
            Assert.Equal("Orders <all> & more", loaded.Read("Caption", ""))
            Assert.False(loaded.ContainsSetting("Stale"))

            ' No settings saves an empty row, which loads as no settings.
            saved.ClearSettings()
            Assert.True(saved.PersistToDB(engine))
            Assert.True(loaded.LoadFromDB(engine))
            Assert.False(loaded.ContainsSetting("Width"))
        End Using
    End Sub

End Class
