Imports System.Threading.Tasks

Partial Public Class NotEnoughQuestions
    Inherits System.Web.UI.Page

    Private Async Function DoPageLoad() As Task
        mLog4.Log4.Debug("Doing FormsAuthentication.SignOut")
        ' Sign out before anything else, so the forms ticket is cleared however the user reached
        ' this page.
        System.Web.Security.FormsAuthentication.SignOut()

        ' Say nobody ever see this page in their browser's history
        Gbl.NoBrowserCaching(Request, Response)

        Session("SessionState") = Gbl.SessionStates.TooFewQs

        ' Build name of ASPX page containing the message
        Dim sAspxPage As String = "Message_Too-Few-Qs_secured.html"
        Dim sMotdPath As String = AppConfig.MotdTFQ
        If Not String.IsNullOrWhiteSpace(sMotdPath) Then     ' Use same file extension as MOTD file, not .html
            ' For example, an MOTD file ending .aspx changes the page name to
            ' Message_Too-Few-Qs_secured.aspx. A blank MotdTFQ keeps .html.
            sAspxPage = IO.Path.ChangeExtension(sAspxPage, IO.Path.GetExtension(sMotdPath))
        End If

        Dim tskMotd As Task = Gbl.GetMotdAsync(Server.MapPath("~/" & sAspxPage), pnlMotd, AppConfig.MotdTFQMd5, AppConfig.MotdTFQHeight, AppConfig.MotdTFQScroll, ifrmMotd, sAspxPage, Request)

        ' The MOTD finishes before the header and footer start, so the two never run at once.
        Await tskMotd

        ' Then add standard header and footer images
        Dim tskHdrFtr As Task = Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)

        Await tskHdrFtr

    End Function   ' DoPageLoad

End Class
