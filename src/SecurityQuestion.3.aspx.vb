Imports System
Imports System.Configuration
Imports System.Data.Entity.Core
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Core.Objects
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Net

Imports log4net

Partial Public Class SecurityQuestion
    Inherits System.Web.UI.Page

    Private UID As Integer
    Private ADQnA As String
    Private ADHash As String
    Private UQs As Dictionary(Of Integer, String)

    Private SessFailedLoginCount As Integer

    ''' <summary>
    ''' Each early exit redirects and ends with Exit Sub, because CompleteRequest skips the later
    ''' pipeline events but does not stop this method.
    ''' </summary>
    Public Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim IsPostBack As Boolean
        Dim LCKmess As String
        Dim ReDirTarg As String

        'FIXName: Initial checks for stange things and SessionState
        ' Check HTTP request header to make sure it's a POST
        ' SessionState checking improved for #146
        If Me.IsPostBack AndAlso String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then
            ' True only for a postback that really arrived as POST; it deliberately hides
            ' Me.IsPostBack for the rest of the method.
            IsPostBack = True
        Else
            IsPostBack = False
        End If

        SetupLocalResources()

        NoBrowserCaching(Request, Response)

        ' A missing or non-numeric value leaves sState at 0, which fails the check below unless a
        ' state is defined as 0.
        Integer.TryParse(Session.Item("SessionState"), sState)
        'SessionState must be 1 - New-password considered not posted yet,
        ' or 2 = AD & SQs pulled to here 
        If sState <> Gbl.SessionStates.NewUserPwdReset AndAlso sState <> Gbl.SessionStates.SecurityQuestionPage Then
            Log4.Error(Gbl.ImpropSeq(sState, Request))
            ReDirTarg = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
            ' Passing False avoids the thread abort that Redirect would otherwise raise.
            Response.Redirect(ReDirTarg, False)
            Log4.Debug("Did Redirect to " & ReDirTarg & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest() 'This directly ends processing of the page
            Exit Sub
        End If

        ' Moving to SecurityQuestionPage before the lockout checks means a reload of this page
        ' passes the sequence check.
        sState = Gbl.SessionStates.SecurityQuestionPage
        Session.Item("SessionState") = sState

        'Session LOCKOUT HANDLING OF ATTEMPTED PAGE LOAD REGION STARTS HERE in SecurityQuestion.aspx
        'Part 2 of Session Lockout : Page Load lockout handling #144
        Dim tLckRset As String = Session.Item("LSRTim")
        If Not String.IsNullOrWhiteSpace(tLckRset) Then
            ' Check for retry being inside the SessionReset Lockout Limited period
            Dim CurrLckT As DateTime
            Try
                ' The value is written with CStr when a lockout starts; anything CDate cannot
                ' parse goes to the error page.
                CurrLckT = CDate(tLckRset)
            Catch ex As Exception
                Log4.Error("LSRTim conversion error for " & tLckRset, ex)
                ReDirTarg = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
                Response.Redirect(ReDirTarg, False)
                Log4.Debug("Did Redirect to " & ReDirTarg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest() 'This directly ends processing of the page
                Exit Sub
            End Try

            Dim UsrTim As Date = System.DateTime.Now

            ' Both times are local DateTime.Now values, so the ticks are compared directly.
            If UsrTim.Ticks >= CurrLckT.Ticks Then
                Log4.Info("Session Reset lockout has ended")
                Call Session.Remove("LSRTim")
            Else
                Log4.Info("Session Reset Lockout time is in effect until " & CurrLckT.ToString)
                Session.Item("SessionState") = Gbl.SessionStates.LockoutSessReset
                If Not AppConfig.SuppressLckOutAlert Then
                    LCKmess = String.Format(Resources._Global.Gbl024f, vbNewLine, Gbl.GetIPAddr(Me.Request))
                    SendUserAlertEmail(EmailStringsConcat(ADEmail, emAddl), AppConfig.EmailUserAlertCc,
                        AppConfig.EmailUserAlertBcc, Resources._Global.Gbl026s, DName, UName, LCKmess, "SQ-Load_Session_RepeatLockout_Email")
                End If
                ' Clearing the session means the next request fails the sequence check instead of
                ' resuming the reset.
                Call SessionClear(Session)
                ' Below necessary so that tests for various improper sequences work
                ReDirTarg = MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
                Response.Redirect(ReDirTarg, False)
                Log4.Debug("Did Redirect to " & ReDirTarg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest() 'This directly ends processing of the page
                Exit Sub
            End If
        End If

        'FIXName: Successful load of SQ for new user SESSIONS LOCKOUT HANDLING STARTS HERE in SecurityQuestion.aspx
        Dim sfail = AppConfig.LkoutResetSQFail - SessFailedLoginCount

        ' No attempts remain (zero or negative), so a session lockout starts.
        If sfail < 1 Then
            'Limit exceeded so session lockout
            Dim CurrLckT As DateTime = System.DateTime.Now
            ' For example, LkoutResetSessDuration 15 gives a lockout ending 15 minutes from now.
            Dim NewLkOutTime = CurrLckT.AddMinutes(AppConfig.LkoutResetSessDuration)
            Session.Item("LSRTim") = CStr(NewLkOutTime)
            Log4.Info("Set new Session Reset Lockout time until" & NewLkOutTime.ToString)
            If Not AppConfig.SuppressLckOutAlert Then
                LCKmess = String.Format(Resources._Global.Gbl024f, vbNewLine, Gbl.GetIPAddr(Me.Request))
                SendUserAlertEmail(EmailStringsConcat(ADEmail, emAddl), AppConfig.EmailUserAlertCc,
                    AppConfig.EmailUserAlertBcc, Resources._Global.Gbl026s, DName, UName, LCKmess, "SQ-Load_Session_Lockout_Email")
            End If
            Call SessionClear(Session)
            ' Below necessary so that tests for various improper sequences work
            ReDirTarg = MakeURLSecure("LockedoutSessReset.aspx", Request.Url)
            ' Only the case of the page name differs from the earlier redirect.
            Response.Redirect(ReDirTarg, False)
            Log4.Debug("Did Redirect to " & ReDirTarg & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest() 'This directly ends processing of the page
            Exit Sub
        ElseIf sfail < AppConfig.LkoutResetShowRemainThreshold Then
            'Post the number of fails left
            lblFailureTextSQ.Text = String.Format(GetLocalResourceObject("lblFailureTextSQResource1.Text").ToString, sfail.ToString)
        Else
            ' A non-breaking space keeps the label from rendering empty.
            lblFailureTextSQ.Text = "&nbsp;"
        End If

        'Make sure there's a UID to track
        Dim tUID = Session.Item("UID")
        ' With no UID, UID stays 0 and the activity lookup below runs with 0.
        If tUID IsNot Nothing Then
            Dim tUIDi As Integer = CType(tUID, Integer)
            Log4.Debug(String.Format("In SQ Page_Load pulling UID {0} from SID {1}", tUID.ToString, Session.SessionID))
            ' A UID of zero or less throws instead of redirecting.
            If tUIDi <= 0 Then
                Throw New ApplicationException("In SQ Page_Load UID not valid")
            End If
            UID = CType(tUID, Integer)
        Else
            Log4.Debug(String.Format("In SQ Page_Load no UID in SID {0}", Session.SessionID))
        End If

        ' Get & Test for User-based Lockout (NOT Session-based lockout), has this UID had too many User-based recent failure of ANY activity
        Dim ufail = UserSQActivitySince(Me.UID, Me.Request.Path)
        ' A negative count means the lookup failed, and the user lockout check is skipped.
        If ufail >= 0 Then
            ' For example, LkoutResetUnFail 10 with 10 recent failures leaves 0, so the user is
            ' locked out.
            Dim UnameAtmptRemain As Integer = AppConfig.LkoutResetUnFail - ufail
            If UnameAtmptRemain <= 0 Then
                'Limit for UNAME attempts Exceeded so LOCKOUT user
                LockUserOut(System.DateTime.Now.AddMinutes(AppConfig.LkoutResetUserDuration), ufail)
                Exit Sub
            End If
        Else 'Something didn't work right and we didn't get a meaningful result - we just move on with warning given
            Log4.Info("Didn't get user activity list so no check done")
        End If

        'Get UQs and put them on the pages - Won't try to pull new UQs if there's one already showing
        'Could do it with Serialization in the cookie, but decided to try Caching server-side per session
        If Not IsNothing(GetUQs()) Then

            DName = UR.Domain
            UName = UR.Name
            emAddl = UR.EmailAddl
            ADEmail = UR.EmailMain

            domUser = DName & "\" & UName
            'Set Session lifetime here (rather than on web.config so a little different than all other pages
            ' Setting this lifetime here but failure time in the globals.asax.vb file
            Session.Timeout = AppConfig.SessionTimeoutMins
            ' Setting push to new page as this one expires just doesn't work as all the cookies seem tied to this page.
            ' Extra 2 seconds given to reduce race condition on the end of the session and what happens first
            Dim cururl = Me.Request.Url.AbsoluteUri
            ' Replace is case-sensitive; if the URL holds the page name in another case, the
            ' refresh target stays this page.
            Dim tgrturl = cururl.Replace("SecurityQuestion.aspx", "SessionExpired.aspx")
            ' For example, SessionTimeoutMins 20 gives "1202;URL=…", two seconds after the session
            ' ends.
            Response.AppendHeader("Refresh", Convert.ToString((AppConfig.SessionTimeoutMins * 60) + 2) & ";URL=" & tgrturl)

            ' Postbacks go to SetupContext and skip the MOTD and new question selection.
            If IsPostBack Then
                SetupContext()
                Exit Sub
            End If

            Dim MOTD As String = "Message_Security-Question_secured.html"
            Dim motdin = AppConfig.MotdSQ
            If Not String.IsNullOrWhiteSpace(motdin) Then
                ' Only the extension of the configured file is used; the base name stays fixed, so
                ' "x.md" gives "Message_Security-Question_secured.md".
                MOTD = Path.ChangeExtension(MOTD, IO.Path.GetExtension(motdin))
            End If

            Await GetMotdAsync(Server.MapPath("~/" & MOTD), pnlMotd, AppConfig.MotdSQMd5, AppConfig.MotdSQHeight, AppConfig.MotdSQScroll, ifrmMotd, MOTD, Request)
            'Create an MOTD markup in HTML
            'Page header & Footer 
            Await GetStdHdrFtrImgs(CType(Master.Master, MasterPage), Server, Request)

            'Select a new UQ and put it in the Session
            If Not SetupQuestion(False) Then
                ' If no question could be set up, focus is not placed.
                Exit Sub
            End If

            'Do focus last
            Call Gbl.SetFocusAndPosition(Me, Request.Path, tbAnswer.ClientID, btnAnotherQ.ClientID)

        End If

    End Sub

End Class
