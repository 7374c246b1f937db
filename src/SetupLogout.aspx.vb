' Ends the setup session and shows its closing page. It marks the session as SetupLogout, raises a
' browser alert, turns off caching, and loads the logout message of the day and the standard
' header and footer images. On a load that is not a POST postback, it also shows a warning to
' restart the browser.
Imports System.Web.UI

Partial Public Class _SetupLogout : Inherits System.Web.UI.Page

    Private Async Sub SetupLogout_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The state is stored before the awaits below, so it is already set if loading the message
        ' of the day fails.
        Session("SessionState") = Gbl.SessionStates.SetupLogout
        Dim strAlert As String = "alert('Your browser session has ended');"
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "Info", strAlert, True)

        NoBrowserCaching(Request, Response)

        'not typical to delay visibility of MOTD's on logout because code thinks it's-about-to-logout-the-user for now
        Dim strMotdFn As String = "Message_Setup-Logout_secured.html"
        ' Only the extension of this setting is used. A setting of "x.md" gives
        ' "Message_Setup-Logout_secured.md", and a blank setting keeps ".html".
        Dim MotdExtension As String = AppConfig.MotdLogout
        If Not String.IsNullOrWhiteSpace(MotdExtension) Then
            strMotdFn = IO.Path.ChangeExtension(strMotdFn, IO.Path.GetExtension(MotdExtension))
        End If

        Await GetMotdAsync(Server.MapPath("~/" & strMotdFn), pnlMotd,
                           AppConfig.MotdLogoutMd5, AppConfig.MotdLogoutHeight, AppConfig.MotdLogoutScroll,
                           ifrmMotd, strMotdFn, Request)

        Await GetStdHdrFtrImgs(Master.Master, Server, Request)

        ' Only a POST postback stops here. A first load or a GET request goes on to set the
        ' labels.
        If IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim output As New Text.StringBuilder
        Dim objCP As CustomPrincipal = Nothing
        If TypeOf User Is CustomPrincipal Then objCP = DirectCast(Context.User, CustomPrincipal)

        ' The builder is still empty here, so this clears lblMessage.
        lblMessage.Text = output.ToString()
        output.Clear()
        output.Append("<strong>Security Warning: </strong>")
        output.Append("Until it is restarted, your browser may continue to have access to your account. " &
                      "Simply closing the browser window/tab is NOT sufficient: The account may remain accessible to the browser. " &
                      "Therefore, it is strongly recommended that you completely restart your browser (by closing ALL browser windows/tabs) rather than just closing this page.")

        lblDomSecurity.Text = output.ToString()
        lblDomSecurity.Visible = True
    End Sub

End Class
