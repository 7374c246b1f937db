Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class SecurityQuestion
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets up the question on the screen depending on postback or initial presentation
    ''' </summary>
    ''' <returns>A boolean indicating whether a question was set up</returns>
    Private Async Function SetupQuestion(fromPostBack As Boolean) As Task(Of Boolean)
        Dim curQ = SetupContext()
        If IsNothing(curQ) Then
            Return False
        End If
        'On no error, transfer values from a question instance to a page (and populate page controls)
        lblQ.Text = curQ.QText
        trOHint.Visible = False
        If AppConfig.AllowHints Then
            Dim hint As String = curQ.QHint
            If Not String.IsNullOrWhiteSpace(hint) Then
                lblHint.Text = hint
                trOHint.Visible = True
            End If
        End If
        Dim ipAddr As String = Gbl.GetIPAddr(Request)
        Gbl.RecordUserActivity(UID, ActCode.ActSQShown, curQ.QID, ipAddr)
        If Not AppConfig.SuppressQAccAlert Then
            Dim accessedBy As String = Gbl.AccessedBy(Request)
            Dim emBody As String = String.Format(Resources._Global.Gbl010f, vbCrLf, curQ.QID, accessedBy)
            Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
            Dim emCc = AppConfig.EmailUserAlertCc
            Dim emBcc = AppConfig.EmailUserAlertBcc
            Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl009s, DName, UName, emBody, "SecurityQuestion_Shown_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
        End If
        Return True
    End Function

    Protected Async Sub ValSQAns_ServerValidate(source As Object, args As ServerValidateEventArgs)
        Dim uq = curUQ
        Dim ipAddr As String = Gbl.GetIPAddr(Request)
        Dim cv As CustomValidator = CType(source, CustomValidator)
        Dim ansNorm As String = CompressWhitespace.CompressAllWhite(args.Value.Trim().ToLower())
        Dim isMatch As Boolean = False
        If ansNorm.Length <> 0 Then
            Dim ansMd5 = Crypto.CalculateMd5FromString(ansNorm)
            If IsNothing(uq) Then
                Throw New ApplicationException("Me.curUQ is nothing")
            End If
            isMatch = True
            For i As Integer = 0 To ansMd5.Length - 1
                If ansMd5(i) <> uq.QAnsMd5(i) Then
                    isMatch = False
                    Exit For
                End If
            Next
        End If

        If Not isMatch Then
            args.IsValid = False
            cv.Text = GetLocalResourceObject("ValSQAnsResource1.Text").ToString()
            SessFailedLoginCount += 1
            'Log entry made for failed answer is not dependant on whether there have been too many fails.  It records each event'
            Gbl.RecordUserActivity(UID, ActCode.ActSQResetAttempt, uq.QID, ipAddr)
            If Not AppConfig.SuppressQFailAlert Then
                Dim accessedBy As String = Gbl.AccessedBy(Request)
                Dim emBody As String = String.Format(Resources._Global.Gbl029f, vbCrLf, uq.QID, accessedBy)
                Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
                Dim emCc = AppConfig.EmailUserAlertCc
                Dim emBcc = AppConfig.EmailUserAlertBcc
                Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl028s, DName, UName, emBody, "SecurityQuestion_Fail_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
            End If

            'In each of the locks below, if they are to be implemented, this is where the log entries would/could be made, the user alert email or supervisor email would be triggered (which is a separate email) and then flow out to the proper UI for this situation'
            Dim userFails As Integer = Gbl.UserSQActivitySince(UID, Request.Path)
            Dim userFailsLeft As Integer
            If userFails >= 0 Then
                userFailsLeft = AppConfig.LkoutResetUnFail - userFails
                If userFailsLeft <= 0 Then
                    Await LockUserOut(Now.AddMinutes(AppConfig.LkoutResetUserDuration), userFails)
                    Exit Sub
                End If
            Else
                mLog4.Log4.Info("Didn't get user activity list so no check done")
            End If

            Dim maxFails As Integer = AppConfig.LkoutResetSQFail
            Dim sessFailsLeft As Integer = maxFails - _lastSessFailedLoginCountVal
            If sessFailsLeft < 1 Then
                Dim lockoutUntil As Date = Now.AddMinutes(AppConfig.LkoutResetSessDuration)
                Session("LSRTim") = CStr(lockoutUntil)
                mLog4.Log4.Info("Set new Session Reset Lockout time until" & lockoutUntil.ToString())
                If Not AppConfig.SuppressLckOutAlert Then
                    Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
                    Dim emCc = AppConfig.EmailUserAlertCc
                    Dim emBcc = AppConfig.EmailUserAlertBcc
                    Dim emBody As String = String.Format(Resources._Global.Gbl024f, vbCrLf, ipAddr)
                    Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl026s, DName, UName, emBody, "SecurityQuestion_ValAns_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
                End If
                Gbl.SessionClear(Session)
                'Redirect to the user’s account locked out with session reset page
                Dim lockUrl As String = Gbl.MakeURLSecure("LockedoutSessReset.aspx", Request.Url)
                Response.Redirect(lockUrl, False)
                mLog4.Log4.Debug("Did Redirect to " & lockUrl & " so now CompleteRequest")
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If

            'Make the failures show how many are left prior to the hammer going due to showing (show these after the next question has been retrieved otherwise we will confuse the user with numbers he cannot see due to focus)
            Dim failsLeft As Integer = Gbl.MinPositiveInteger(sessFailsLeft, userFailsLeft)
            If failsLeft <= AppConfig.LkoutResetShowRemainThreshold Then
                Dim failFmt As String = GetLocalResourceObject("lblFailureTextSQResource1.Text").ToString()
                lblFailureTextSQ.Text = String.Format(failFmt, failsLeft.ToString())
            End If
            'Don't redirect just show next question and answer
            If Await SetupQuestion(True) Then
                Gbl.upnlSetFocusAndPosition(upnlAddQOwn, tbAnswer.ClientID, btnAnotherQ.ClientID)
            End If
        Else
            Gbl.RecordUserActivity(UID, ActCode.ActSQPass, uq.QID, ipAddr)
            If Not AppConfig.SuppressQPassAlert Then
                Dim accessedBy As String = Gbl.AccessedBy(Request)
                Dim emBody As String = String.Format(Resources._Global.Gbl031f, vbCrLf, uq.QID, accessedBy)
                Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
                Dim emCc = AppConfig.EmailUserAlertCc
                Dim emBcc = AppConfig.EmailUserAlertBcc
                Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl030s, DName, UName, emBody, "SecurityQuestion_Pass_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
            End If
        End If
    End Sub

    Private Async Function LockUserOut(lockoutUntil As Date, lockoutCnt As Integer) As Task
        mLog4.Log4.Warn(String.Format("Set new User Reset Lockout time until {0} because user lockout cnt: {1}", lockoutUntil.ToString(), lockoutCnt))
        If Not Gbl.SetUserRSLOTim(UID, lockoutUntil, Request.Path, Session.SessionID) Then
            mLog4.Log4.Fatal(String.Format("DB call failed when setting Reset LockoutTime for user: {0} ", UID))
        End If
        Session("LSRTim") = CStr(lockoutUntil)
        If Not AppConfig.SuppressLckOutAlert Then
            Dim emTo = Email.EmailStringsConcat({ADEmail, emAddl})
            Dim emCc = AppConfig.EmailUserAlertCc
            Dim emBcc = AppConfig.EmailUserAlertBcc
            Dim ipAddr As String = Gbl.GetIPAddr(Request)
            Dim emBody As String = String.Format(Resources._Global.Gbl024f, vbCrLf, ipAddr)
            Await Email.QueueUserAlertEmail(emTo, emCc, emBcc, Resources._Global.Gbl026s, DName, UName, emBody, "SQ-LockUserOut_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
        End If
        'SessionClear'
        Gbl.SessionClear(Session)
        Dim lockUrl As String = Gbl.MakeURLSecure("LockedOutUserReset.aspx", Request.Url)
        Response.Redirect(lockUrl, False)
        mLog4.Log4.Debug("Did Redirect to " & lockUrl & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Function

End Class
