Imports System.Threading.Tasks

Partial Public Class Unavailable
    Inherits System.Web.UI.Page

    Private Async Function DoPageLoad() As Task
        ' Before we do anything else, see if this page is displayed as a result of a HTTP POST
        Dim blnIsPostBack As Boolean = Me.IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)

        mLog4.Log4.Debug("Doing FormsAuthentication.SignOut")
        ' Sign out before anything else, so the forms ticket is cleared however the user reached
        ' this page.
        System.Web.Security.FormsAuthentication.SignOut()

        ' Say nobody ever see this page in their browser's history
        Gbl.NoBrowserCaching(Request, Response)

        Dim prevSessionState As Integer
        Integer.TryParse(Session("SessionState"), prevSessionState)
        ' Overwrites any earlier state, so later requests in this session see Unavailable.
        Session("SessionState") = Gbl.SessionStates.Unavailable

        ' Build name of ASPX page containing the MOTD
        Dim sAspxPage As String = "Message_Unavailable_secured.html"
        Dim sMotdPath As String = AppConfig.MotdUA
        If Not String.IsNullOrWhiteSpace(sMotdPath) Then     ' Use same file extension as MOTD file, not .html
            ' For example, an MOTD file ending .aspx changes the page name to
            ' Message_Unavailable_secured.aspx. A blank MotdUA keeps .html.
            sAspxPage = IO.Path.ChangeExtension(sAspxPage, IO.Path.GetExtension(sMotdPath))
        End If

        Dim tskMotd As Task = Gbl.GetMotdAsync(Server.MapPath("~/" & sAspxPage), pnlMotd, AppConfig.MotdUAMd5, AppConfig.MotdUAHeight, AppConfig.MotdUAScroll, ifrmMotd, sAspxPage, Request)

        ' The MOTD finishes before the header and footer start, so the two never run at once.
        Await tskMotd

        ' Then add standard header and footer images
        Dim tskHdrFtr As Task = Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)

        Await tskHdrFtr

    End Function    ' DoPageLoad

End Class
