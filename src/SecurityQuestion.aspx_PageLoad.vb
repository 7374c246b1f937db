Imports System.IO
Imports System.Web

Partial Public Class SecurityQuestion
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Steps run in a fixed order, each able to redirect and leave: sequence check, session-lockout
    ''' expiry, session fail count, user fail count, user load, then either rebuilding context on
    ''' postback or showing the message of the day and the first question.
    ''' </summary>
    Protected Async Sub Page_Load(sender As Object, e As EventArgs)
        'At the very end, there is the initial page load differentiation'
        Dim isRealPostBack As Boolean = IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        SetupLocalResources()
        Gbl.NoBrowserCaching(Request, Response)
        ' A missing or non-numeric session value leaves sState at 0.
        Integer.TryParse(CStr(Session("SessionState")), sState)
        ' Only a session arriving from the reset step, or already on this page, may continue.
        If sState <> Gbl.SessionStates.Reset AndAlso sState <> Gbl.SessionStates.SecurityQuestion Then
            mLog4.Log4.Error(Gbl.ImpropSeq(sState, Request))
            Dim seqUrl As String = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
            ' Redirect with False does not end the request, so CompleteRequest skips the rest of
            ' the pipeline and Exit Sub stops this method from running on.
            Response.Redirect(seqUrl, False)
            mLog4.Log4.Debug("Did Redirect to " & seqUrl & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If
        ' Recording this page's state lets reloads and postbacks pass the check above.
        sState = Gbl.SessionStates.SecurityQuestion
        Session("SessionState") = sState

        ' LSRTim holds a lockout end written with CStr(Date), here and in the answer check, and is
        ' read back with CDate.
        Dim lsrTim As String = CStr(Session("LSRTim"))
        If Not String.IsNullOrWhiteSpace(lsrTim) Then
            Dim lockoutEnd As Date
            Try
                lockoutEnd = CDate(lsrTim)
            Catch ex As Exception
                mLog4.Log4.Error("LSRTim conversion error for " & lsrTim, ex)
                Dim errUrl As String = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
                Response.Redirect(errUrl, False)
                mLog4.Log4.Debug("Did Redirect to " & errUrl & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End Try
            ' Once the end time is reached, the key is removed and the load goes on as if there
            ' had been no lockout.
            If Now.Ticks >= lockoutEnd.Ticks Then
                mLog4.Log4.Info("Session Reset lockout has ended")
                Session.Remove("LSRTim")
            Else
                mLog4.Log4.Info("Session Reset Lockout time is in effect until " & lockoutEnd.ToString())
                Session("SessionState") = Gbl.SessionStates.LockoutSessReset
                If Not AppConfig.SuppressLckOutAlert Then
                    Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
                    Dim emCc = AppConfig.EmailUserAlertCc
                    Dim emBcc = AppConfig.EmailUserAlertBcc
                    Dim ipAddr As String = Gbl.GetIPAddr(Request)
                    Dim emBody As String = String.Format(Resources._Global.Gbl024f, vbCrLf, ipAddr)
                    Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl026s, DName, UName, emBody, "SQ-Load_Session_RepeatLockout_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
                End If
                'SessionClear'
                Gbl.SessionClear(Session)
                'Redirect to the user’s account locked out with session reset page
                Dim lockUrl As String = Gbl.MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
                Response.Redirect(lockUrl, False)
                mLog4.Log4.Debug("Did Redirect to " & lockUrl & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If
        End If

        ' With LkoutResetSQFail 3 and SessFailedLoginCount 3, sessFailsLeft is 0, so a new session
        ' lockout of LkoutResetSessDuration minutes starts.
        Dim maxFails As Integer = AppConfig.LkoutResetSQFail
        Dim sessFailsLeft As Integer = maxFails - SessFailedLoginCount
        If sessFailsLeft < 1 Then
            Dim lockoutUntil As Date = Now.AddMinutes(AppConfig.LkoutResetSessDuration)
            Session("LSRTim") = CStr(lockoutUntil)
            mLog4.Log4.Info("Set new Session Reset Lockout time until" & lockoutUntil.ToString())
            If Not AppConfig.SuppressLckOutAlert Then
                Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
                Dim emCc = AppConfig.EmailUserAlertCc
                Dim emBcc = AppConfig.EmailUserAlertBcc
                Dim ipAddr As String = Gbl.GetIPAddr(Request)
                Dim emBody As String = String.Format(Resources._Global.Gbl024f, vbCrLf, ipAddr)
                Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl026s, DName, UName, emBody, "SQ-Load_Session_Lockout_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
            End If
            'SessionClear'
            Gbl.SessionClear(Session)
            'Redirect to the user’s account locked out with session reset page
            Dim lockUrl As String = Gbl.MakeURLSecure("LockedoutSessReset.aspx", Request.Url)
            Response.Redirect(lockUrl, False)
            mLog4.Log4.Debug("Did Redirect to " & lockUrl & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If

        ' The test is strictly below the threshold: with a threshold of 3, 2 left shows the count
        ' and 3 left shows a blank.
        If sessFailsLeft < AppConfig.LkoutResetShowRemainThreshold Then
            Dim failFmt As String = GetLocalResourceObject("lblFailureTextSQResource1.Text").ToString()
            lblFailureTextSQ.Text = String.Format(failFmt, sessFailsLeft.ToString())
        Else
            ' A non-breaking space keeps the label's line in the layout when no count is shown.
            lblFailureTextSQ.Text = "&nbsp;"
        End If

        ' With no UID in the session, UID keeps the value it already had; a UID of zero or less
        ' throws.
        Dim uidObj As Object = Session("UID")
        If uidObj IsNot Nothing Then
            Dim uidVal As Integer = CInt(uidObj)
            mLog4.Log4.Debug(String.Format("In SQ Page_Load pulling UID {0} from SID {1}", uidObj.ToString(), Session.SessionID))
            If uidVal <= 0 Then
                Throw New ApplicationException("In SQ Page_Load UID not valid")
            End If
            UID = uidVal
        Else
            mLog4.Log4.Debug(String.Format("In SQ Page_Load no UID in SID {0}", Session.SessionID))
        End If

        ' A negative count means the activity list could not be read. With LkoutResetUnFail 5 and
        ' 5 failures, none are left and LockUserOut redirects to the user lockout page.
        Dim userFails As Integer = Gbl.UserSQActivitySince(UID, Request.Path)
        If userFails >= 0 Then
            Dim userFailsLeft As Integer = AppConfig.LkoutResetUnFail - userFails
            If userFailsLeft <= 0 Then
                Await LockUserOut(Now.AddMinutes(AppConfig.LkoutResetUserDuration), userFails)
                Exit Sub
            End If
        Else
            mLog4.Log4.Info("Didn't get user activity list so no check done")
        End If

        ' When GetUQs gives Nothing, the load stops here and the fields below are not set.
        If IsNothing(GetUQs()) Then
            Exit Sub
        End If
        'Persistent variables
        DName = UR.Domain
        ' These fields feed the To address and names of every alert e-mail, in this file and in
        ' the answer check.
        UName = UR.Name
        emAddl = UR.EmailAddl
        ADEmail = UR.EmailMain
        domUser = DName & "\" & UName

        ' The Refresh header fires 2 seconds after the session timeout; for example, 20 minutes
        ' gives "1202;URL=" and then the SessionExpired address.
        Session.Timeout = AppConfig.SessionTimeoutMins
        Dim pageUrl As String = Request.Url.AbsoluteUri
        ' The page's name is matched in any letter case, as the server finds the page.
        Dim expiredUrl As String = Replace(pageUrl, "SecurityQuestion.aspx", "SessionExpired.aspx", Compare:=CompareMethod.Text)
        Response.AppendHeader("Refresh", Convert.ToString(AppConfig.SessionTimeoutMins * 60 + 2) & ";URL=" & expiredUrl)

        ' A postback only rebuilds the context here; a wrong answer shows the next question from
        ' the validator through SetupQuestion(True).
        If isRealPostBack Then
            'Information returned from page during postback
            SetupContext()
        Else
            'Display the Motd information if appropriate'
            Dim motdFile As String = "Message_Security-Question_secured.html"
            ' The configured file's extension replaces ".html"; for example, a MotdSQ ending in
            ' ".htm" makes the name end in ".htm".
            Dim motdCfg As String = AppConfig.MotdSQ
            If Not String.IsNullOrWhiteSpace(motdCfg) Then
                motdFile = Path.ChangeExtension(motdFile, Path.GetExtension(motdCfg))
            End If
            Await Gbl.GetMotdAsync(Server.MapPath("~/" & motdFile), pnlMotd, AppConfig.MotdSQMd5, AppConfig.MotdSQHeight, AppConfig.MotdSQScroll, ifrmMotd, motdFile, Request)
            Await Gbl.GetStdHdrFtrImgs(CType(Master.Master, MasterPage), Server, Request)
            ' Focus and scroll position are set only when a question was actually put on the page.
            If Await SetupQuestion(False) Then
                Gbl.SetFocusAndPosition(Me, Request.Path, tbAnswer.ClientID, btnAnotherQ.ClientID)
            End If
        End If
    End Sub
End Class
