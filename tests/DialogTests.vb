''' <summary>Answers a dialog from a timer of the calling thread, which runs inside the dialog's message loop; the
''' timer is given back, to be disposed when no dialog is to come.</summary>
Friend Module Dialogs

    ''' <summary>
    ''' Checks the visible forms every 100 ms and hands the first match to act. If nothing matches
    ''' within 100 ticks (about 10 seconds), it closes every visible form so that a blocked modal
    ''' call can return.
    ''' </summary>
    Friend Function Answer(ByVal match As Func(Of Form, Boolean), ByVal act As Action(Of Form)) As Timer
        Dim timer As New Timer With {.Interval = 100}
        Dim ticks As Integer
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   ' ToArray takes a snapshot, because act or Close can change
                                   ' OpenForms while it is being enumerated.
                                   Dim forms As Form() = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToArray()
                                   Dim found As Form = forms.FirstOrDefault(match)
                                   If found Is Nothing AndAlso ticks < 100 Then Return
                                   ' The timer is stopped before act runs, since act may block or
                                   ' close forms and the tick must not fire again.
                                   timer.Dispose()
                                   If found IsNot Nothing Then act(found) Else Array.ForEach(forms, Sub(f) f.Close())
                               End Sub
        timer.Start()
        Return timer
    End Function

End Module

Public Class DialogTests

    <Fact>
    Public Sub L3_HelpAbout()
        ' Points the CALREVEL configuration at a file under Root. The Finally block deletes that
        ' file.
        Config.Invoke(New Object() {"WriteConfigOverride", "CALREVEL", DbConfig, Path.Combine(Root, "ConfigDB", "CALREVEL.vdf")})
        ' The support URL, the product row and user 5 feed the about box fields that are checked
        ' below.
        Sql("INSERT INTO tblConfigure VALUES ('SupportUrl', 'https://support.test/'), ('ProductLevel', 'VISTALITE')",
            "INSERT INTO tblProduct VALUES ('CAL', '5.0', '123', '2024-01-02', 'HF1', '2024-01-02 03:04:05')",
            "INSERT INTO tblUser (User_intUserNo, User_strUserId, User_strFirstName, User_strLastName) VALUES (5, 'jdoe', 'Jane', 'Doe')")
        Try
            Dim settings As New AppSettings
            ' Each entry is split at its first equals sign only, so APPPACKAGEPROPERTIES keeps its
            ' own inner key=value pairs.
            For Each setting In {"APPPACKAGEPROPERTIES=,PACKAGENAME=Suite,PACKAGEVER=2.1", "APPMAJOR=4", "APPMINOR=2", "APPREVISION=17", "USER=5", "LANGNAME=Canadian", "LANGPATH=" & Dir}
                settings.Write(setting.Split("="c)(0), setting.Substring(setting.IndexOf("="c) + 1))
            Next
            Dim about As New HelpAbout With {.AppSettings = settings}
            Dim asked As Object = Nothing
            ' Only the sender is recorded, and it must be the HelpAbout object. The event is
            ' marked handled.
            AddHandler about.ShowProductInfo, Sub(sender, e)
                                                  asked = sender
                                                  e.Handled = True
                                              End Sub
            Dim shown As Object() = Nothing
            Dim read As Action(Of Form) = Sub(f)
                                              ' form is typed Object so that late binding can
                                              ' reach the form's public properties without naming
                                              ' its class.
                                              Dim form As Object = f, find = Function(name As String) f.Controls.Find(name, True)(0)
                                              For Each link As LinkLabel In {find("lblSupportURL"), find("lblURL"), find("lblProductInfo")}
                                                  ' OnLinkClicked is protected, so reflection raises
                                                  ' the click on each label's first link, as if a user
                                                  ' had clicked it.
                                                  GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
                                              Next
                                              shown = {f.Text, find("lblProductInfo").Text, find("lblAppVersion").Text, find("lblAppPackage").Text, find("lblAppPackageVersion").Text,
                                                       form.SupportUserName, form.SupportPassword, form.SupportURL, form.ProductDetails, form.UserName, form.CalrevelLite}
                                              ' Closing the form ends the modal ShowForm call.
                                              f.Close()
                                          End Sub
            ' Links go to the shell, here an xdg-open that notes the address.
            Dim bin As String = Path.Combine(Root, "bin"), opened As String = Path.Combine(Root, "opened.txt")
            Directory.CreateDirectory(bin)
            File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> " & opened & vbLf)
            ' The script needs execute permission before the shell can run it from PATH.
            Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
            ' Prepending the folder puts this script ahead of any other xdg-open. The Finally
            ' block removes exactly this prefix.
            Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
            ' The answer must be set up before ShowForm, because ShowForm blocks until the form
            ' closes.
            Answer(Function(f) f.Name = "frmAbout", read)
            Assert.True(about.ShowForm())
            ' The version is APPMAJOR.APPMINOR.APPREVISION. The product details join the
            ' tblProduct columns with commas, with the last date formatted by CStr for the current
            ' culture.
            Assert.Equal(New Object() {"A propos", "Produit", "4.2.17", "Suite", "2.1", "Calrevel Central", "LIC-0001", "https://support.test/",
                                       "CAL,5.0,123,2024-01-02,HF1," & CStr(#1/2/2024 3:04:05 AM#), "Jane Doe", True}, shown)
            Assert.Same(about, asked)
            ' The shell runs asynchronously, so the test waits until both links are written. The
            ' product-info link opens nothing, because its event was handled.
            Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 2, 10000))
            Assert.Equal({"https://support.test/", "http://www.supplier.example"}, File.ReadAllLines(opened))

            ' An application not tied to one cinema gets the guest support login; given properties replace the settings.
            about("APPID") = AppId
            Answer(Function(f) f.Name = "frmAbout", read)
            ' Properties after the leading semicolon override the settings: PROGVER replaces the
            ' version, and the package name comes out empty.
            about.ShowForm(";PROGVER=9.9")
            Assert.Equal({"9.9", "", "guest.user"}, {shown(2), shown(3), shown(5)})
        Finally
            Environment.SetEnvironmentVariable("PATH", Environment.GetEnvironmentVariable("PATH").Replace(Path.Combine(Root, "bin") & ":", ""))
            Sql("DELETE FROM tblConfigure WHERE Configure_strName IN ('SupportUrl', 'ProductLevel')", "DELETE FROM tblProduct", "DELETE FROM tblUser")
            File.Delete(Path.Combine(Root, "ConfigDB", "CALREVEL.vdf"))
        End Try
    End Sub

    <Fact>
    Public Sub L4_ChmHelpService()
        Dim chm As String = Path.Combine(Root, "help.chm")
        ' An empty file is enough, because HelpAvailable checks only that the path exists, as the
        ' empty and missing paths show.
        File.WriteAllText(chm, "")
        Assert.False(New ChmHelpService("").HelpAvailable())
        Assert.False(New ChmHelpService(chm & ".missing").HelpAvailable())
        Dim calls As New List(Of String)
        ' The non-public constructor swaps the two display calls for recorders: one for navigator
        ' requests and one for topic numbers.
        Dim help As ChmHelpService = Activator.CreateInstance(GetType(ChmHelpService), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing,
            {chm, New Action(Of HelpNavigator)(Sub(n) calls.Add(n.ToString())), New Action(Of Integer)(Sub(t) calls.Add(t.ToString()))}, Nothing)
        Assert.True(help.HelpAvailable())
        For Each id As Integer In {ChmHelpService.HelpContextId.Search, ChmHelpService.HelpContextId.Index, ChmHelpService.HelpContextId.Contents, 42, 0}
            help.ShowHelp("APP", id, "")
        Next
        ' Search maps to Find, Index to Index, and Contents to TableOfContents. Topic 42 opens the
        ' contents and then the topic, while 0 opens only the contents.
        Assert.Equal({"Find", "Index", "TableOfContents", "TableOfContents", "42", "TableOfContents"}, calls)
        ' Uses the real display path and is checked only for not throwing.
        Call New ChmHelpService(chm).ShowHelp("APP", 42, "")
    End Sub

    ''' <summary>
    ''' Retries when OpenForms changes while it is being enumerated, which can happen while the
    ''' dialog opens or closes on another thread.
    ''' </summary>
    Private Shared Function Showing(ByVal text As String) As Boolean
        Try
            Return Application.OpenForms.Cast(Of Form).Any(Function(f) f.Controls.OfType(Of Label).Any(Function(l) l.Text = text))
        Catch ex As InvalidOperationException
            Return Showing(text)
        End Try
    End Function

    <Fact>
    Public Sub L5_WaitDialog()
        Dim wait As New WaitDialog
        ' The second argument is a timeout. With 60, only Hide removes the dialog within the wait.
        wait.Show("Loading", 60)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Showing("Loading"), 10000))
        wait.Hide()
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Showing("Loading"), 10000))
        ' With a timeout of 1, the dialog goes away on its own, without Hide.
        wait.Show("Timing out", 1)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Showing("Timing out"), 10000))
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Showing("Timing out"), 10000))
    End Sub

End Class
