Imports System.Web.UI

Partial Public Class SessionExpired
    Inherits System.Web.UI.Page

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'This session-state will cause a "system state" audit record to be written in case the user forgets and
        'immediately closes their browser
        Session("SessionState") = Gbl.SessionStates.SessionExpired
        ' The alert is registered on every load of this page, including reloads.
        Dim strAlert As String = "alert('Your Password-Reset session has expired');"
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "Info", strAlert, True)

        NoBrowserCaching(Request, Response)

        'not typical to delay visibility of MOTD's for now
        Dim strMotdFn As String = "Message_Reset_Expired_secured.html"
        Dim MotdExtension As String = AppConfig.MotdLogout
        If Not String.IsNullOrWhiteSpace(MotdExtension) Then
            ' Only the extension of the configured name is kept. For example, a setting of "x.md"
            ' gives "Message_Reset_Expired_secured.md". An empty setting keeps ".html".
            strMotdFn = IO.Path.ChangeExtension(strMotdFn, IO.Path.GetExtension(MotdExtension))
        End If

        ' The file is looked up at the site root under the derived name.
        Await GetMotdAsync(Server.MapPath("~/" & strMotdFn), pnlMotd,
                           AppConfig.MotdResetExpiredMd5, AppConfig.MotdResetExpiredHeight, AppConfig.MotdResetExpiredScroll,
                           ifrmMotd, strMotdFn, Request)

        Await GetStdHdrFtrImgs(Master.Master, Server, Request)

    End Sub

End Class
