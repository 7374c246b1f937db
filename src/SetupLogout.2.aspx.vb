Imports System.IO
Imports System.Security.Principal
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Text

Partial Public Class _SetupLogout
    Inherits System.Web.UI.Page

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim motd As String
        Dim ub As CustomPrincipal
        Dim sb As StringBuilder
        Dim lClnt As String

        'the previous pages create CustomPrincipal in UserLoginValidate, and
        'Global_AcquireRequestState

        Session("SessionState") = Gbl.SessionStates.SetupLogout
        Dim strJavaScript As String = "alert('Your browser session has ended')"
        ' The alert runs in the browser once the page has loaded.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", strJavaScript, True)

        Gbl.NoBrowserCaching(Request, Response)

        'MOTD
        motd = "Message_Setup-Logout_secured.html"
        lClnt = AppConfig.MotdLogout
        If Not String.IsNullOrWhiteSpace(lClnt) Then
            motd = Path.ChangeExtension(motd, Path.GetExtension(lClnt))
        End If
        ' This page uses the same MOTD file and settings as SetupLogin2.
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd,
            AppConfig.MotdLogoutMd5, AppConfig.MotdLogoutHeight, AppConfig.MotdLogoutScroll, Me.ifrmMotd, motd, Request)

        Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)

        'Page.User.Identity
        Dim e2 = Me.User

        ' This is the negation of the postback test, so the warning is rebuilt on every
        ' non-postback load.
        If Not Me.IsPostBack OrElse Not String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then

            sb = New StringBuilder
            ub = Nothing
            If TypeOf Me.User Is CustomPrincipal Then
                ub = CType(Me.Context.User, CustomPrincipal)
            End If

            ' The builder is still empty here, so lblMessage is always cleared.
            Me.lblMessage.Text = sb.ToString
            sb.Clear()

            sb.Append("<strong>Security Warning: </strong>")
            sb.Append("Until it is restarted, your browser may continue to have access to your account. Simply closing the browser window/tab is NOT sufficient: The account may remain accessible to the browser. Therefore, it is strongly recommended that you completely restart your browser (by closing ALL browser windows/tabs) rather than just closing this page.")
            Me.lblDomSecurity.Text = sb.ToString
            Me.lblDomSecurity.Visible = True
        End If

    End Sub

End Class
