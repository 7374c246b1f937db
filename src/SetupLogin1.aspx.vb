Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DirectoryServices.AccountManagement

Partial Public Class SetupLogin1
    Inherits System.Web.UI.Page

    Private _lastSessFailedSetupCountVal As Integer

    ''' <summary>
    ''' Failed setup logins live in Session("SFLTims") as a string of timestamps, and the count is
    ''' the number of times Gbl.GetSessFailedTimes returns. Each read writes that list back, so the
    ''' stored string matches the count just returned.
    ''' </summary>
    Private Property SessFailedSetupCount() As Integer
        Get
            Dim CountInSess = Gbl.GetSessFailedTimes("SFLTims", Session)
            Dim Count As Integer = CountInSess.Count
            Dim s = Gbl.Times2String(CountInSess)
            Session("SFLTims") = s
            mLog4.Log4.Debug("SetupLogin1.aspx Get set SFLTims to: " & Count.ToString & vbCrLf & s)
            _lastSessFailedSetupCountVal = Count
            Return Count
        End Get
        Set(value As Integer)
            ' Zero removes the key rather than storing an empty list.
            If value = 0 Then
                mLog4.Log4.Debug("SetupLogin1.aspx removing SFLTims")
                Session.Remove("SFLTims")
                _lastSessFailedSetupCountVal = 0
            Else
                Dim CountInSess = Gbl.GetSessFailedTimes("SFLTims", Session)
                Dim cs As Integer = CountInSess.Count
                ' Only one failure may be added per set, as in SessFailedSetupCount += 1.
                If value <> cs + 1 Then Throw New ArgumentException(String.Format("Bad value for SFLTims old: {0} new: {1} - check code", cs, value))
                CountInSess.Add(Date.Now)
                Dim s = Gbl.Times2String(CountInSess)
                Session("SFLTims") = s
                _lastSessFailedSetupCountVal = CountInSess.Count
                mLog4.Log4.Debug("SetupLogin1.aspx set updated SFLTims to: " & CountInSess.Count.ToString & vbCrLf & s)
            End If
        End Set
    End Property

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' HTTPS is checked first, so none of the session or lockout work below runs over a plain
        ' connection.
        If Not Request.IsSecureConnection Then
            mLog4.Log4.Info("SetupLogin1.aspx Page_Load not SSL so redirecting")
            ' Redirect(…, False) plus CompleteRequest does not stop this method, so the Exit Sub
            ' that follows is required. Every redirect below uses the same pattern.
            Response.Redirect("HTTPSRequired.aspx", False)
            mLog4.Log4.Debug("SetupLogin1.aspx Page_Load did Redirect, so now CompleteRequest")
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If

        ' A postback counts here only when it is also a POST.
        Dim blnPostBack As Boolean = (IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase))

        Dim lblPageNotify As Label = FindFirstControlRecursive("System.Web.UI.WebControls.Label", Me.PageUpdateProgress)
        If lblPageNotify IsNot Nothing Then
            lblPageNotify.Text = GetLocalResourceObject("LabelResource1.Text").ToString()
        End If


        'This clears any possibly active session information from earlier, in case the user earlier refused to close their browser and started over
        Gbl.SessionClear(Session)
        Dim intPrevState As Integer
        '2104210 Change from assuming Session("SessionState") will be the proper Type
        Integer.TryParse(Session("SessionState"), intPrevState)

        ' The state is set after SessionClear, so it survives the clear.
        Session("SessionState") = Gbl.SessionStates.SetupLogin1


        ' LSSTim is read after Gbl.SessionClear. A lockout carries over only if SessionClear
        ' leaves that key in place.
        Dim strLockoutSessSetup As String = Session("LSSTim")
        If Not String.IsNullOrWhiteSpace(strLockoutSessSetup) Then
            Dim datLsSTime As DateTime
            Try
                ' The text was written with CStr in LoginButton_Click, and CDate reads it back.
                ' Both use the current culture. Text that will not parse goes to the error page
                ' rather than skipping the lockout.
                datLsSTime = CDate(strLockoutSessSetup)
            Catch ex As Exception
                mLog4.Log4.Error("LSSTim conversion error for " & strLockoutSessSetup, ex)
                Dim strErrorPg As String = MakeURLSecure("ErrorPage.aspx", Request.Url)
                Response.Redirect(strErrorPg, False)
                mLog4.Log4.Debug("Did Redirect to " & strErrorPg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End Try

            Dim datCurrTime As Date = Date.Now
            ' The lockout ends exactly at the stored time. An expired entry is removed so later
            ' loads skip this check.
            If datCurrTime.Ticks >= datLsSTime.Ticks Then
                mLog4.Log4.Info("Session Setup lockout has ended")
                Session.Remove("LSSTim")
            Else 'if current time < lockout-end-time
                mLog4.Log4.Info("Session Setup Lockout time is in effect until " & datLsSTime.ToString())
                Session("SessionState") = Gbl.SessionStates.LockoutSessSetup
                Gbl.SessionClear(Session)
                Dim strLockedoutSessSetupPg As String = MakeURLSecure("LockedOutSessSetup.aspx", Request.Url)
                Response.Redirect(strLockedoutSessSetupPg, False)
                mLog4.Log4.Debug("Did Redirect to " & strLockedoutSessSetupPg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If
        End If


        Me.UserRegexVal.ValidationExpression = AppConfig.UsernameValidationRegex


        'not typical to delay visibility of MOTD's for now
        Dim strMotdFn As String = "Message_Setup-Login1_secured.html"
        Dim MotdExtension As String = AppConfig.MotdLogin1
        If Not String.IsNullOrWhiteSpace(MotdExtension) Then
            strMotdFn = IO.Path.ChangeExtension(strMotdFn, IO.Path.GetExtension(MotdExtension))
        End If

        Await GetMotdAsync(Server.MapPath("~/" & strMotdFn), pnlMotd,
                           AppConfig.MotdLogin1Md5, AppConfig.MotdLogin1Height, AppConfig.MotdLogin1Scroll,
                           ifrmMotd, strMotdFn, Request)

        Await GetStdHdrFtrImgs(Master.Master, Server, Request)


        ' Runs on postbacks too, before the early exit below.
        SetFocusAndPosition(Me, Request.Path, tbUserName.ClientID, btnLogin.ClientID)

        ' The domain list is filled only on the first GET. On postback the click handler reads the
        ' selection restored with the posted page.
        If blnPostBack Then 'No pre-page-render tasks to perform during repeated Login button pressed before a successful login.
            Exit Sub
        End If


        Dim intLkoutSetupFail As Integer = AppConfig.LkoutSetupUnFail
        ' For example, LkoutSetupUnFail = 5 with 3 session failures leaves 2. That is shown when
        ' LkoutSetupShowRemainThreshold >= 2, and 0 or less redirects to the lockout page.
        Dim intNumAttemptsRemaing As Integer = intLkoutSetupFail - SessFailedSetupCount
        If intNumAttemptsRemaing <= 0 Then
            Dim datCurrTime As Date = Date.Now
            Dim datLockoutTime As DateTime = datCurrTime.AddMinutes(AppConfig.LkoutSetupUserDuration)
            mLog4.Log4.Info(String.Format("Set new Session Setup Lockout time until {0} because setup attempts remaining= {1}",
                                   datLockoutTime.ToString(), intNumAttemptsRemaing))
            Session("LSSTim") = CStr(datLockoutTime)
            Gbl.SessionClear(Session)
            Dim strLockedoutSessSetupPg As String = MakeURLSecure("LockedOutSessSetup.aspx", Request.Url)
            Response.Redirect(strLockedoutSessSetupPg, False)
            mLog4.Log4.Debug("Did Redirect to " & strLockedoutSessSetupPg & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        ElseIf intNumAttemptsRemaing <= AppConfig.LkoutSetupShowRemainThreshold Then
            Dim strShowAttemptsRemain As String = GetLocalResourceObject("WPSetupLogin1001").ToString()
            FailureText.Text = String.Format(strShowAttemptsRemain, intNumAttemptsRemaing.ToString())
            FailureText.Visible = True
        End If


        rblDomains.Items.Clear()
        For Each domItem As Domain In AppConfig.DomListActive
            ' The item value is the domain ID that LoginButton_Click reads back with CInt.
            rblDomains.Items.Add(New ListItem(domItem.DomainName, domItem.ID))
        Next

        Dim intDomainId As Integer
        ' DefaultDomainID is 1-based. For example, 3 selects index 2, and 0 or a value past the
        ' list falls back to the first domain.
        intDomainId = AppConfig.DefaultDomainID - 1
        If intDomainId < 0 OrElse intDomainId >= rblDomains.Items.Count Then
            mLog4.Log4.Error("Default domain ID of " & intDomainId.ToString() & " is out-of-range. Defaulting to 0")
            intDomainId = 0
        End If
        rblDomains.SelectedIndex = intDomainId

        mLog4.Log4.Debug("SetupLogin1 Page_Load exiting")

    End Sub


    Protected Async Sub LoginButton_Click(sender As Object, e As EventArgs)

        Dim strMethodName As String = TraceHelper.GetMemberName("LoginButton_Click")
        mLog4.Log4.Debug("At SetupLogin1." & NameOf(LoginButton_Click))

        'First, check for a valid user & their information
        Me.FailureText.Text = String.Empty
        ' The validators run on the server too: a name they refuse goes no further, and they show why.
        If Not Page.IsValid Then Exit Sub

        ' Assumes a domain is selected. Page_Load always preselects one.
        Dim intDomainId As Integer = CInt(rblDomains.SelectedItem.Value)

        Dim strUserName As String
        strUserName = tbUserName.Text

        Dim myDomain As Domain = New Domain()
        Dim strDomainName As String = String.Empty
        Dim strErrMsg As String

        ' An error here is only logged. The check continues with whatever DomainName myDomain
        ' holds.
        strErrMsg = GetDomainFromID(intDomainId, strMethodName, myDomain)
        If Not String.IsNullOrWhiteSpace(strErrMsg) Then
            mLog4.Log4.Error(strErrMsg)
        End If

        strDomainName = myDomain.DomainName

        ' Stored before the user is validated, so these hold the last attempted name and domain
        ' even after a failure.
        Session("UserName") = strUserName
        Session("DomId") = intDomainId

        Dim strValidatedUserName As String = String.Empty
        Dim strADEmail As String = Nothing
        Dim strEmailAddl As String = Nothing
        Dim myADUserRecord As UserRec = Nothing

        Dim blnUserIDExists As Boolean
        blnUserIDExists = CheckUserExists(intDomainId, strUserName, strValidatedUserName, strADEmail)

        Dim strIPAddr As String
        strIPAddr = GetIPAddr(Request)

        'See if the UserRecord already exists in the database- if it does then the user is already setup
        Dim blnFromCache As Boolean
        ' A non-null record means the user is already enrolled. That record decides below whether
        ' the license check runs and whether an alert is sent.
        myADUserRecord = UserRecGetByName(strDomainName, strUserName, Session.SessionID, blnFromCache)

        If blnUserIDExists Then
            Session("ValidatedUserName") = strValidatedUserName

            'Check to see if it's necessary to update the eMail address
            'moved updateADEmail to avoid DB-update issues from non-existent users
            If myADUserRecord IsNot Nothing Then
                ' Only users with an existing record get the e-mail update.
                strEmailAddl = updateADEmail(intDomainId, strUserName, strADEmail, myADUserRecord.EmailMain, Session.SessionID, strIPAddr)
            End If
        Else    'This session user was not found by a HTTP login
            'Increment the failed-login-attempt counter
            strErrMsg = GetLocalResourceObject("WPSetupLogin1002").ToString()
            ' This message is set first so the attempts-remaining text below is appended to it.
            Me.FailureText.Text = String.Format(strErrMsg, strUserName, strDomainName)
            Dim sb As New Text.StringBuilder(400)
            sb.Append("Nonexistent-user Setup-login attempted:{0}User: ""{1}""{0}Domain: ""{2}""{0}")
            sb.Append("Request: ""{3}""{0}")
            sb.Append("Browser: ""{4}""{0}")
            sb.Append("HTTP_CLIENT_IP: ""{5}""{0}")
            sb.Append("HTTP_X_FORWARDED_FOR: ""{6}""{0}")
            sb.Append("HTTP_X_FORWARDED: ""{7}""{0}")
            sb.Append("HTTP_X_CLUSTER_CLIENT_IP: ""{8}""{0}")
            sb.Append("HTTP_FORWARDED_FOR: ""{9}""{0}")
            sb.Append("HTTP_FORWARDED: ""{10}""{0}")
            sb.Append("HTTP_VIA: ""{11}""{0}")
            sb.Append("REMOTE_ADDR: ""{12}""{0}")
            sb.Append("REMOTE_PORT: ""{13}""{0}")
            sb.Append("REMOTE_HOST: ""{14}""{0}")

            mLog4.Log4.Error(String.Format(sb.ToString, vbCrLf, strUserName, strDomainName,
                                                    Request.ServerVariables("request_method"),
                                                    Request.ServerVariables("http_user_agent"),
                                                    Request.ServerVariables("http_client_ip"),
                                                    Request.ServerVariables("HTTP_X_FORWARDED_FOR"),
                                                    Request.ServerVariables("HTTP_X_FORWARDED"),
                                                    Request.ServerVariables("HTTP_X_CLUSTER_CLIENT_IP"),
                                                    Request.ServerVariables("HTTP_FORWARDED_FOR"),
                                                    Request.ServerVariables("HTTP_FORWARDED"),
                                                    Request.ServerVariables("HTTP_VIA"),
                                                    Request.ServerVariables("REMOTE_ADDR"),
                                                    Request.ServerVariables("REMOTE_PORT"),
                                                    Request.ServerVariables("REMOTE_HOST")
                                                ))
            ' The checks below read _lastSessFailedSetupCountVal, not SessFailedSetupCount, so
            ' they depend on it reflecting this increment.
            SessFailedSetupCount += 1

            'Test if the lockout sess time should be set or reduce the number of attempts remaining
            Dim intLkoutSetupFail As Integer = AppConfig.LkoutSetupUnFail
            Dim intNumAttemptsRemaing As Integer = intLkoutSetupFail - _lastSessFailedSetupCountVal
            ' For example, LkoutSetupUnFail = 5 locks on the 5th failure for
            ' LkoutSetupSessDuration minutes, using the time Page_Load later compares.
            If _lastSessFailedSetupCountVal >= intLkoutSetupFail Then
                Dim datCurrTime As Date = Date.Now
                Dim datLockoutTime As DateTime = datCurrTime.AddMinutes(AppConfig.LkoutSetupSessDuration)
                ' Stored as text, then parsed by CDate in Page_Load. The key is written before
                ' SessionClear, so it must survive that clear to have effect.
                Session("LSSTim") = CStr(datLockoutTime)
                mLog4.Log4.Info("In SetupLogin1\LoginButton_Click set new Lockout Session Setup Time until" & datLockoutTime.ToString())
                Gbl.SessionClear(Session)
                Dim strLockedoutSessSetupPg As String = MakeURLSecure("LockedOutSessSetup.aspx", Request.Url)
                Response.Redirect(strLockedoutSessSetupPg, False)
                mLog4.Log4.Debug("Did Redirect to " & strLockedoutSessSetupPg & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            ElseIf intNumAttemptsRemaing <= AppConfig.LkoutSetupShowRemainThreshold Then
                'Warn the user how many login retries are left
                strErrMsg = GetLocalResourceObject("WPSetupLogin1003").ToString()
                With FailureText
                    .Text &= String.Format(strErrMsg, intNumAttemptsRemaing.ToString())
                End With
            End If

            ' The click is a partial postback, so focus is restored through the UpdatePanel rather
            ' than the page.
            upnlSetFocusAndPosition(UpdatePanel1, tbUserName.ClientID, btnLogin.ClientID)
            mLog4.Log4.Debug("SetupLogin1 LoginButton_Click retuning")
            Exit Sub
        End If

        'Next, check the number of enabled Users wrt our license count
        If IsNothing(myADUserRecord) Then
            'Original code did not always decrement the count when disabling users which in some rare cases, led to valid users thinking they were going over the count limit
            'Attempted fix (2017-06-21) made it possible for non-enabled users to think they were going over license user limits
            'The following code will either be correct in all cases, but possibly slower
            Using DB1CEntities As New Database1Entities(DB1EConnectionString)
                ' Only users without an existing record are counted against the license, and the
                ' enabled-user count is refreshed from the database first.
                GetDBEnabledUsers(DB1CEntities)
            End Using

            ' A LicUsers value of 0 or less turns off all license checks and e-mails.
            If AppConfig.LicUsers > 0 Then
                ' For example, LicUsers 100 with LicDBCnt 97 leaves 3, and 101 leaves -1, which
                ' blocks. Exactly 0 remaining still lets the user continue.
                Dim intNumLicRemaining As Integer = AppConfig.LicUsers - AppConfig.LicDBCnt
                If intNumLicRemaining < 0 Then
                    Dim strSubject As String = "Jalremex SSPR Licensed-Users Exceeded"
                    Dim strEmailBody As String = "A new users ({1}\{2}) was unable to enroll in SSPR because the license-limit on enabled users has been exceeded{0}{0}(Sent from {3}{4} webpage)"
                    ' In the body, {0} is the line break used twice before the source note.
                    Email.SendMail(AppConfig.L4SmtpTo, strSubject, String.Format(strEmailBody, vbCrLf, strDomainName, strValidatedUserName, Gbl.SSPR_EventSource, Request.Url.AbsolutePath),
                                   AppConfig.L4SmtpCC, AppConfig.L4SmtpBcc,
                                   AppConfig.EmailSmtpFrom, AppConfig.EmailSmtpHost, AppConfig.EmailSmtpPort, AppConfig.EmailSmtpUserName, AppConfig.EmailSmtpPassword)
                    mLog4.Log4.Fatal("In SetupLogin1\LoginButton_Click licensed users exceeded - unable to add new user")
                    Gbl.SessionClear(Session)
                    Dim strLicenseExceededPg = MakeURLSecure("LicenseExceeded.aspx", Request.Url)
                    Response.Redirect(strLicenseExceededPg, False)
                    mLog4.Log4.Debug("Did Redirect to " & strLicenseExceededPg & " so now CompleteRequest")
                    HttpContext.Current.ApplicationInstance.CompleteRequest()
                    Exit Sub
                ElseIf intNumLicRemaining <= AppConfig.LicUserWarnThreshold Then
                    'Send To-Admin email warning that we are within lic of the licensed-users count
                    Dim strSubject As String = "Jalremex SSPR Licensed-Users Warning"
                    Dim strEmailBody As String = "Warning - you are now within {1} of your {2} enabled-users license limit{0}{0}(Sent from {3}{4} webpage)"
                    ' The warning is sent on every new-user attempt while the remaining count
                    ' stays at or under the threshold.
                    Email.SendMail(AppConfig.L4SmtpTo, strSubject, String.Format(strEmailBody, vbCrLf, intNumLicRemaining.ToString(), AppConfig.LicUsers, Gbl.SSPR_EventSource, Request.Url.AbsolutePath),
                                   AppConfig.L4SmtpCC, AppConfig.L4SmtpBcc,
                                   AppConfig.EmailSmtpFrom, AppConfig.EmailSmtpHost, AppConfig.EmailSmtpPort, AppConfig.EmailSmtpUserName, AppConfig.EmailSmtpPassword)
                    'It looks like we have the room to continue with another new user
                End If
            End If
        End If

        'Provide an opportunity for audit in case the user's session-state causes the user to close the
        'browser window before an actual "Session-Expired" state can be reached.
        Const intStateNewUser As Integer = 100
        If myADUserRecord IsNot Nothing Then
            ' Records with a UserID of 0 or less get neither the audit entry nor the alert.
            If myADUserRecord.UserID > 0 Then  'zero testing was not sufficient
                RecordUserActivity(myADUserRecord.UserID, intStateNewUser, -1, strIPAddr)
                'Added user alert
                If Not AppConfig.SuppressLogin1Alert Then
                    Dim strToList As String = Email.EmailStringsConcat(myADUserRecord.EmailMain, myADUserRecord.EmailAddl)
                    Dim strCC As String = AppConfig.EmailUserAlertCc
                    Dim strBCC As String = AppConfig.EmailUserAlertBcc
                    Dim strAccessedBy As String = AccessedBy(Request)
                    Dim strBody As String = String.Format(Resources._Global.Gbl033f,
                                                          vbCrLf,
                                                            myADUserRecord.Name, myADUserRecord.Domain,
                                                            strAccessedBy
                                                         )
                    ' Queuing is not cancelled when the request ends: Mono has neither request token (Gbl.ReqTimedOutToken).
                    Await Email.QueueUserAlertEmail(strToList, strCC, strBCC, Resources._Global.Gbl032s, myADUserRecord.Domain, myADUserRecord.Name, strBody,
                                                "SetupLogin1-ButtonClick_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
                End If
            End If
        End If

        ' Reached only after the user exists and the license checks pass.
        Session("SessionState") = Gbl.SessionStates.SetupLogin2
        mLog4.Log4.Debug("LoginButton_Click update SessionState and redirect to Login2")

        Dim strNewPgUrl = MakeURLSecure("SetupLogin2.aspx", Request.Url)
        Response.Redirect(strNewPgUrl, False)
        mLog4.Log4.Debug("Did Redirect to " & strNewPgUrl & " so now CompleteRequest")

        HttpContext.Current.ApplicationInstance.CompleteRequest()

    End Sub

End Class
