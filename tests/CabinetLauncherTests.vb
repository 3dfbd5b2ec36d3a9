Imports System.Collections.ObjectModel

Public Class CabinetLauncherTests

    ''' <summary>
    ''' Turns a two-row property array into "name=value" strings, one per column, with the name from
    ''' row 0 and the value from row 1; a column holding "-c" and "Sales" gives "-c=Sales".
    ''' </summary>
    Private Shared Function Pairs(props As String(,)) As String()
        Return Enumerable.Range(0, props.GetLength(1)).Select(Function(i) props(0, i) & "=" & props(1, i)).ToArray()
    End Function

    <Fact>
    Public Sub L8_CabinetLauncher()
        Dim appId As String = Nothing, exe As String = Nothing, err As String = Nothing, prompts As String(,) = Nothing
        ' The blank first argument is dropped, as are the unrecognised "junk" and "-q1". "APP1"
        ' becomes the application id and the leading "Application" column.
        Dim props As String(,) = CabinetLauncherAssistant.ParseCabinetsCommandLine(
            {" ", "APP1", "-C'Sales'", "-e""C:\Cab\Cab.exe""", "-f1Name", "-t1 Back ", "-v1 a¦¦b ", "-f2'Age'", "-t2x", "junk", "-q1", "-f4Skip"},
            appId, exe, err)
        Assert.Equal("", err)
        Assert.Equal("APP1", appId)
        Assert.Equal("C:\Cab\Cab.exe", exe)
        ' Switch names come out lower-cased. -c loses its single quotes and -e its double quotes,
        ' but -f2 keeps its quotes. -t1 keeps its leading space and loses its trailing one, while
        ' -v1 loses both spaces and the ¦ marks.
        Assert.Equal({"Application=APP1", "-c=Sales", "-e=C:\Cab\Cab.exe", "-f1=Name", "-t1= Back", "-v1=ab", "-f2='Age'", "-t2=x", "-f4=Skip"}, Pairs(props))
        ' The lookup ignores case, so "-C" finds "-c", and a switch that was not parsed gives
        ' Nothing.
        Assert.Equal("Sales", CabinetLauncherAssistant.GetPropertyValue(props, "-C"))
        Assert.Null(CabinetLauncherAssistant.GetPropertyValue(props, "-n"))
        Assert.True(CabinetLauncherAssistant.BuildPromptData(props, prompts))
        ' Cast reads the 2-D array row by row, giving rows of field, -t text and -v value across
        ' columns for fields 1 and 2. " Back" is trimmed here, field 2 has no -v so its cell is
        ' Nothing, and -f4 gets no column.
        Assert.Equal({"Name", "'Age'", "Back", "x", "ab", Nothing}, prompts.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub L8_ParseErrors()
        Dim appId As String = Nothing, exe As String = Nothing, err As String = Nothing, prompts As String(,) = Nothing
        ' With no arguments, err is set and the result is a single column with empty name and
        ' value rather than Nothing. BuildPromptData rejects that and leaves prompts Nothing.
        Dim props As String(,) = CabinetLauncherAssistant.ParseCabinetsCommandLine(New ReadOnlyCollection(Of String)({}), appId, exe, err)
        Assert.Equal("Application command line parameters are missing", err)
        Assert.Equal({"="}, Pairs(props))
        Assert.False(CabinetLauncherAssistant.BuildPromptData(props, prompts))
        Assert.Null(prompts)
        ' A bare trailing "-" makes parsing throw. The exception is caught into err and the result
        ' falls back to the empty column, but the appId already taken from "APP2" is kept.
        props = CabinetLauncherAssistant.ParseCabinetsCommandLine({"APP2", "-cSales", "-"}, appId, exe, err)
        Assert.StartsWith("Unexpected exception encountered parsing the command line parameters.", err)
        Assert.Equal({"="}, Pairs(props))
        Assert.Equal("APP2", appId)
        Assert.Null(exe)
    End Sub

    <Fact>
    Public Sub L8_SendProcessMessage()
        Dim dir As String = Path.Combine(Root, "cabinets"), ini As String = Path.Combine(Config.GetCalrevelConfigPath(), "CalrevelCabinets.ini")
        Directory.CreateDirectory(dir)
        Directory.CreateDirectory(Config.GetCalrevelConfigPath())
        ' A copy of sleep named "cabinets" runs as the launcher process, so the message file is
        ' looked for beside that executable. The ini turns on the trace log checked below.
        File.Copy("/bin/sleep", Path.Combine(dir, "cabinets"), True)
        File.WriteAllText(ini, "[General]" & vbCrLf & "WriteTraceLog=Y" & vbCrLf)
        Dim p As Process = Process.Start(Path.Combine(dir, "cabinets"), "30"), err As String = Nothing, result As String = Nothing
        Try
            Dim id As Integer = CabinetLauncherAssistant.GetLauncherMsgId()
            ' The id lies in the range Windows uses for registered window messages, and a second
            ' call returns the same value.
            Assert.InRange(id, &HC000, &HFFFF)
            Assert.Equal(id, CabinetLauncherAssistant.GetLauncherMsgId())
            Assert.Equal(dir, CabinetLauncherAssistant.GetMessageFilePath(p))
            Assert.Equal(Path.Combine(dir, "LauncherMessage.txt"), CabinetLauncherAssistant.GetMessageFileName(p))
            ' An id of 0 makes sending fail before any message file is written.
            Assert.False(CabinetLauncherAssistant.SendProcessMessage(p, 0, {"APP1"}, err, result))
            Assert.False(File.Exists(CabinetLauncherAssistant.GetMessageFileName(p)))
            Assert.True(CabinetLauncherAssistant.SendProcessMessage(p, id, {"APP1", "-cSales", ""}, err, result))
            Assert.Equal("", err)
            ' The arguments round-trip through the file, trailing empty one included, and the
            ' trace shows them joined by Chr(26).
            Assert.Equal({"APP1", "-cSales", ""}, CabinetLauncherAssistant.GetCmdArgsFromMessage(p, err))
            Dim trace As String = File.ReadAllText(Path.Combine(Config.GetCalrevelLogPath(), "CabinetLauncher.Trace.log"))
            Assert.Contains("Member: SendProcessMessage  Stage: WriteText  Detail: APP1" & Chr(26) & "-cSales", trace)
            Assert.Contains("Member: SendProcessMessage  Stage: End", trace)
            ' A Process object that was never started makes sending throw, which comes back as
            ' False with the caught-exception text in err.
            Assert.False(CabinetLauncherAssistant.SendProcessMessage(New Process(), id, {"APP1"}, err, result))
            Assert.StartsWith("Unexpected exception encountered sending message.", err)
            File.Delete(CabinetLauncherAssistant.GetMessageFileName(p))
            Assert.Null(CabinetLauncherAssistant.GetCmdArgsFromMessage(p, err))
            Assert.StartsWith("An unexpected exception was encountered retrieving the command arguments.", err)
        Finally
            ' Removing the ini keeps trace logging from carrying over to other tests.
            p.Kill()
            File.Delete(ini)
        End Try
    End Sub

End Class
