' Signs the user out of forms authentication, marks the session as TooFewQs, and then fills the
' message-of-the-day panel and the standard header and footer images on the grandparent master
' page.
Imports System.IO, System.Net, System.Net.Mail, System.Security.Cryptography, System.Text, System.Web, System.Web.UI, System.Web.UI.WebControls, System.Web.Security, System.DirectoryServices, System.DirectoryServices.AccountManagement

Partial Public Class NotEnoughQuestions
    Inherits System.Web.UI.Page

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim motd As String
        Dim motdSetting As String

        mLog4.Log4.Debug("Doing FormsAuthentication.SignOut")
        FormsAuthentication.SignOut()
        Gbl.NoBrowserCaching(Request, Response)

        'user must have at least the minimum number of questions registered
        Me.Session("SessionState") = Gbl.SessionStates.TooFewQs

        'MOTD
        motd = "Message_Too-Few-Qs_secured.html"
        motdSetting = AppConfig.MotdTFQ
        If Not String.IsNullOrWhiteSpace(motdSetting) Then
            ' The message file keeps its base name but takes the extension of the configured
            ' setting, so a setting ending in ".md" gives "Message_Too-Few-Qs_secured.md" under
            ' the site root.
            motd = Path.ChangeExtension(motd, Path.GetExtension(motdSetting))
        End If
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd,
            AppConfig.MotdTFQMd5, AppConfig.MotdTFQHeight, AppConfig.MotdTFQScroll, Me.ifrmMotd, motd, Request)

        ' Me.Master.Master is the outer master page, where the header and footer images are
        ' placed.
        Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)

    End Sub

End Class
