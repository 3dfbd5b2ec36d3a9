Imports Microsoft.Win32
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>


''' <summary>
''' A temp Calrevel root named by the (Mono file-backed) registry, and the database of the SQL
''' Server stand-in, reached through a VDF written with Config.Invoke as an application would.
''' </summary>
Friend Module TestEnv

    Friend Const AppId As String = "CALTEST"
    Friend ReadOnly Root As String = CreateRoot()

    Private Function CreateRoot() As String
        ' One root a database name, made anew each run (the test host ends without ProcessExit).
        Dim dir As String = Path.Combine(Path.GetTempPath(), "calrevel-tests-" & If(Environment.GetEnvironmentVariable("CALREVEL_DB"), "calrevel"))
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(Path.Combine(dir, "ConfigDB"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient")
            key.SetValue("InstallLocation", dir)
        End Using
        Config.Invoke(New Object() {"WriteConfigOverride", AppId, DbConfig, Path.Combine(dir, "ConfigDB", AppId & ".vdf")})
        Return dir
    End Function

    ''' <summary>The VDF content for the stand-in's database (R= names its provider).</summary>
    Friend ReadOnly Property DbConfig As String
        Get
            Return "|S=127.0.0.1|D=" & If(Environment.GetEnvironmentVariable("CALREVEL_DB"), "calrevel") & "|U=calrevel|P=calrevel|R=SqlServerStandIn|I=N|"
        End Get
    End Property

    ''' <summary>An engine on the test database, configured as an application's would be.</summary>
    Friend Function NewEngine() As DCEngine
        Dim unused As String = Root
        Return New DCEngine With {.UseINI = True, .AppId = AppId}
    End Function

    ''' <summary>Runs SQL on a fresh engine and fails the test when it fails.</summary>
    Friend Sub Sql(ByVal ParamArray statements As String())
        Using engine As DCEngine = NewEngine()
            For Each statement As String In statements
                Assert.True(engine.Exec(statement), statement)
            Next
        End Using
    End Sub

End Module
