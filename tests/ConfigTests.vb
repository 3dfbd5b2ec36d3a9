Imports System.Reflection
Imports Microsoft.Win32

Public Class ConfigTests

    Private Shared ReadOnly RootDir As String = TestEnv.Root & "/"

    Private Shared Function Cfg(ByVal ParamArray args As Object()) As String
        ' The first argument is the Config method name and the rest are its arguments.
        Return Config.Invoke(args)
    End Function

    ''' <summary>
    ''' Creates the file's folder, writes the lines and returns the path so calls can be used
    ''' inline.
    ''' </summary>
    Private Shared Function Lay(ByVal name As String, ByVal ParamArray lines As String()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(name))
        File.WriteAllLines(name, lines)
        Return name
    End Function

    ''' <summary>A folder as an INI file names it, in the Windows form (MONO_IOMAP maps it back).</summary>
    Private Shared Function Win(ByVal folder As String) As String
        Return folder.TrimEnd("/"c).Replace("/", "\")
    End Function

    ''' <summary>HasAppSwitch keeps its first answer for the process; tests that depend on it start from none.</summary>
    Private Shared Sub ForgetAppSwitch()
        ' Uses reflection to set the private static field behind HasAppSwitch to Nothing, so the
        ' next call looks the answer up again.
        GetType(Config).Assembly.GetType("Calrevel.Common.ConfigBase").GetField("_hasAppSwitch", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub C1_IniSettings()
        Dim ini As String = Config.GetCalrevelConfigPath() & "C1App.ini"
        ' A missing key returns the default and also writes it into the app's ini, as the file
        ' check shows.
        Assert.Equal("Blue", Config.GetIniSetting("C1App", "Main", "Colour", "Blue"))
        Assert.Contains("Colour=Blue", File.ReadAllText(ini))
        Assert.True(Config.SetIniSetting("C1App", "Main", "Colour", "Red"))
        ' Section and key names match regardless of case.
        Assert.Equal("Red", Config.GetIniSetting("C1App", "MAIN", "colour", "Blue"))
        Assert.Equal("Red", Config.GetIniSetting("", "Main", "Colour", "x", ini))
        ' A section comes back as key=value entries, each ending in a null character.
        Assert.Equal("Colour=Red" & vbNullChar, Config.GetIniSection("Main", ini))

        Dim appIni As String = Config.GetAppPath() & "C1AppRoot.ini"
        Try
            ' The True flag puts the ini in the application folder. It comes before the default in
            ' GetIniSetting but last in SetIniSetting.
            Assert.Equal("d", Config.GetIniSetting("C1AppRoot", "S", "K", True, "d"))
            Assert.True(Config.SetIniSetting("C1AppRoot", "S", "K", "v", True))
            Assert.Equal("v", Config.GetIniSetting("", "S", "K", "x", appIni))
        Finally
            File.Delete(appIni)
        End Try
    End Sub

    <Fact>
    Public Sub C1_IniRules()
        Dim dir As String = Config.GetCalrevelConfigPath()
        Lay(dir & "Sample_C1Sample.ini", "[S]", "K=sample")
        ' With no C1Sample.ini present, the value is read from the file carrying the Sample_
        ' prefix.
        Assert.Equal("sample", Config.GetIniSetting("C1Sample", "S", "K", "d"))

        Dim ini As String = Lay(dir & "C1Rules.ini", "[Main]", "Blank=")
        ' An empty value counts as missing, so the default is returned both by app name and by
        ' explicit path.
        Assert.Equal("filled", Config.GetIniSetting("C1Rules", "Main", "Blank", "filled"))
        Assert.Equal("filled", Config.GetIniSetting("", "Main", "Blank", "x", ini))

        Dim longValue As New String("v"c, 250)
        Assert.True(Config.SetIniSetting("C1Rules", "Long", "Value", longValue))
        Assert.Equal(longValue, Config.GetIniSetting("C1Rules", "Long", "Value"))
        For i As Integer = 1 To 60
            Config.SetIniSetting("C1Rules", "Many", "Key" & i, "value number " & i)
        Next
        Dim section As String() = Config.GetIniSection("Many", ini).Split(CChar(vbNullChar))
        ' Each of the 60 entries ends in a null character, so splitting gives 61 parts with the
        ' last one empty, and index 59 holds Key60.
        Assert.Equal(61, section.Length)
        Assert.Equal("Key60=value number 60", section(59))

        Assert.Equal("d", Config.GetIniSetting("", "Main", "Blank", "d", dir & "None.ini"))
        ' A missing explicit file yields the default and, unlike the app-name lookup, is not
        ' created.
        Assert.False(File.Exists(dir & "None.ini"))
        Assert.Null(Config.GetIniSetting("", "Main", "Blank", CStr(Nothing), ""))
    End Sub

    <Fact>
    Public Sub C2_LogMessage()
        Assert.True(Config.LogMessage("C2App", "Card 4111 1111 1111 1111 used"))
        Assert.True(Config.LogMessage("C2App", "not written", New Object() {"first", Nothing, "5555555555554444"}))
        Dim lines As String() = File.ReadAllLines(Config.GetCalrevelLogPath() & "C2App.log")
        Assert.StartsWith("Log Date: ", lines(0))
        ' Each entry starts with a "Log Date: " line, followed by the message and a blank line.
        ' Card digits are masked with the first six and last four kept and the group spacing
        ' preserved.
        Assert.Equal(New String() {"Card 4111 11xx xxxx 1111 used", ""}, lines.Skip(1).Take(2))
        ' With an argument array the message text is not written. The elements follow one per
        ' line, Nothing as an empty line, then a blank line; lines(3) is the second header.
        Assert.Equal(New String() {"first", "", "555555xxxxxx4444", ""}, lines.Skip(4))

        Config.LogTraceMessage("C2App", "Load", "Stage 4111111111111111", "done")
        ' A trace line puts two spaces before Member, Stage and Detail and ends with a line feed,
        ' and the stage text is masked as well.
        Assert.Contains("  Member: Load  Stage: Stage 411111xxxxxx1111  Detail: done" & vbLf,
                        File.ReadAllText(Config.GetCalrevelLogPath() & "C2App.Trace.log"))

        Dim appLog As String = Config.GetAppPath() & "C2AppRoot.log"
        Try
            Assert.True(Config.LogMessage("C2AppRoot", "at app path", True))
            Assert.Contains("at app path", File.ReadAllText(appLog))
        Finally
            File.Delete(appLog)
        End Try
    End Sub

    <Fact>
    Public Sub C2_RemoveCardContent()
        ' 16 digits come out as six kept, six x and four kept. The 15-digit run below gives 6 + 5
        ' + 4 with the full stop kept.
        Assert.Equal("411111xxxxxx1111", Config.RemoveCardContent("4111111111111111"))
        Assert.Equal("Amex 378282xxxxx0005.", Config.RemoveCardContent("Amex 378282246310005."))
        ' Not every digit run is masked: this 16-digit run and the 4-digit one are left as they
        ' are.
        Assert.Equal("Ref 1234567890123456", Config.RemoveCardContent("Ref 1234567890123456"))
        Assert.Equal("Order 4111", Config.RemoveCardContent("Order 4111"))
        Assert.Null(Config.RemoveCardContent(Nothing))

        Dim input As Object() = {"pay 4111111111111111", Nothing, 5}
        ' The result is a new string array with Nothing as "" and numbers as text, and the input
        ' array is left unchanged.
        Assert.Equal(New String() {"pay 411111xxxxxx1111", "", "5"}, Config.RemoveCardContentFromArray(input))
        Assert.Equal("pay 4111111111111111", input(0))
        ' A value that is not an array comes back unchanged, and Nothing stays Nothing.
        Assert.Equal("text", Config.RemoveCardContentFromArray("text"))
        Assert.Null(Config.RemoveCardContentFromArray(Nothing))
    End Sub

    <Fact>
    Public Sub C3_Paths()
        Dim app As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        Assert.Equal(app, Config.GetAppPath())
        Assert.Equal("/", Config.GetExecDrive())
        Assert.Equal(RootDir, Config.GetCalrevelInstallPathFromReg())
        Assert.Equal(RootDir, Config.GetCalrevelRootPath())
        Assert.Equal(RootDir, Config.GetCalrevelDataPath())
        Assert.Equal(RootDir & "Config/", Config.GetCalrevelConfigPath())
        Assert.Equal(RootDir & "Log/", Config.GetCalrevelLogPath())
        Assert.Equal(RootDir & "Temp/", Config.GetCalrevelTempPath())
        Assert.True(Directory.Exists(RootDir & "Temp"))
        ' With True, each getter returns the application folder instead.
        For Each appRooted As String In {Config.GetCalrevelDataPath(True), Config.GetCalrevelConfigPath(True), Config.GetCalrevelLogPath(True), Config.GetCalrevelTempPath(True)}
            Assert.Equal(app, appRooted)
        Next
    End Sub

    <Fact>
    Public Sub C3_RootPathWithoutInstallPath()
        Dim comDir As String = Directory.CreateDirectory(RootDir & "Com").FullName
        Using install As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient", True),
              clsid As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\{C3}")
            Try
                ' With InstallLocation removed, the root comes from the registered COM server. The
                ' ProgID leads to the CLSID, then to InprocServer32 for the DLL type or
                ' LocalServer32 for the EXE type.
                install.DeleteValue("InstallLocation")
                Registry.ClassesRoot.CreateSubKey("visVersionChk.control\Clsid").SetValue("", "{C3}")
                clsid.CreateSubKey("InprocServer32").SetValue("", comDir & "/visVersionChk.dll")
                clsid.CreateSubKey("LocalServer32").SetValue("", "/opt/visVersionChk.exe")
                Assert.Equal(comDir & "/visVersionChk.dll", Config.GetCOMRegPath("visVersionChk.control", Config.COMType.DLL))
                Assert.Equal("/opt/visVersionChk.exe", Config.GetCOMRegPath("visVersionChk.control", Config.COMType.EXE))
                Assert.Equal("", Config.GetCOMRegPath("NoSuch.control", Config.COMType.DLL))

                Assert.True(String.IsNullOrEmpty(Config.GetCalrevelInstallPathFromReg()))
                ' The root falls back to the folder of the registered DLL, with a trailing slash.
                Assert.Equal(comDir & "/", Config.GetCalrevelRootPath())
                Registry.ClassesRoot.DeleteSubKeyTree("visVersionChk.control")
                ' Once the ProgID is gone, the (True, True) form returns "" while the plain form
                ' returns a fixed default folder.
                Assert.Equal("", Config.GetCalrevelRootPath(True, True))
                Assert.Equal("/Calrevel/", Config.GetCalrevelRootPath())
            Finally
                ' Restores the install location and removes the test keys even when an assertion
                ' failed.
                install.SetValue("InstallLocation", TestEnv.Root)
                Registry.ClassesRoot.DeleteSubKeyTree("visVersionChk.control", False)
                Registry.ClassesRoot.DeleteSubKeyTree("CLSID\{C3}", False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub C4_DatabaseConfig()
        Const Data As String = "|S=SRV1\CINEMA|D=db1|U=user1|P=pwd1|R=SQLOLEDB|I=N|"
        Dim vdf As String = RootDir & "ConfigDB/C4App.vdf"
        ' The override written to an explicit path is then found by ReadConfig by app name alone.
        Assert.Equal("OK", Cfg("WriteConfigOverride", "C4App", Data, vdf))
        Assert.Equal(Data, Cfg("ReadConfigOverride", vdf))
        Assert.Equal(Data, Cfg("ReadConfig", "C4App"))
        ' The expected strings show the R, S, D, U and P entries feeding provider, server,
        ' database, user and password. The RDO form is the ADO form without the Provider part.
        Assert.Equal("Provider=SQLOLEDB;Server=SRV1\CINEMA;Database=db1;UID=user1;PWD=pwd1;", Cfg("GetADOConnectString", "C4App"))
        Assert.Equal("Server=SRV1\CINEMA;Database=db1;UID=user1;PWD=pwd1;", Cfg("GetRDOConnectString", "C4App"))

        Const Secret As String = "A password longer than the key"
        Dim encrypted As String = Cfg("EncryptString", Secret)
        Assert.NotEqual(Secret, encrypted)
        Assert.Equal(Secret, Cfg("DecryptString", encrypted))
        ' The 30-character secret becomes 60 characters of hex digits and spaces, which decode
        ' back to the original.
        Assert.Matches("^[0-9A-F ]{60}$", Cfg("EncryptStringH", Secret))
        Assert.Equal(Secret, Cfg("DecryptStringH", Cfg("EncryptStringH", Secret)))

        ' Invoke with nothing, or with a method name but no arguments, returns "". An unknown
        ' method name throws.
        Assert.Equal("", Config.Invoke(Nothing))
        Assert.Equal("", Config.Invoke("ReadConfig"))
        Assert.Throws(Of InvalidOperationException)(Function() Cfg("ReadConfigs", "C4App"))
    End Sub

    <Fact>
    Public Sub C4_ConnectStringRules()
        Dim vdf As String = RootDir & "ConfigDB/C4Trusted.vdf"
        Cfg("WriteConfigOverride", "C4Trusted", "|S=SRV2|D=db2|U=ignored|R=SQLOLEDB|I=Y|", vdf)
        ' I=Y switches both strings to integrated security and leaves out the user even though U
        ' is set.
        Assert.Equal("Provider=SQLOLEDB;Server=SRV2;Database=db2;Integrated Security=SSPI;", Cfg("GetADOConnectString", "C4Trusted"))
        Assert.Equal("Server=SRV2;Database=db2;Trusted_Connection=Yes;", Cfg("GetRDOConnectString", "C4Trusted"))
        ' An unknown app or a missing file gives "".
        Assert.Equal("", Cfg("ReadConfig", "C4None"))
        Assert.Equal("", Cfg("GetADOConnectString", "C4None"))
        Assert.Equal("", Cfg("ReadConfigOverride", vdf & ".missing"))
    End Sub

    <Fact>
    Public Sub C4_ReadConfigFromDBControlFolder()
        Const First As String = "|S=srv1|D=one|U=u|P=p|R=prov|I=N|", Second As String = "|S=srv2|D=two|U=u|P=p|R=prov|I=N|"
        Dim server As String = Directory.CreateDirectory(RootDir & "Server/C4Ctl").FullName & "/"
        Dim cache As String = Config.GetCalrevelConfigPath() & "Cache/C4Ctl/C4DB.vdf"
        ' LocalControl.ini maps the database type to the server folder and AppControl.ini maps the
        ' app to that type. Both folders are written in backslash form.
        Lay(RootDir & "Control/LocalControl.ini", "[CONTROL]", "DBCONTROLFOLDER_VISTAHO_C4=" & Win(server))
        Lay(RootDir & "Control/AppControl.ini", "[APPDATABASETYPE]", "C4DB=VISTAHO_C4")
        Try
            Cfg("WriteConfigOverride", "C4DB", First, server & "C4DB.vdf")
            ' The app name matches regardless of case, and the mapped type counts as head office.
            Assert.Equal(Config.DatabaseType.HeadOffice, Config.GetAppDatabaseType("c4db"))
            Assert.Equal(First, Cfg("ReadConfig", "C4DB"))
            ' Reading from the server folder also copies the data into a local cache file.
            Assert.Equal(First, Cfg("ReadConfigOverride", cache))

            Cfg("WriteConfigOverride", "C4DB", Second, server & "C4DB.vdf")
            ' After the server copy changes, the recent cache is still used. Once the cache is
            ' dated two days back, ReadConfig fetches the new data and rewrites the cache.
            Assert.Equal("Provider=prov;Server=srv1;Database=one;UID=u;PWD=p;", Cfg("GetADOConnectString", "C4DB"))
            File.SetLastWriteTime(cache, Date.Now.AddDays(-2))
            Assert.Equal(Second, Cfg("ReadConfig", "C4DB"))
            Assert.Equal(Second, Cfg("ReadConfigOverride", cache))
        Finally
            Directory.Delete(RootDir & "Control", True)
        End Try
    End Sub

    <Fact>
    Public Sub C5_NamesAndTypes()
        Assert.Equal("Contoso Cinema", Config.GetProductDisplayName("cinema"))
        Assert.Equal("Signs-New", Config.GetProductDisplayName("SIGNS-NEW"))
        Assert.Equal(Config.ApplicationType.HeadOffice, Config.GetApplicationType("VistaHO_Site2"))
        Assert.Equal(Config.ApplicationType.Cinema, Config.GetApplicationType("calrevel"))
        ' Application type and database type are resolved separately, so this suffixed name has an
        ' unknown application type but a known database type.
        Assert.Equal(Config.ApplicationType.Unknown, Config.GetApplicationType("CALREVEL_2"))
        Assert.Equal(Config.DatabaseType.Cinema, Config.GetAppDatabaseType("CALREVEL_2"))
        Assert.Equal(Config.DatabaseType.WebFramework, Config.GetAppDatabaseType("VistaIT1"))
        Assert.Equal(Config.DatabaseType.Unknown, Config.GetAppDatabaseType("Other"))
        Assert.Equal(Config.DatabaseType.HeadOffice, Config.GetDatabaseType("vistaho"))
        ' GetDatabaseType matches a type name regardless of case, but not one with a suffix.
        Assert.Equal(Config.DatabaseType.Unknown, Config.GetDatabaseType("VISTAHO_1"))
        Assert.Equal("Crèche", Config.GetApplicationName(Config.ApplicationType.Creche))
        Assert.Equal("Staff Scheduling Head Office", Config.GetApplicationName("VERAHO1"))
        Assert.Equal("", Config.GetApplicationName("Other"))
        Assert.Equal("Connect", Config.GetDatabaseTypeName(Config.DatabaseType.WebFramework))
        Assert.Equal("Store and Forward", Config.GetDatabaseTypeName("vistastf"))
    End Sub

    <Fact>
    Public Sub C6_AppSwitch()
        Const Live As String = "|S=live|D=db|U=u|P=p|R=r|I=N|", Test As String = "|S=test|D=db|U=u|P=p|R=r|I=N|"
        Dim liveDir As String = Directory.CreateDirectory(RootDir & "Switch/Live").FullName
        Dim testDir As String = Directory.CreateDirectory(RootDir & "Switch/Test").FullName
        Cfg("WriteConfigOverride", "C6APP", Live, liveDir & "/C6APP.vdf")
        Cfg("WriteConfigOverride", "C6APP", Test, testDir & "/C6APP.vdf")
        ' The type's connections are listed under its name plus DATABASES, and the spaces around
        ' "Test = " are ignored. LocalControl.ini starts out pointing the type at the live folder.
        Lay(RootDir & "Control/AppControl.ini", "[APPDATABASETYPE]", "C6APP=C6TYPE", "[C6TYPEDATABASES]", "Live=" & Win(liveDir), "Test = " & Win(testDir))
        Lay(RootDir & "Control/LocalControl.ini", "[CONTROL]", "DBCONTROLFOLDER_C6TYPE=" & Win(liveDir), "KEPT=1")
        Dim dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        ' XDG_DATA_HOME is redirected so the per-user control file lands under the test root.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", RootDir & "User")
        ForgetAppSwitch()
        Try
            Assert.True(Config.HasAppSwitch("C6APP"))
            Assert.Equal(New String() {"Live", "Test"}, Config.GetAppSwitch("C6APP"))
            Assert.Equal(Live, Cfg("ReadConfig", "C6APP"))

            Assert.True(Config.SetAppConnection("C6APP", "Test"))
            ' Switching writes a per-app copy of LocalControl.ini in the user folder that keeps
            ' its other keys, and ReadConfig then returns the test data.
            Assert.Equal("1", Config.GetIniSetting("", "CONTROL", "KEPT", "", RootDir & "User/Calrevel/Control/C6APP_LocalControl.ini"))
            Assert.Equal(Test, Cfg("ReadConfig", "C6APP"))
            ' A connection name must match case exactly, and an unknown name is refused.
            Assert.False(Config.SetAppConnection("C6APP", "test"))
            Assert.False(Config.SetAppConnection("C6APP", "Other"))

            ForgetAppSwitch()
            Assert.False(Config.HasAppSwitch("CALTEST"))
            Assert.Null(Config.GetAppSwitch("CALTEST"))
        Finally
            ForgetAppSwitch()
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome)
            Directory.Delete(RootDir & "Control", True)
        End Try
    End Sub

    <Fact>
    Public Sub C7_GetServerName()
        Using engine As DCEngine = NewEngine()
            ' With an engine the name equals the local host name; with Nothing it is "".
            Assert.Equal(Net.Dns.GetHostName(), Config.GetServerName(engine))
        End Using
        Assert.Equal("", Config.GetServerName(Nothing))
    End Sub

End Class
