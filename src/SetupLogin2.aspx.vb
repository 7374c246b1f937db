Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security

''' <summary>
''' Second step of the setup login: the password of the user named on SetupLogin1. The parameterless constructor
''' just calls the Page constructor.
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
        Dim sb As System.Text.StringBuilder
        Dim domUser As String
        Dim ipost As Boolean = Me.IsPostBack AndAlso
            String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Dim motdSetting As String

        ' Any exception on this page is logged and then handed to Gbl.ErrorPage.
        Try

            'this page creates the CustomPrincipal in UserLoginValidate, and
            'Global_AcquireRequestState rebuilds it from the forms ticket

            Gbl.NoBrowserCaching(Request, Response)

            Dim SessState As Integer
            Integer.TryParse(CStr(Session("SessionState")), SessState)
            Me.Session("SessionState") = Gbl.SessionStates.SetupLogin
            ' Only SetupLogin1 (state SetupLogin2) or a postback of this page (state SetupLogin) may enter.
            If SessState <> Gbl.SessionStates.SetupLogin2 AndAlso SessState <> Gbl.SessionStates.SetupLogin Then
                mLog4.Log4.Error(Gbl.ImpropSeq(SessState, Request))
                Dim targetURL As String = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
                Me.Response.Redirect(targetURL, False)
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If

            If Not ipost Then
                ' The user record (added when new) gives the UID that the password check and the lockout need.
                Dim dm As New Domain
                Gbl.GetDomainFromID(CInt(Session("DomId")), "SetupLogin2.Page_Load", dm)
                Dim ur As UserRec = Gbl.UserRecGetOrAddNoEmail(0, dm.DomainName, CStr(Session("UserName")), Nothing, -1,
                                                               Session.SessionID, Gbl.GetIPAddr(Request))
                If ur Is Nothing Then Throw New ApplicationException("No user record for " & CStr(Session("UserName")))
                Session("UID") = ur.UserID
                ' A user still locked out of setup goes to LockedoutUserSetup.aspx.
                If Date.Now < ur.LockoutTimeSetup Then
                    Me.LockedOut(ur, ur.LockoutTimeSetup, Gbl.SUAEID_SL2LoadRepeat_Lockout, "LockedoutUserSetup.aspx")
                    Exit Sub
                End If
            End If

            'MOTD
            motd = "Message_Setup-Login1_secured.html"
            motdSetting = AppConfig.MotdLogin1
            If Not String.IsNullOrWhiteSpace(motdSetting) Then
                motd = Path.ChangeExtension(motd, Path.GetExtension(motdSetting))
            End If
            ' Both steps of the setup login use the same MOTD file and settings.
            Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd, AppConfig.MotdLogin1Md5,
                AppConfig.MotdLogin1Height, AppConfig.MotdLogin1Scroll, Me.ifrmMotd, motd, Request)

            Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)
            Gbl.SetFocusAndPosition(Me, Request.Path, Me.tbPassword.ClientID, Me.btnLogin.ClientID)

            ' This is the negation of the postback test, so the warning is built on any load that
            ' is not a POST postback.
            If Not Me.IsPostBack OrElse Not String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then

                sb = New System.Text.StringBuilder
                ub = Nothing
                ' Only a CustomPrincipal gets the warning text. For any other user, Return leaves
                ' lblDomSecurity as the markup defines it.
                If TypeOf Me.User Is CustomPrincipal Then
                    ub = CType(Me.Context.User, CustomPrincipal)
                    domUser = Resources._Global.FieldsAre.Replace("{0}", ub.Username).Replace("{1}", ub.DomainName)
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

    ''' <summary>
    ''' Checks the password in the directory (Gbl.AuthenticateUser builds the CustomPrincipal), signs the user in with
    ''' a forms ticket holding the principal's name and UserData "DomainID{TAB}UID{TAB}ADEmail" (Gbl.UserDataSepChr,
    ''' read back by Global_AcquireRequestState), and goes on to
    ''' SecuredPages/Setup.aspx. A wrong password counts as a setup failure of the session (SFLTims, as on
    ''' SetupLogin1); after LkoutSetupUnFail of them the user is locked out of setup for LkoutSetupUserDuration.
    ''' </summary>
    Protected Sub UserLoginValidate(sender As Object, e As EventArgs) Handles btnLogin.Click
        Try
            Dim UID As Integer = CInt(Session("UID"))
            Dim ur As UserRec = Gbl.UserRecGetByID(UID, Session.SessionID)
            ' No user record when Page_Load has redirected (the click event still runs after it).
            If ur Is Nothing Then Exit Sub
            If Date.Now < ur.LockoutTimeSetup Then
                Me.LockedOut(ur, ur.LockoutTimeSetup, Gbl.SUAEID_SL2ButtonClick_RepeatLockout, "LockedoutUserSetup.aspx")
                Exit Sub
            End If

            Dim uservalid As String = String.Empty
            Dim emailMain As String = String.Empty
            Dim cp As CustomPrincipal = Nothing
            If Gbl.AuthenticateUser(UID, CInt(Session("DomId")), CStr(Session("UserName")), Me.tbPassword.Text, uservalid, emailMain, cp) Then
                If ur.EmailMain <> emailMain Then
                    Gbl.ADEmailUpdate(UID, ur.EmailMain, emailMain, Session.SessionID, Gbl.GetIPAddr(Request))
                    ur.EmailMain = emailMain
                End If
                Dim tkt As New FormsAuthenticationTicket(1, cp.Identity.Name, Date.Now, Date.Now.AddMinutes(AppConfig.SessionTimeoutMins), False,
                                                         String.Join(Gbl.UserDataSepChr(0), cp.DomainID, cp.UID, cp.ADEmail))
                Dim ck As New HttpCookie(FormsAuthentication.FormsCookieName, FormsAuthentication.Encrypt(tkt))
                ck.HttpOnly = True
                ck.Secure = FormsAuthentication.RequireSSL
                ck.Path = FormsAuthentication.FormsCookiePath
                ' Set replaces the expired cookie that the master page's SignOut added to this response.
                Response.Cookies.Set(ck)
                Dim strSetupPg As String = Gbl.MakeURLSecure("SecuredPages/Setup.aspx", Request.Url)
                Response.Redirect(strSetupPg, False)
                mLog4.Log4.Debug("Did Redirect to " & strSetupPg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If

            If emailMain = Gbl.ServerDown Then
                Me.lblMessage.Text = GetLocalResourceObject("WPSetupLogin2003").ToString
                Exit Sub
            End If

            Dim fails As List(Of Date) = Gbl.GetSessFailedTimes("SFLTims", Session)
            fails.Add(Date.Now)
            Session("SFLTims") = Gbl.Times2String(fails)
            If Not AppConfig.SuppressLogin1Alert Then
                Gbl.SendUserAlertEmail(Email.EmailStringsConcat(ur.EmailMain, ur.EmailAddl), AppConfig.EmailUserAlertCc, AppConfig.EmailUserAlertBcc,
                                       GetLocalResourceObject("WPSetupLogin2FailSubj").ToString, ur.Domain, ur.Name,
                                       String.Format(GetLocalResourceObject("WPSetupLogin2FailBody").ToString, vbCrLf, Gbl.AccessedBy(Request)),
                                       Gbl.SUAEID_SL2_LoginFail)
            End If
            Dim intNumAttemptsRemaing As Integer = AppConfig.LkoutSetupUnFail - fails.Count
            If intNumAttemptsRemaing <= 0 Then
                Dim datLockoutTime As Date = Date.Now.AddMinutes(AppConfig.LkoutSetupUserDuration)
                If Not Gbl.SetUserSULOTim(UID, datLockoutTime, Request.Path, Session.SessionID) Then
                    mLog4.Log4.Fatal(String.Format("DB call failed when setting Setup LockoutTime for user: {0} ", UID))
                End If
                Me.LockedOut(ur, datLockoutTime, Gbl.SUAEID_SL2ButtonClick_Lockout, "LockedOutSessSetup.aspx")
                Exit Sub
            End If
            Me.lblMessage.Text = GetLocalResourceObject("WPSetupLogin2001").ToString
            If intNumAttemptsRemaing <= AppConfig.LkoutSetupShowRemainThreshold Then
                Me.lblMessage.Text &= String.Format(GetLocalResourceObject("WPSetupLogin2002").ToString, intNumAttemptsRemaing)
            End If

        Catch ex As Exception
            mLog4.Log4.Error(ex.Message, ex)
            Gbl.ErrorPage(Me.Page, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the lockout end in LSSTim (the lockout pages show it), sends the lockout alert e-mail under the given
    ''' id, clears the session's user data and redirects to the lockout page.
    ''' </summary>
    Private Sub LockedOut(ur As UserRec, datLockoutTime As Date, emId As String, pg As String)
        mLog4.Log4.Info(String.Format("Setup lockout of UID {0} until {1} ({2})", ur.UserID, datLockoutTime, emId))
        Session("LSSTim") = CStr(datLockoutTime)
        If Not AppConfig.SuppressLckOutAlert Then
            Gbl.SendUserAlertEmail(Email.EmailStringsConcat(ur.EmailMain, ur.EmailAddl), AppConfig.EmailUserAlertCc, AppConfig.EmailUserAlertBcc,
                                   Resources._Global.Gbl026s, ur.Domain, ur.Name,
                                   String.Format(GetLocalResourceObject("WPSetupLogin2LockoutBody").ToString, vbCrLf, Gbl.AccessedBy(Request)),
                                   emId)
        End If
        Gbl.SessionClear(Session)
        Dim strLockedoutPg As String = Gbl.MakeURLSecure(pg, Request.Url)
        Response.Redirect(strLockedoutPg, False)
        mLog4.Log4.Debug("Did Redirect to " & strLockedoutPg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

End Class
