''' <summary>
''' Drives LogonPassword's logon checks, password and PIN changes, lockout and expiry rules against
''' users and security settings inserted afresh for each test. Message boxes and the password form
''' are answered by handlers given to Answer before the call that shows them. The boxes are told
''' apart by titles of the form Logon(code). The users are 7 with an encrypted password, 8 with a
''' PIN and 9 with a plain password and flag A.
''' </summary>
Public Class LogonPasswordTests
    Implements IDisposable

    Private ReadOnly engine As DCEngine = NewEngine()

    Public Sub New()
        ' The starting rules are minimum length 6, minimum chars 2, minimum nums 1, three
        ' attempts, no expiry, ten warning days and generated PINs; later tests change some of
        ' these.
        Sql("INSERT INTO tblConfigure VALUES ('SecurityPasswordMinLength', '6'), ('SECURITYPASSWORDMINCHARS', '2'), ('SECURITYPASSWORDMINNUMS', '1'), " &
            "('SECURITYMAXACCESSATTEMPTS', '3'), ('SECURITYPASSWORDEXPIRYDAYS', '0'), ('SECURITYPASSWORDWARNINGDAYS', '10'), ('PINNUMBERGENERATION', 'Generate')",
            "INSERT INTO tblUser (User_intUserNo, User_strUserId, User_strPassword, User_strEncrypted, User_dtmPasswordDate, User_intPIN, User_dtmPINDate, User_strCalrevelFlag) VALUES " &
            "(7, 'anna', " & DCEngine.SQLServerStr(Config.Invoke(New Object() {"EncryptStringH", "secret1"})) & ", 'T', NOW(), NULL, NULL, NULL), " &
            "(8, 'ben', NULL, 'F', NULL, 1234, NOW(), NULL), (9, 'carl', 'plain9', 'F', NOW(), NULL, NULL, 'A')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        engine.Dispose()
        ' xUnit makes a new instance for each test, so the constructor and this cleanup bracket
        ' every test.
        Sql("DELETE FROM tblConfigure WHERE Configure_strName LIKE 'SECURITY%' OR Configure_strName = 'PINNUMBERGENERATION'", "DELETE FROM tblUser")
    End Sub

    Private Function NewLogon(ByVal user As Short, Optional ByVal pin As Boolean = False) As LogonPassword
        Return New LogonPassword With {.DBEngine = engine, .UserNo = user, .PINMode = pin, .LangPath = LangFiles.Dir & "\", .LangName = "INTENG"}
    End Function

    ''' <summary>Runs a call that shows one message box, answers it with the button named and gives the result and the box's title.</summary>
    Private Shared Function Answered(Of T)(ByVal run As Func(Of T), Optional ByVal button As String = "OK") As Object()
        Dim title As String = Nothing
        Answer(Function(f) f.Text.EndsWith(")"), Sub(f)
                                                     title = f.Text
                                                     f.Controls.OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
                                                 End Sub)
        ' run is called after the handler is set, so the box it shows is answered; the title stays
        ' Nothing if no box appears.
        Return {run(), title}
    End Function

    <Fact>
    Public Sub L6_LogonPassword()
        Dim logon As LogonPassword = NewLogon(7)
        Assert.Equal(LogonPassword.UserState.Valid, logon.ValidateUser("secret1"))
        Assert.Equal(LogonPassword.UserState.NotValid, logon.ValidateUser("secret2"))

        ' Old password wrong, then new and confirm differ, then a new password that keeps the rules.
        Dim shown As Object() = Nothing, titles As Object() = Nothing
        Answer(Function(f) f.Name = "frmPassword",
               Sub(f)
                   Dim box = Function(name As String) f.Controls(name)
                   ' The form is expected to show the user number read-only and to mask the new
                   ' password with *.
                   shown = {box("txtUser").Text, CType(box("txtUser"), TextBox).ReadOnly, CType(box("txtNewPassword"), TextBox).PasswordChar}
                   Dim submit = Function(entry As String)
                                    Dim values As String() = entry.Split("|"c)
                                    box("txtOldPassword").Text = values(0)
                                    box("txtNewPassword").Text = values(1)
                                    box("txtConfirmPassword").Text = values(2)
                                    CType(box("cmdOK"), Button).PerformClick()
                                    Return True
                                End Function
                   ' A wrong old password gives 57154 and a confirmation that differs gives 57155,
                   ' each shown as a box while the form is still open.
                   titles = {Answered(Function() submit("wrong|better22|better22"))(1), Answered(Function() submit("secret1|better22|better23"))(1)}
                   ' better22 keeps the rules with 8 characters, 6 letters and 2 digits, so the
                   ' change goes through.
                   submit("secret1|better22|better22")
               End Sub)
        Assert.True(logon.InvokeChangePassword(Nothing))
        Assert.Equal(New Object() {"7", True, "*"c}, shown)
        Assert.Equal(New Object() {"Logon(57154)", "Logon(57155)"}, titles)
        Dim list As DCList = Nothing
        Assert.True(engine.GetList("SELECT User_strPassword, User_strEncrypted, User_dtmPasswordDate FROM tblUser WHERE User_intUserNo = 7", list))
        Dim saved As DataRow = list.DataTable.Rows(0)
        ' The new password is saved encrypted, flagged T, with its date reset to now.
        Assert.Equal({"better22", "T"}, {Config.Invoke(New Object() {"DecryptStringH", saved(0)}), saved(1)})
        Assert.InRange(CDate(saved(2)), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.Equal(LogonPassword.UserState.Valid, NewLogon(7).ValidateUser("better22"))

        Answer(Function(f) f.Name = "frmPassword", Sub(f) CType(f.Controls("cmdCancel"), Button).PerformClick())
        Assert.False(logon.InvokeChangePassword(Nothing))
    End Sub

    <Fact>
    Public Sub L6_PinsAndCalrevelUsers()
        ' In PIN mode, user 8's stored 1234 is compared with the entry.
        Assert.Equal({LogonPassword.UserState.Valid, LogonPassword.UserState.NotValid}, {NewLogon(8, True).ValidateUser("1234"), NewLogon(8, True).ValidateUser("1243")})

        ' A new PIN that is not a number is refused with a message, and the boxes are cleared.
        Dim shown As Object() = Nothing
        Answer(Function(f) f.Name = "frmPassword",
               Sub(f)
                   For Each entry In {"txtOldPassword|1234", "txtNewPassword|abcd", "txtConfirmPassword|abcd"}
                       f.Controls(entry.Split("|"c)(0)).Text = entry.Split("|"c)(1)
                   Next
                   shown = {Answered(Function()
                                         CType(f.Controls("cmdOK"), Button).PerformClick()
                                         Return True
                                     End Function)(1), f.Controls("txtNewPassword").Text}
                   CType(f.Controls("cmdCancel"), Button).PerformClick()
               End Sub)
        Assert.False(NewLogon(8, True).InvokeChangePassword(Nothing))
        ' The refusal uses the same title as a mismatched confirmation, and the new box is
        ' emptied.
        Assert.Equal(New Object() {"Logon(57155)", ""}, shown)
        ' A PIN with a leading zero is stored as a number and still logs on.
        Sql("UPDATE tblUser SET User_intPIN = 123 WHERE User_intUserNo = 8")
        Assert.Equal(LogonPassword.UserState.Valid, NewLogon(8, True).ValidateUser("0123"))

        ' A Calrevel user also logs on with the password or PIN generated for the time given.
        Dim lcAll As String = Environment.GetEnvironmentVariable("LC_ALL")
        ' The previous value is kept and put back in Finally so later tests run under the
        ' machine's own locale.
        Environment.SetEnvironmentVariable("LC_ALL", "en_GB.UTF-8")
        Try
            Dim generated = Function(pin As Boolean)
                                Dim logon As LogonPassword = NewLogon(9, pin)
                                logon.CalrevelPwd = New CalrevelPwd With {.DateTime = New Date(2023, 3, 7, 15, 59, 0)}
                                Return logon
                            End Function
            ' For the fixed time, the generated password 5537et and PIN 5537 both log on and the
            ' stored plain9 still does, but the upper-case 5537ET does not, so the check is
            ' case-sensitive.
            Assert.Equal({LogonPassword.UserState.Valid, LogonPassword.UserState.Valid, LogonPassword.UserState.Valid, LogonPassword.UserState.NotValid},
                         {generated(False).ValidateUser("5537et"), generated(True).ValidateUser("5537"), generated(False).ValidateUser("plain9"), generated(False).ValidateUser("5537ET")})
        Finally
            Environment.SetEnvironmentVariable("LC_ALL", lcAll)
        End Try
    End Sub

    <Fact>
    Public Sub L6_AccessAttempts()
        Dim logon As LogonPassword = NewLogon(7)
        ' The second argument False runs the check without UI elements; with three attempts
        ' allowed, these two failures leave the user enabled.
        Assert.Equal(LogonPassword.UserState.NotValid, logon.ValidateUser("x", False))
        Assert.Equal(LogonPassword.UserState.NotValid, logon.ValidateUser("x"))
        ' A logon that succeeds starts the count again: two failures later the user is still enabled.
        Assert.Equal(LogonPassword.UserState.Valid, logon.ValidateUser("secret1"))
        Assert.Equal(LogonPassword.UserState.NotValid, logon.ValidateUser("x", False))
        ' Any form that appears during this one call is closed, so an unexpected box cannot block
        ' the test; the Using block limits the handler to this call.
        Using unexpected As Timer = Answer(Function(f) True, Sub(f) f.Close())
            Assert.Equal(LogonPassword.UserState.NotValid, logon.ValidateUser("x"))
        End Using
        ' The two failures after the successful logon are under the limit of 3.
        Assert.NotEqual("N", engine.GetValue("SELECT User_strEnabled FROM tblUser WHERE User_intUserNo = 7"))
        ' The third failure in a row shows 57153 and sets User_strEnabled to N.
        Assert.Equal(New Object() {LogonPassword.UserState.NotValid, "Logon(57153)"}, Answered(Function() logon.ValidateUser("x")))
        Assert.Equal("N", engine.GetValue("SELECT User_strEnabled FROM tblUser WHERE User_intUserNo = 7"))
    End Sub

    <Fact>
    Public Sub L6_Expiry()
        ' Both dates are 60 days old against an expiry of 30, so both are expired.
        Sql("UPDATE tblConfigure SET Configure_strValue = '30' WHERE Configure_strName = 'SECURITYPASSWORDEXPIRYDAYS'",
            "UPDATE tblUser SET User_dtmPasswordDate = " & DCEngine.SQLServerStr(Now.AddDays(-60)) & ", User_dtmPINDate = " & DCEngine.SQLServerStr(Now.AddDays(-60)))
        ' Without UI elements the expiry is not looked at.
        Assert.Equal(LogonPassword.UserState.Valid, NewLogon(7).ValidateUser("secret1", False))
        ' With UI, the expired password returns ChangePwd after box 57152.
        Assert.Equal(New Object() {LogonPassword.UserState.ChangePwd, "Logon(57152)"}, Answered(Function() NewLogon(7).ValidateUser("secret1")))
        ' A generated PIN that has expired is not valid; an entered one is changed.
        Assert.Equal(New Object() {LogonPassword.UserState.NotValid, "Logon(57176)"}, Answered(Function() NewLogon(8, True).ValidateUser("1234")))
        Sql("UPDATE tblConfigure SET Configure_strValue = 'enter' WHERE Configure_strName = 'PINNUMBERGENERATION'")
        Assert.Equal(New Object() {LogonPassword.UserState.ChangePwd, "Logon(57152)"}, Answered(Function() NewLogon(8, True).ValidateUser("1234")))

        ' Within the warning days the user is asked whether to change it now.
        Sql("UPDATE tblUser SET User_dtmPasswordDate = " & DCEngine.SQLServerStr(Now.AddDays(-25)))
        ' A password 25 days old with expiry 30 has 5 days left, which is within the 10 warning
        ' days; Yes returns ChangePwd and No returns Valid.
        Assert.Equal(New Object() {LogonPassword.UserState.ChangePwd, "Logon(57151)"}, Answered(Function() NewLogon(7).ValidateUser("secret1"), "Yes"))
        Assert.Equal(New Object() {LogonPassword.UserState.Valid, "Logon(57151)"}, Answered(Function() NewLogon(7).ValidateUser("secret1"), "No"))
    End Sub

    <Fact>
    Public Sub L6_Rules()
        Dim logon As LogonPassword = NewLogon(7)
        ' Each failing password breaks exactly one rule: ab1 is 3 long, 1234567a has one letter
        ' and abcdefg has no digit. The code after | is the title expected for it.
        For Each failing In {"ab1|57060", "1234567a|57061", "abcdefg|57062"}
            Assert.Equal(New Object() {False, "Logon(" & failing.Split("|"c)(1) & ")"}, Answered(Function() logon.ValidatePassword(failing.Split("|"c)(0))))
        Next
        Dim password As String = "abc123"
        ' With True, the argument, passed by reference, is replaced by its encrypted form, which
        ' decrypts back to abc123.
        Assert.True(logon.ValidatePassword(password, True))
        Assert.NotEqual("abc123", password)
        Assert.Equal("abc123", Config.Invoke(New Object() {"DecryptStringH", password}))

        Dim pins As LogonPassword = NewLogon(8, True)
        Assert.True(pins.ValidatePIN("4321"))
        For Each failing In {"123", "12a4"}
            ' Both 123 and 12a4 are refused with 57066.
            Assert.Equal(New Object() {False, "Logon(57066)"}, Answered(Function() pins.ValidatePIN(failing)))
        Next

        Dim data As Object = "Pa55"
        ' data is passed by reference, so encrypting and then decrypting it leaves Pa55.
        Assert.True(logon.Invoke("EncryptString", data))
        Assert.True(logon.Invoke("DecryptString", data))
        Assert.Equal("Pa55", data)
        Assert.True(logon.Invoke("CharFnString", data))
        ' Each character becomes char(code) joined by +, so P becomes char(80); an empty string
        ' becomes N''.
        Assert.Equal("char(80)+char(97)+char(53)+char(53)", data)
        data = ""
        Assert.True(logon.Invoke("CharFnString", data))
        Assert.Equal("N''", data)
        data = 5
        ' A non-string value or an unknown function name gives False.
        Assert.False(logon.Invoke("EncryptString", data))
        Assert.False(logon.Invoke("Other", data))
    End Sub

End Class
