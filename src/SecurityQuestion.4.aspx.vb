Imports System.IO, System.Net, System.Net.Mail, System.Security.Cryptography, System.Text, System.Web, System.Web.Security,
    System.Web.UI, System.Web.UI.WebControls, System.DirectoryServices, System.DirectoryServices.AccountManagement

Partial Public Class SecurityQuestion
    Inherits System.Web.UI.Page

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim tLockoutEnd As Date
        Dim tel As Date
        Dim ipost As Boolean = Me.IsPostBack AndAlso
            String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Dim motd As String
        Dim session_uid As Object
        Dim lClnt As String
        Dim ControlText_TW1 As String

        Me.SetupLocalResources()

        Gbl.NoBrowserCaching(Request, Response)

        ' A missing or non-numeric state parses to 0 and is rejected below.
        Integer.TryParse(CStr(Session("SessionState")), Me.sState)
        If Me.sState <> 1 AndAlso Me.sState <> 2 Then
            ' 1 = passed by Reset Password matching on cache'd username
            ' 2 = security answer is incorrect and retrying
            mLog4.Log4.Error(Gbl.ImpropSeq(Me.sState, Request))
            Dim targetURL As String = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
            Me.Response.Redirect(targetURL, False)
            mLog4.Log4.Debug("Did Redirect to " & targetURL & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If
        ' Moving to state 2 lets a retry postback pass the check above.
        Me.sState = 2
        Session("SessionState") = Me.sState

        'our custom lockout mechanism. makes sure the lockout applies to
        'the connection not the user name which can be typed in by anyone
        Dim lLocout As String = Session("LSRTim")
        If Not String.IsNullOrWhiteSpace(lLocout) Then
            Try
                ' The lockout end is stored with CStr and read back with CDate, so both use the
                ' server's culture format. An unreadable value goes to ErrorPage.
                tLockoutEnd = CDate(lLocout)
            Catch ex As Exception
                mLog4.Log4.Error("LSRTim conversion error for " & lLocout, ex)
                Dim targetURL As String = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
                Me.Response.Redirect(targetURL, False)
                mLog4.Log4.Debug("Did Redirect to " & targetURL & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End Try
            tel = DateTime.Now
            ' An ended lockout is removed and the page carries on normally.
            If tel >= tLockoutEnd Then
                mLog4.Log4.Info("Session Reset lockout has ended")
                Session.Remove("LSRTim")
            Else
                mLog4.Log4.Info("Session Reset Lockout time is in effect until " & tLockoutEnd.ToString)
                Session("SessionState") = Gbl.SessionStates.LockoutSessReset
                'don't show the lockout on another user's email
                If Not AppConfig.SuppressLckOutAlert Then
                    Gbl.SendUserAlertEmail(Me.ADEmail, Me.emAddl, AppConfig.L4SmtpTo,
                        Resources._Global.Gbl026s, Me.DName, Me.UName,
                        Resources._Global.Gbl024s, "SQ-Load_Session_RepeatLockout_Email")
                End If
                ' The session is cleared after the alert, so this lockout is enforced by the
                ' redirect, not by later state checks.
                Gbl.SessionClear(Me.Session)
                Dim targetURL As String = Gbl.MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
                Me.Response.Redirect(targetURL, False)
                mLog4.Log4.Debug("Did Redirect to " & targetURL & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If
        End If
        Dim lUnFail As Integer = AppConfig.LkoutResetSQFail
        ' Remaining tries are LkoutResetSQFail minus this session's failures, e.g. 5 allowed with
        ' 3 failed leaves 2.
        Dim lkoutFailures As Integer = CInt(lUnFail - Me.SessFailedLoginCount)
        ' At zero or fewer remaining tries, a new session lockout starts for
        ' LkoutResetSessDuration minutes.
        If lkoutFailures < 1 Then
            tel = DateTime.Now
            tLockoutEnd = tel.AddMinutes(AppConfig.LkoutResetSessDuration)
            Session("LSRTim") = CStr(tLockoutEnd)
            mLog4.Log4.Info("Set new Session Reset Lockout time until" & tLockoutEnd.ToString)
            'don't show the lockout on another user's email
            If Not AppConfig.SuppressLckOutAlert Then
                Gbl.SendUserAlertEmail(Me.ADEmail, Me.emAddl, AppConfig.L4SmtpTo,
                    Resources._Global.Gbl026s, Me.DName, Me.UName,
                    Resources._Global.Gbl024s, "SQ-Load_Session_Lockout_Email")
            End If
            Gbl.SessionClear(Me.Session)
            Dim targetURL As String = Gbl.MakeURLSecure("LockedoutSessReset.aspx", Request.Url)
            Me.Response.Redirect(targetURL, False)
            mLog4.Log4.Debug("Did Redirect to " & targetURL & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        ElseIf lkoutFailures < AppConfig.LkoutResetShowRemainThreshold Then
            ControlText_TW1 = Me.GetLocalResourceObject("lblFailureTextSQResource1.Text").ToString
            Me.lblFailureTextSQ.Text = String.Format(ControlText_TW1, lkoutFailures.ToString)
        Else
            Me.lblFailureTextSQ.Text = "&nbsp;"
        End If

        session_uid = Session("UID")
        If session_uid IsNot Nothing Then
            Dim lUID = CInt(session_uid)
            mLog4.Log4.Debug(String.Format("In SQ Page_Load pulling UID {0} from SID {1}", session_uid.ToString, Session.SessionID))
            ' A UID of zero or less throws instead of being used.
            If lUID <= 0 Then
                Throw New ApplicationException("In SQ Page_Load UID not valid")
            End If
            Me.UID = CInt(session_uid)
        Else
            mLog4.Log4.Debug(String.Format("In SQ Page_Load no UID in SID {0}", Session.SessionID))
        End If

        Dim acts As Integer = Gbl.UserSQActivitySince(Me.UID, Me.Request.Path)
        ' A negative count means the activity list was not available, so the per-user check is
        ' skipped.
        If acts >= 0 Then
            ' The per-user limit uses LkoutResetUnFail, not the per-session setting, e.g. 3
            ' allowed with 3 activities leaves 0 and locks the user.
            Dim uAttempts As Integer = AppConfig.LkoutResetUnFail - acts
            If uAttempts <= 0 Then
                tel = DateTime.Now
                Me.LockUserOut(tel.AddMinutes(AppConfig.LkoutResetUserDuration), acts)
                Exit Sub
            End If
        Else
            mLog4.Log4.Info("Didn't get user activity list so no check done")
        End If

        ' UR is read only after GetUQs returns something.
        If IsNothing(Me.GetUQs()) Then Exit Sub

        Me.DName = Me.UR.Domain
        Me.UName = Me.UR.Name
        Me.emAddl = Me.UR.EmailAddl
        Me.ADEmail = Me.UR.EmailMain
        Me.domUser = Me.DName + "\" + Me.UName

        'Initialize session timeout tasks
        Me.Session.Timeout = AppConfig.SessionTimeoutMins
        Dim AbsUri As String = Me.Request.Url.AbsoluteUri
        Dim timeoutURL As String = AbsUri.Replace("SecurityQuestion.aspx", "SessionExpired.aspx")
        ' The browser moves to SessionExpired two seconds after the session timeout, e.g. 20
        ' minutes gives 1202 seconds.
        Me.Response.AppendHeader("Refresh", Convert.ToString((AppConfig.SessionTimeoutMins * 60) + 2) + ";URL=" + timeoutURL)

        If ipost = False Then
            motd = "Message_Security-Question_secured.html"
            lClnt = AppConfig.MotdSQ
            If Not String.IsNullOrWhiteSpace(lClnt) Then
                motd = Path.ChangeExtension(motd, Path.GetExtension(lClnt))
            End If
            Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd, AppConfig.MotdSQMd5,
                AppConfig.MotdSQHeight, AppConfig.MotdSQScroll, Me.ifrmMotd, motd, Request)

            Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)
            'First time into this page: chose the question, display it, and ask for the answer
            If Me.SetupQuestion(False) = False Then
                Exit Sub
            End If
            Gbl.SetFocusAndPosition(Me, Request.Path, Me.tbAnswer.ClientID, Me.btnAnotherQ.ClientID)
        Else
            'reload the context from the cache
            Me.SetupContext()
        End If

    End Sub

End Class
