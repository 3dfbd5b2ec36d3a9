Imports Microsoft.Win32

''' <summary>
''' Reads the database connection from the Calrevel configuration, loads cinema 0001 through a
''' BusinessObject, renames it, saves it, prints it back and logs a line.
''' Usage: Example.exe [new name] — the Calrevel root is a folder under the temp folder.
''' </summary>
Module Program

    Private Const AppId As String = "EXAMPLE"

    Function Main(ByVal args As String()) As Integer
        ' What the Calrevel installer does: name the install folder in the registry.
        Dim installPath As String = Path.Combine(Path.GetTempPath(), "calrevel-example")
        Directory.CreateDirectory(installPath)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient")
            key.SetValue("InstallLocation", installPath)
        End Using

        ' The database configuration of the application, as the configuration tool writes it.
        Dim vdfFolder As String = Path.Combine(Config.GetCalrevelRootPath(), "ConfigDB")
        Directory.CreateDirectory(vdfFolder)
        Config.Invoke(New Object() {"WriteConfigOverride", AppId, "|S=127.0.0.1|D=calrevel|U=calrevel|P=calrevel|R=SqlServerStandIn|I=N|", Path.Combine(vdfFolder, AppId & ".vdf")})

        Using engine As New DCEngine With {.UseINI = True, .AppId = AppId}
            Dim cinema As New BusinessObject
            cinema.InitDataPack("tblCinema", "Cinema_strCode", engine)
            cinema.PKCreateMode = BusinessObject.PrimaryKeyCreateMode.SKIPAUTOCREATE
            If Not cinema.Load("0001") OrElse cinema.IsEmpty() Then
                Console.WriteLine("Cinema 0001 was not found.")
                Return 1
            End If
            cinema.PrSet("Cinema_strName", If(args.Length > 0, args(0), "Calrevel Central " & Date.Now.ToString("HH:mm:ss")))
            cinema.Save("UPDATE")

            Dim saved As New BusinessObject
            saved.InitDataPack("tblCinema", "Cinema_strCode", engine)
            saved.Load("0001")
            Console.WriteLine("Cinema {0}: {1}", saved.Pr("Cinema_strCode"), saved.Pr("Cinema_strName"))
            Config.LogMessage(AppId, "Example renamed cinema 0001 to " & CStr(saved.Pr("Cinema_strName")))
        End Using
        Return 0
    End Function

End Module
