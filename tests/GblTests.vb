' Gbl helpers that stand on their own: time lists, e-mail checks, HTTPS addresses.
Public Class GblTests

    ''' <summary>
    ''' xUnit builds this class anew for every test, so TestHost.Start runs before each one.
    ''' </summary>
    Public Sub New()
        TestHost.Start()
    End Sub

    <Fact>
    Public Sub Times_RoundTripToWholeSeconds()
        ' The second time carries 678 ms. The round trip keeps whole seconds, so 03:04:05.678
        ' comes back as 03:04:05, while the first time returns unchanged.
        Dim times As New List(Of DateTime) From {New DateTime(2024, 5, 6, 7, 8, 9), New DateTime(2030, 1, 2, 3, 4, 5, 678)}
        Dim back As New List(Of DateTime)
        Gbl.String2Times(Gbl.Times2String(times), back)
        Assert.Equal({times(0), New DateTime(2030, 1, 2, 3, 4, 5)}, back)
    End Sub

    <Fact>
    Public Sub ValidateEmail_ChecksEveryAddressOfAList()
        AppConfig.EmailRegex = Nothing
        ' A blank entry passes, and in a list split at the separator one bad address fails the
        ' whole list.
        Assert.True(Gbl.validateEmail(" "))
        Assert.True(Gbl.validateEmail("ann@example.org" & AppConfig.EmailSepChrs(0) & "bob@example.org"))
        Assert.False(Gbl.validateEmail("ann@example.org" & AppConfig.EmailSepChrs(0) & "bob"))
    End Sub

    <Fact>
    Public Sub ValidateEmail_UsesTheRegexWhenSet()
        AppConfig.EmailRegex = "@example\.org$"
        Try
            ' The upper-case domain still matches, so the pattern is applied without regard to
            ' case.
            Assert.True(Gbl.validateEmail("ann@EXAMPLE.org"))
            Assert.False(Gbl.validateEmail("ann@example.com"))
        Finally
            AppConfig.EmailRegex = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub MakeURLSecure_SwitchesToHttpsAndThePublicFolder()
        AppConfig.WebpagesHTTPSRoot = Nothing
        Assert.Equal("https://host:443/sspr/NewPassword.aspx?x=1", Gbl.MakeURLSecure("NewPassword.aspx", New Uri("http://host/sspr/Default.aspx?x=1")))
        ' From inside SecuredPages/ the page goes to the folder above, and port 8443 stays.
        Assert.Equal("https://host:8443/sspr/SetupLogout.aspx", Gbl.MakeURLSecure("SetupLogout.aspx", New Uri("https://host:8443/sspr/SecuredPages/Setup.aspx")))
        Assert.Equal("https://host:443/sspr/SecuredPages/Setup.aspx", Gbl.MakeURLSecure("SecuredPages/Setup.aspx", New Uri("http://host/sspr/SetupLogin2.aspx")))
    End Sub

    <Fact>
    Public Sub MakeURLSecure_PrefersTheConfiguredRoot()
        AppConfig.WebpagesHTTPSRoot = "https://reset.example.org/"
        Try
            Assert.Equal("https://reset.example.org/ErrorPage.aspx", Gbl.MakeURLSecure("ErrorPage.aspx", New Uri("http://host/Default.aspx")))
        Finally
            AppConfig.WebpagesHTTPSRoot = Nothing
        End Try
    End Sub

End Class
