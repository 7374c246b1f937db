Imports System.IO
Imports System.Security.Principal
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Second step of the setup login. The parameterless constructor just calls the Page constructor.
''' </summary>
Partial Public Class SetupLogin2
    Inherits System.Web.UI.Page

#Region "Setup_Login2 Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim motd As String
        Dim ub As CustomPrincipal
        Dim e2 = Me.User
        Dim sb As System.Text.StringBuilder
        Dim domUser As String
        Dim ipost As Boolean = Me.IsPostBack AndAlso
            String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Dim lClnt As String

        ' Any exception on this page is logged and then handed to Gbl.ErrorPage.
        Try

            'the previous pages create CustomPrincipal in UserLoginValidate, and
            'Global_AcquireRequestState

            Gbl.NoBrowserCaching(Request, Response)

            Me.Session("SessionState") = Gbl.SessionStates.SetupLogin
            Dim strJavaScript As String = "alert('Your browser session has ended')"
            ' The alert runs in the browser once the page has loaded.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", strJavaScript, True)

            'MOTD
            motd = "Message_Setup-Logout_secured.html"
            lClnt = AppConfig.MotdLogout
            If Not String.IsNullOrWhiteSpace(lClnt) Then
                motd = Path.ChangeExtension(motd, Path.GetExtension(lClnt))
            End If
            ' This page uses the same MOTD file and logout settings as SetupLogout.
            Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd, AppConfig.MotdLogoutMd5,
                AppConfig.MotdLogoutHeight, AppConfig.MotdLogoutScroll, Me.ifrmMotd, motd, Request)

            Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)

            ' This is the negation of the postback test, so the warning is built on any load that
            ' is not a POST postback.
            If Not Me.IsPostBack OrElse Not String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then

                sb = New System.Text.StringBuilder
                ub = Nothing
                ' Only a CustomPrincipal gets the warning text. For any other user, Return leaves
                ' lblDomSecurity as the markup defines it.
                If TypeOf Me.User Is CustomPrincipal Then
                    ub = CType(Me.Context.User, CustomPrincipal)
                    domUser = CStr(Resources._Global.FieldsAre.Replace("{0}", ub.Username).Replace("{1}", ub.DomainName))
                Else
                    Return 'logout
                End If

                Me.lblMessage.Text = ""
                sb.Clear()

                sb.Append("<strong>Security Warning: </strong>")
                sb.Append("Until it is restarted, your browser may continue to have access to your account. Simply closing the browser window/tab is NOT sufficient: The account may remain accessible to the browser. Therefore, it is strongly recommended that you completely restart your browser (by closing ALL browser windows/tabs) rather than just closing this page.")
                Me.lblDomSecurity.Text = sb.ToString
                Me.lblDomSecurity.Visible = True

            End If

        Catch ex As Exception
            mLog4.Log4.Error(ex.Message, ex)
            Gbl.ErrorPage(Me.Page, ex)

        End Try

    End Sub

End Class
