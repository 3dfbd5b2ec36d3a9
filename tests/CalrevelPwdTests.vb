Imports System.Globalization
Imports System.Threading

Public Class CalrevelPwdTests

    ''' <summary>
    ''' LC_ALL is set before the object is created and generated, so the result follows that locale
    ''' while the caller holds the thread culture invariant.
    ''' </summary>
    Private Shared Function Generated(locale As String, at As Date) As CalrevelPwd
        Environment.SetEnvironmentVariable("LC_ALL", locale)
        Dim pwd As New CalrevelPwd With {.DateTime = at}
        Assert.True(pwd.Generate())
        Return pwd
    End Function

    <Fact>
    Public Sub L7_CalrevelPwd()
        Dim at As New Date(2023, 3, 7, 15, 59, 0)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture, lcAll As String = Environment.GetEnvironmentVariable("LC_ALL")
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim gb As CalrevelPwd = Generated("en_GB.UTF-8", at)
            ' The same moment gives 5537 under en_GB but 5373 under en_US, matching the two
            ' formats SetDateFormat returns below. The password check is case-sensitive, so the
            ' upper-case suffix fails.
            Assert.True(gb.ValidatePIN(5537))
            Assert.True(gb.ValidatePassword("5537et"))
            Assert.False(gb.ValidatePIN(5373))
            Assert.False(gb.ValidatePassword("5537ET"))
            Assert.Equal("03/07/2023 15:59", gb.SetDateFormat(at))
            Dim us As CalrevelPwd = Generated("en_US.UTF-8", at)
            Assert.True(us.ValidatePIN(5373))
            Assert.True(us.ValidatePassword("5373et"))
            Assert.Equal("03/07/2023 03:59 PM", us.SetDateFormat(at))
            ' An Algorithm of "B" makes Generate return False, after which the PIN that was valid
            ' no longer validates.
            us.Algorithm = "B"
            Assert.False(us.Generate())
            Assert.False(us.ValidatePIN(5373))
        Finally
            Environment.SetEnvironmentVariable("LC_ALL", lcAll)
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
