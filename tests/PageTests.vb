Imports System.Net
Imports System.Text.RegularExpressions

' The started site as a browser sees it over HTTPS (scripts/test.sh starts it with scripts/start.sh): the message pages,
' the error redirects, the sign-in guard of SecuredPages/ and the licence check of Default.aspx.
Public Class PageTests

    ' The masters' licence line: the Config row LicMPMD5c ("Version {0} - licensed to {1}") with the version and the
    ' licensee of the expired trial licence the site takes while none is configured (it names none).
    Private Shared ReadOnly LicenceLine As String = "lblLic"">Version " & Gbl.Version & " - licensed to </span>"

    <Theory>
    <InlineData("ImproperSequence.aspx", True, "The pages were used out of order.")>
    <InlineData("PageNotFound.aspx", True, "The page you asked for was not found.")>
    <InlineData("Unavailable.aspx", True, "The password service is unavailable at the moment.")>
    <InlineData("SessionExpired.aspx", True, "Your password-reset session has expired.")>
    <InlineData("LicenseExpired.aspx", True, "The license for this service has expired.")>
    <InlineData("LicenseExceeded.aspx", True, "The licensed number of users for this service has been reached.")>
    <InlineData("NotEnrolled.aspx", True, "That user name was not found, or the user has not enrolled.")>
    <InlineData("TooFewQs.aspx", True, "You have not registered enough security questions to reset your password.")>
    <InlineData("UserDisabled.aspx", True, "This account is disabled.")>
    <InlineData("PasswordUpdated.aspx", True, "Your password has been changed.")>
    <InlineData("AccountUnlocked.aspx", True, "Your account has been unlocked.")>
    <InlineData("LockedOutSessReset.aspx", True, "Password reset is locked for this browser session")>
    <InlineData("LockedOutUserReset.aspx", True, "Password reset is locked for this account")>
    <InlineData("LockedOutSessSetup.aspx", True, "Setup is locked for this browser session")>
    <InlineData("LockedoutUserSetup.aspx", True, "Setup is locked for this account")>
    <InlineData("SetupLogout.aspx", True, "Your setup session has ended")>
    <InlineData("ErrorPage.aspx", False, "Sorry, an error has occurred and your request could not be completed.")>
    <InlineData("HTTPSRequired.aspx", False, "This page must be opened over a secure (HTTPS) connection.")>
    Public Async Function MessagePage_OpensWithItsMessageAndMaster(page As String, hasMaster As Boolean, message As String) As Task
        Using c As New SiteClient()
            Dim html As String = Await c.GetAsync(page)
            Assert.Equal(HttpStatusCode.OK, c.Status)
            Assert.Contains(message, html)
            ' An alert the page registers must end its statement: Mono joins the startup scripts without a line break.
            Assert.DoesNotMatch("'\)Sys\.", html)
            ' It stays where it was opened and leaves the browser no cookie but the session's and the masters' anti-XSRF
            ' token (the masters sign out whoever comes outside SecuredPages/: no forms cookie).
            Assert.Empty(c.Redirects)
            Assert.All(c.Cookies.GetCookies(c.Root).Cast(Of Cookie)(),
                       Sub(k) Assert.Contains(k.Name, {"ASP.NET_SessionId", "__AntiXsrfToken"}))
            If hasMaster Then
                Assert.Matches("<img src=""data:image/gif;base64,[^""]+"" id=""\w+_MPHdrImg""", html)
                Assert.Matches("<img src=""data:image/gif;base64,[^""]+"" id=""\w+_MPFtrImg""", html)
                Assert.Contains(LicenceLine, html)
            End If
        End Using
    End Function

    <Theory>
    <InlineData("NoSuchPage.aspx")>
    <InlineData("no/such/file.html")>
    Public Async Function UnknownUrl_GivesPageNotFound(path As String) As Task
        Using c As New SiteClient()
            Dim html As String = Await c.GetAsync(path)
            Assert.Equal("/PageNotFound.aspx", c.Url.AbsolutePath)
            Assert.Equal(HttpStatusCode.OK, c.Status)
            Assert.Contains("The page you asked for was not found.", html)
        End Using
    End Function

    <Fact>
    Public Async Function SecuredSetup_WithoutSignIn_GoesToTheSignInPage() As Task
        Using c As New SiteClient()
            Dim html As String = Await c.GetAsync("SecuredPages/Setup.aspx")
            Assert.Equal("/SetupLogin1.aspx", c.Url.AbsolutePath)
            Assert.Equal(HttpStatusCode.OK, c.Status)
            Assert.Contains("Set up your security questions", html)
        End Using
    End Function

    ' No licence ships: under the expired trial licence the reset side stops at its licence check.
    <Fact>
    Public Async Function Default_UnderTheExpiredTrialLicence_GoesToLicenseExpired() As Task
        Using c As New SiteClient()
            Dim html As String = Await c.GetAsync("Default.aspx")
            Assert.Equal("/LicenseExpired.aspx", c.Url.AbsolutePath)
            Assert.Equal(HttpStatusCode.OK, c.Status)
            Assert.Contains("The license for this service has expired.", html)
        End Using
    End Function

    ' SecurityQuestion redirects to this spelling too; the file is LockedOutSessReset.aspx.
    <Fact>
    Public Async Function LockedoutSessReset_AsTheCodeSpellsIt_Opens() As Task
        Using c As New SiteClient()
            Dim html As String = Await c.GetAsync("LockedoutSessReset.aspx")
            Assert.Equal(HttpStatusCode.OK, c.Status)
            Assert.Empty(c.Redirects)
            Assert.Contains("Password reset is locked for this browser session", html)
        End Using
    End Function

End Class
