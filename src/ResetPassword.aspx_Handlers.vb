Imports System.Collections.Generic
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ResetPassword
  Inherits System.Web.UI.Page

  ''' <summary>
  '''  Handle the Page Load event
  ''' </summary>
  ''' <param name="sender">Reference to the object raising this event</param>
  ''' <param name="e">Event arguments</param>
  Protected Async Sub Page_Load(sender As Object, e As EventArgs)
    Dim lst As String
    Dim postBackReq As Boolean

    Dim lockoutEndTime As DateTime
    Dim stkt As DateTime
    Dim sessState As Integer

    ' A GET that still reports IsPostBack is treated as a first load, so headers, MOTD and the
    ' domain list are rebuilt for it.
    postBackReq = Me.IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
    mLog4.Log4.Info("In Page_Load for Default.aspx with isPostBack=" & postBackReq.ToString() & " SSL=" & Request.IsSecureConnection.ToString())

    SetupLocalResources()
    Dim lblResource1 As Label = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", upPageUpdateProgress), Label)
    If lblResource1 IsNot Nothing Then
      lblResource1.Text = GetLocalResourceObject("LabelResource1.Text").ToString()
      mLog4.Log4.Debug("Set LabelResource1.Text to=" & lblResource1.Text)
    Else
      mLog4.Log4.Debug("Didn't find panel so no LabelResource1.Text")
    End If

    Integer.TryParse(CType(Session("SessionState"), String), sessState)
    ' Every load begins in the Reset state. Only the lockout branch below replaces it.
    Session("SessionState") = Gbl.SessionStates.Reset

    '-----------------------------------------------------------------------------------------------------------------------------------------
    'Expire current session attempts if the license has expired
    '-----------------------------------------------------------------------------------------------------------------------------------------
    If Date.Now > AppConfig.LicTerm Then
      Gbl.SessionClear(Session)
      Dim rllu As Uri = Request.Url
      Response.Redirect("LicenseExpired.aspx", False)
      mLog4.Log4.Debug("Did Redirect to LicenseExpired.aspx so now CompleteRequest")
      ' Redirect with False does not stop the thread. CompleteRequest skips the rest of the
      ' pipeline, and the Return stops this method from running on.
      HttpContext.Current.ApplicationInstance.CompleteRequest()
      Return
    End If

    '-----------------------------------------------------------------------------------------------------------------------------------------
    'Once terminated for failed attempts, there is an expiration time during which no password resets can be attempted
    '-----------------------------------------------------------------------------------------------------------------------------------------
    lst = CType(Session("LSRTim"), String)
    If Not String.IsNullOrWhiteSpace(lst) Then
      'A Lockout Session Reset time has been set
      Try
        ' LSRTim is stored as a culture-formatted string by the click handler. A value that will
        ' not convert back sends the user to the error page instead of being ignored.
        lockoutEndTime = CType(lst, DateTime)
      Catch ex As Exception
        mLog4.Log4.Error("LSRTim conversion error for " & lst, ex)
        Dim nxpg = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
        Response.Redirect(nxpg, False)
        mLog4.Log4.Debug("Did Redirect to " & nxpg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      End Try
      '********************************************************************************************************
      'Check if we're past the end of the Session Reset Lockout time
      '********************************************************************************************************
      stkt = Date.Now
      ' The lockout ends at or after the stored instant. Once it has passed, the key is removed so
      ' later loads skip this check.
      If stkt.Ticks >= lockoutEndTime.Ticks Then
        'It is OK to start a new attempt in this session
        mLog4.Log4.Info("Session Reset lockout has ended")
        Session.Remove("LSRTim")
      Else
        'Still within a lockout period
        mLog4.Log4.Info("Session Reset Lockout time is in effect until " & lockoutEndTime.ToString())
        Session("SessionState") = Gbl.SessionStates.LockoutSessReset
        Gbl.SessionClear(Session)
        Dim nxpg = Gbl.MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
        Response.Redirect(nxpg, False)
        mLog4.Log4.Debug("Did Redirect to " & nxpg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      End If
    End If

    '*********************************************************
    'Set Validation Expression for username
    '*********************************************************
    With Me.revUserRegex
      .ValidationExpression = AppConfig.UsernameValidationRegex
    End With

    '-----------------------------------------------------------------------------------------------------------------------------------------
    'Load Motd for SSL or Non-SSL
    '-----------------------------------------------------------------------------------------------------------------------------------------
    If Not postBackReq Then
      Await Gbl.GetStdHdrFtrImgs(CType(Master.Master, MasterPage), Server, Request)

      Dim initMotd As String = "Message_Reset-Password_secured.html"
      Dim ext As String = AppConfig.MotdReset
      If Request.IsSecureConnection() Then
        If Not String.IsNullOrWhiteSpace(ext) Then
          ' Only the extension comes from configuration. For example, a value of "x.htm" gives
          ' "Message_Reset-Password_secured.htm".
          initMotd = System.IO.Path.ChangeExtension(initMotd, System.IO.Path.GetExtension(ext))
        End If
        mLog4.Log4.Debug("SSL so awaiting usual Motd")
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & initMotd), pnlMotd, AppConfig.MotdResetMd5, AppConfig.MotdResetHeight, AppConfig.MotdResetScroll,
                             ifrmMotd, initMotd, Request)
      Else
        mLog4.Log4.Debug("Not SSL so setting alternate Motd etc")
        pnlSSLyes.Visible = False
        pnlSSLno.Visible = True

        initMotd = "Message_Https-Required_secured.html"
        ext = AppConfig.MotdHttps
        If Not String.IsNullOrWhiteSpace(ext) Then
          initMotd = System.IO.Path.ChangeExtension(initMotd, System.IO.Path.GetExtension(ext))
        End If
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & initMotd), sslpnlMotd, AppConfig.MotdHttpsMd5, AppConfig.MotdHttpsHeight, AppConfig.MotdHttpsScroll,
                             ifrmMotdssl, initMotd, Request)
      End If
    End If

    ' Over plain HTTP only the HTTPS-required panel is shown. The failure counter, focus and
    ' domain list are never set up.
    If Request.IsSecureConnection() Then
      Gbl.SetFocusAndPosition(Me, Request.Path, Me.tbUserName.ClientID, Me.ResetButton.ClientID)

      '-----------------------------------------------------------------------------------------------------------------------------------------
      'Comes back with 0 if they are at the point of locking them out. Give alert if they are getting close.
      '-----------------------------------------------------------------------------------------------------------------------------------------
      '=============================================
      Dim remaining As Integer = AppConfig.LkoutResetSQFail - Me.SessFailedLoginCount
      '=============================================
      Dim rslts As String

      ' For example, with LkoutResetSQFail = 5 and 3 failures, 2 attempts remain. At 0 or below,
      ' the session is sent to the lockout page.
      If remaining <= 0 Then
        Gbl.SessionClear(Session)
        Dim nxpg = Gbl.MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
        Response.Redirect(nxpg, False)
        mLog4.Log4.Debug("Did Redirect to " & nxpg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      ElseIf remaining <= AppConfig.LkoutResetShowRemainThreshold Then
        rslts = GetLocalResourceObject("WPDefault001f").ToString()
        Me.litFailureText.Text = String.Format(rslts, remaining.ToString())
      End If

      If Not postBackReq Then
        '-----------------------------------------------------------------------------------------------------
        'Set up domains only when necessary
        '-----------------------------------------------------------------------------------------------------
        With Me.rblDomains
          .Items.Clear()

          '****************************************************************
          ' Populate the Domains radio button list
          '****************************************************************
          For Each itm As Domain In AppConfig.DomListActive
            ' The domain ID is kept as the item value, and the click handler reads it back with
            ' CInt.
            .Items.Add(New ListItem(itm.DomainName, CStr(itm.ID)))
          Next

          '****************************************************************
          ' Select the default domain
          '****************************************************************
          Dim sdid As Integer = AppConfig.DefaultDomainID - 1
          ' An out-of-range setting, including an empty domain list, falls back to index 0.
          If sdid < 0 OrElse sdid >= .Items.Count Then
            mLog4.Log4.Fatal("Default domain ID of " & sdid.ToString() & " is out-of-range. Defaulting to 0")
            sdid = 0
          End If
          .SelectedIndex = sdid
        End With
      Else
        ' On a real postback the radio list keeps its posted state, and the exit log line is
        ' skipped.
        Return
      End If
    End If

    mLog4.Log4.Debug("Reset Page_Load exiting")
  End Sub

  ''' <summary>
  ''' Handle the Button Click event to Reset a Password
  ''' </summary>
  ''' <param name="sender">Object reference of control raising the event</param>
  ''' <param name="e">Data kicked-on by control raising the event</param>
  Protected Async Sub ResetButton_Click(sender As Object, e As EventArgs)
    mLog4.Log4.Debug("At ResetButton_Click")

    ' ---------------------------------------------------------
    ' Get the useful information from the screen fields and save
    ' ---------------------------------------------------------
    Dim thisFuncName As String = TraceHelper.GetMemberName("ResetButton_Click")
    ' The validators run on the server too: a name they refuse goes no further, and they show why.
    If Not Page.IsValid Then Return
    ' This relies on an item being selected. Page_Load always selects one when the list is built.
    Dim domainID As Integer = CInt(rblDomains.SelectedItem.Value)
    Dim userName As String = Me.tbUserName.Text
    Dim usrIPadr As String = Gbl.GetIPAddr(Request)

    Dim dfirst As New Domain
    Dim errMsg As String = Gbl.GetDomainFromID(domainID, thisFuncName, dfirst)

    If Not String.IsNullOrWhiteSpace(errMsg) Then
      mLog4.Log4.Error(errMsg)
      'Post error page
      Dim nxpg = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
      Response.Redirect(nxpg, False)
      mLog4.Log4.Debug("Did Redirect to " & nxpg & " so now CompleteRequest")
      HttpContext.Current.ApplicationInstance.CompleteRequest()
      Return
    End If

    Dim domain As String = dfirst.DomainName

    ' The username and domain are saved before the lookup, so they are present even on the
    ' not-enrolled path.
    Session("UserName") = userName
    Session("DomId") = domainID

    '------------------------------------------------------------------------------------------------------------------------------------------
    'Look up the user. While the user is still locked out but already logged, the cached user record is dropped
    'and the user is looked up again.
    '------------------------------------------------------------------------------------------------------------------------------------------
    Dim usr As UserRec
    Dim usrAlreadyLogged As Boolean

    Dim err As New StringBuilder(400)

    Dim postPg As String

    Dim uQIx As List(Of Integer)
    Dim qIdx As Integer


    ' The loop ends only when the user's reset lockout has passed. Every other path redirects and
    ' returns. While the user is still locked out but already logged, the cached record is dropped
    ' and the lookup repeats.
    Do
      usr = Gbl.UserRecGetByName(domain, userName, Session.SessionID, usrAlreadyLogged)
      If usr Is Nothing Then
        'No username means no user
        err.Append("Nonexistent Password-Reset User ""{1}"" Attempted Access:{0}Domain: ""{2}""{0}")
        mLog4.Log4.Error(String.Format(err.ToString(), vbCrLf, userName, domain))

        'Lock out for this session after enough bad tries
        Me.SessFailedLoginCount += 1
        ' Once enough unknown usernames have been tried, the session gets its own lockout time,
        ' which Page_Load checks on later requests.
        If Me._lastSessFailedLoginCountVal >= AppConfig.LkoutResetUnFail Then
          Dim lockOutTime As DateTime = Date.Now.AddMinutes(AppConfig.LkoutResetSessDuration)
          ' The DateTime is stored as a string in the current culture. Page_Load converts it back
          ' the same way.
          Session("LSRTim") = CType(lockOutTime, String)
          mLog4.Log4.Info("In Default\ResetButton_Click set new Lockout Session Reset Time until" & lockOutTime.ToString())
          Gbl.SessionClear(Session)
          'Post redirect to LockedOutSessReset.aspx
          postPg = Gbl.MakeURLSecure("LockedOutSessReset.aspx", Request.Url)
        Else
          'Just say they are not enrolled
          postPg = Gbl.MakeURLSecure("NotEnrolled.aspx", Request.Url)
        End If
        Response.Redirect(postPg, False)
        mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      End If

      '------------------------------------------------------------------------------------------------------------------------------------------
      'Fresh-check the user in the domain and keep the main email address current
      '------------------------------------------------------------------------------------------------------------------------------------------
      Dim usrEmailMainAD As String = String.Empty
      Dim usrDistinguishedName As String = String.Empty
      Dim usrExists As Boolean = Gbl.CheckUserExists(domainID, userName, usrDistinguishedName, usrEmailMainAD)
      ' An account the directory no longer has is not enrolled: its stored address stays as it is.
      If Not usrExists Then
        postPg = Gbl.MakeURLSecure("NotEnrolled.aspx", Request.Url)
        Response.Redirect(postPg, False)
        mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      End If

      ' The cached main address is synchronised from the directory whenever the two differ.
      If usr.EmailMain <> usrEmailMainAD Then
        Gbl.ADEmailUpdate(usr.UserID, usr.EmailMain, usrEmailMainAD, Session.SessionID, usrIPadr)
      End If

      '------------------------------------------------------------------------------------------------------------------------------------------
      'Store the user number
      '------------------------------------------------------------------------------------------------------------------------------------------
      Session("UID") = usr.UserID

      '------------------------------------------------------------------------------------------------------------------------------------------
      'Check if we're past the end of the User Reset Lockout time
      '------------------------------------------------------------------------------------------------------------------------------------------
      Dim cDT As DateTime = Date.Now
      ' A lockout time already in the past ends the loop at once.
      If cDT.Ticks >= usr.LockoutTimeReset.Ticks Then
        'It is OK to start a new session for this user
        Exit Do
      End If
      ' The alert email and session lockout are only issued when this lookup did not already find
      ' the user logged.
      If Not usrAlreadyLogged Then
        'User still has a lockout time
        Session("LSRTim") = CType(usr.LockoutTimeReset, String)
        mLog4.Log4.Info("Set session User Reset Lockout time until " & usr.LockoutTimeReset.ToString())
        'Give them the lockout email when necessary
        If Not AppConfig.SuppressLckOutAlert Then
          Await Email.QueueUserAlertEmail(Email.EmailStringsConcat(usr.EmailMain, usr.EmailAddl), AppConfig.EmailUserAlertCc,
                                          AppConfig.EmailUserAlertBcc, Resources._Global.Gbl026s,
                                          usr.Domain, usr.Name, String.Format(Resources._Global.Gbl024f, vbCrLf, usrIPadr),
                                          "ResetButton-Click_Lockout_Email", Gbl.ReqTimedOutToken(Request), Threading.CancellationToken.None)
        End If
        Gbl.SessionClear(Session)
        'Post redirect to LockedOutUserReset.aspx
        postPg = Gbl.MakeURLSecure("LockedOutUserReset.aspx", Request.Url)
        Response.Redirect(postPg, False)
        mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
        Return
      End If
      ' The cached record may hold a stale lockout, so it is discarded before the next lookup.
      Gbl.TrashURfromCache(usr.UserID)
    Loop

    If usr.Disabled Then
      'User is disabled so redirect to UserDisabled.aspx
      postPg = Gbl.MakeURLSecure("UserDisabled.aspx", Request.Url)
      Response.Redirect(postPg, False)
      mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
      HttpContext.Current.ApplicationInstance.CompleteRequest()
      Return
    End If

    ' Users with fewer enrolled questions than MinQuestions cannot reset, even if they are
    ' enabled.
    If usr.UQs.Count < AppConfig.MinQuestions Then
      'Too few questions
      'Post redirect to TooFewQs.aspx
      postPg = Gbl.MakeURLSecure("TooFewQs.aspx", Request.Url)
      Response.Redirect(postPg, False)
      mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
      HttpContext.Current.ApplicationInstance.CompleteRequest()
      Return
    End If

    'Ask the user's questions in a random order
    uQIx = New List(Of Integer)
    ' Question numbers are 1-based. For example, 3 questions give the list 1, 2, 3.
    For qIdx = 1 To usr.UQs.Count
      uQIx.Add(qIdx)
    Next

    ' Drawing and removing one random index at a time yields each question exactly once. err is
    ' still empty here because its only other use ends in a return. For example, 3 questions may
    ' produce separator+"2"+separator+"3"+separator+"1", with a separator before every index.
    While uQIx.Count > 0
      Dim randomIX As Integer = Gbl.rand.Next(uQIx.Count)
      err.Append(Gbl.ValSepChr(0))
      err.Append(uQIx(randomIX).ToString())
      uQIx.RemoveAt(randomIX)
    End While

    Session("UQIndexes") = err.ToString()
    ' QIndex and QAns start at zero so SecurityQuestion.aspx begins with the first shuffled
    ' question and no correct answers.
    Session("QIndex") = 0
    Session("QAns") = 0
    'Post redirect to SecurityQuestion.aspx
    mLog4.Log4.Debug("ResetButton_Click redirecting")
    postPg = Gbl.MakeURLSecure("SecurityQuestion.aspx", Request.Url)
    Response.Redirect(postPg, False)
    mLog4.Log4.Debug("Did Redirect to " & postPg & " so now CompleteRequest")
    HttpContext.Current.ApplicationInstance.CompleteRequest()
  End Sub

End Class
