' Lets a signed-in user register security questions, with answers and optional hints, and change
' an additional e-mail address. Page_Load accepts the request only when the session state is
' SetupLogin or Setup, and otherwise redirects. It takes the UID from the CustomPrincipal, loads
' the user record, and adapts the panels to the configuration. On a first load it also shows the
' message of the day, sends an activity alert e-mail, and fills the canned-question and
' registered-question lists. The button handlers rely on the UID field that Page_Load sets. Each
' handler calls Gbl to change the record, and the question handlers then relist the questions
' through GetQuestions.
Imports System.IO, System.Net, System.Net.Mail, System.Security.Cryptography, System.Text, System.Web, System.Web.Security,
    System.Web.UI, System.Web.UI.WebControls, System.DirectoryServices, System.DirectoryServices.AccountManagement

Partial Public Class SecuredPages_Setup
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by Page_Load on every request. It stays 0 when Page_Load redirects, and the handlers
    ''' test for that.
    ''' </summary>
    Private UID As Integer
    Private DName As String
    Private UName As String
    Private domUser As String
    ''' <summary>
    ''' Additional e-mail address read from the user record on each request, and the old value
    ''' passed to EmailAddlUpdate.
    ''' </summary>
    Private emAddl As String

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ub As CustomPrincipal
        ' A request counts as a postback only if it is also a POST, so a GET carrying postback
        ' data is handled as a first load.
        Dim ipost As Boolean = Me.IsPostBack AndAlso
            String.Equals(Me.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Dim motd As String
        Dim SessState As Integer
        Dim session_uid As Object
        Dim ue As Gbl.SSPR_Instr2_Flags
        Dim motdSetting As String
        Dim ctrlText As String
        Dim ctrlToolTip As String
        Dim DomText As String

        Gbl.NoBrowserCaching(Request, Response)

        ' TryParse leaves SessState at 0 when the value is missing or not numeric, which sends the
        ' request down the redirect path. The new state is stored before the check, so the session
        ' reads Setup whatever the outcome.
        Integer.TryParse(CStr(Session("SessionState")), SessState)
        Session("SessionState") = Gbl.SessionStates.Setup
        If SessState <> Gbl.SessionStates.SetupLogin AndAlso SessState <> Gbl.SessionStates.Setup Then
            mLog4.Log4.Error(Gbl.ImpropSeq(SessState, Request))
            Dim targetURL As String = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
            ' Redirect with False does not end the request at once. CompleteRequest skips the rest
            ' of the pipeline, and Exit Sub stops this method, but the control events of a
            ' postback still fire.
            Me.Response.Redirect(targetURL, False)
            mLog4.Log4.Debug("Did Redirect to " & targetURL & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Exit Sub
        End If

        session_uid = Session("UID")
        If session_uid IsNot Nothing Then
            session_uid = CInt(session_uid)
            mLog4.Log4.Debug(String.Format("In Setup Page_Load pulling UID {0} from SID {1}", session_uid.ToString, Session.SessionID))
            Me.UID = CInt(session_uid)
        Else
            mLog4.Log4.Debug(String.Format("In Setup Page_Load no UID in SID {0}", Session.SessionID))
        End If

        ' The implicit conversion requires Context.User to be a CustomPrincipal; any other
        ' principal raises an InvalidCastException here.
        ub = Me.Context.User
        Me.DName = ub.DomainName
        Me.UName = ub.Username
        Me.domUser = ub.Identity.Name

        ' The principal's UID must be non-zero. If it differs from the session's UID, the
        ' difference is only logged, and the principal's value wins.
        If ub.UID = 0 Then Throw New ArgumentException("cp.UID is zero")
        If Me.UID <> 0 AndAlso ub.UID <> Me.UID Then
            mLog4.Log4.Warn(String.Format("cp.UID {0} <> Me.UID {1}", ub.UID, Me.UID))
        End If
        Me.UID = ub.UID

        'get addl addrs
        Me.emAddl = String.Empty
        ' With no user record, emAddl stays empty and the disabled-account check below is skipped.
        Dim ur = Gbl.UserRecGetByID(Me.UID, Me.Session.SessionID)
        If ur IsNot Nothing Then Me.emAddl = ur.EmailAddl

        If ipost = False Then
            Me.SetupLocalResources()

            'MOTD
            motd = "Message_Setup_secured.html"
            motdSetting = AppConfig.MotdEnrol
            If Not String.IsNullOrWhiteSpace(motdSetting) Then
                motd = Path.ChangeExtension(motd, Path.GetExtension(motdSetting))
            End If
            Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd,
                AppConfig.MotdEnrolMd5, AppConfig.MotdEnrolHeight, AppConfig.MotdEnrolScroll, Me.ifrmMotd, motd, Request)

            Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)
            'If block not running of a Bad Login, send an email to indicate we
            'have had activity on this particular Account
            Gbl.SetFocusAndPosition(Me, Request.Path, Me.tbEmailAddl.ClientID, Me.btnUpdateEmail.ClientID)
            Dim AccessedBy As String = Gbl.AccessedBy(Request)
            Dim Mess As String = String.Format(Resources._Global.Gbl014f, Me.UName, Me.DName, AccessedBy)
            ' Sent on every first load, not on postbacks. It goes to the directory e-mail, the
            ' additional address and the configured SMTP recipient.
            Gbl.SendUserAlertEmail(ub.ADEmail, Me.emAddl, AppConfig.L4SmtpTo,
                                   Resources._Global.Gbl012s, Me.DName, Me.UName, Mess,
                                   "Setup-Load_Lockout_Email")
        End If

        'configure page for current config
        If AppConfig.AllowCustomQuestions = True OrElse
                AppConfig.MaxQuestions <= AppConfig.CQuestsActive.Count Then
            'throw MaxQuestions to the number of cquestions active in config if
            'custom questions are not allowed and the listed number exceeds the
            'total number of active canned questions
        Else
            ' Runs only when custom questions are off and MaxQuestions is above the number of
            ' active canned questions. For example, a MaxQuestions of 5 with 3 active canned
            ' questions becomes 3, so a user is never asked for more questions than can be chosen.
            mLog4.Log4.Error("Adjusted MaxQuestions down to the number of canned questions; please correct the application's configuration database")
            AppConfig.MaxQuestions = AppConfig.CQuestsActive.Count
        End If
        Me.lblNumQuests.Text = String.Format(Resources._Global.Gbl008f, AppConfig.MinQuestions)

        If AppConfig.AccountWarningDisplay <> AppConfig.WarningDisplay.None Then
            ' Any display mode other than None hides the first account-warning panel.
            ' MergedWithInstructions also moves its controls into the second panel.
            Me.pnlWarnAccnt1.Visible = False
            'instructions in main panel for warnings
            If AppConfig.AccountWarningDisplay = AppConfig.WarningDisplay.MergedWithInstructions Then
                Dim aControlList = Me.pnlWarnAccnt1.Controls
                Do While aControlList.Count > 0
                    ' Each moved control goes just before the last control already in
                    ' pnlWarnAccnt2. Adding a control to another collection removes it from
                    ' pnlWarnAccnt1, so Count falls and the loop ends. With A and B moving into
                    ' [X, Y], the result is [X, A, B, Y].
                    Dim destIndex As Integer = Me.pnlWarnAccnt2.Controls.Count - 1
                    Me.pnlWarnAccnt2.Controls.AddAt(destIndex, Me.pnlWarnAccnt1.Controls(0))
                Loop
            End If
        End If
        If AppConfig.SessionWarningDisplay <> AppConfig.WarningDisplay.None Then
            ' Same move as for the account warnings, applied to the session-warning panels.
            Me.pnlWarnings1.Visible = False
            'instructions in main panel for warnings
            If AppConfig.SessionWarningDisplay = AppConfig.WarningDisplay.MergedWithInstructions Then
                Dim aControlList = Me.pnlWarnings1.Controls
                Do While aControlList.Count > 0
                    Dim destIndex As Integer = Me.pnlWarnings2.Controls.Count - 1
                    Me.pnlWarnings2.Controls.AddAt(destIndex, Me.pnlWarnings1.Controls(0))
                Loop
            End If
        End If

        'ur is from above call; it is Nothing when no record was found
        If ur IsNot Nothing AndAlso ur.Disabled Then
            Me.lblError.Text = Me.GetLocalResourceObject("WPDisabled1").ToString
            Me.pnlError.Visible = True
        Else
            Me.pnlError.Visible = False
        End If

        Me.pnlAddQsMsg.Visible = True
        'no existing questions
        Me.pnlAddQs.Visible = True
        ' btnAddOwn_Click repeats this check, because hiding the panel does not stop a posted
        ' click.
        Me.pnlComposeOwnQ.Visible = AppConfig.AllowCustomQuestions

        Me.Session.Timeout = AppConfig.SessionTimeoutMins
        Dim AbsUri As String = Me.Request.Url.AbsoluteUri
        ' The page's path is matched in any letter case, as the server finds the page.
        Dim timeoutURL As String = Replace(AbsUri, "SecuredPages/Setup.aspx", "SetupLogout.aspx", Compare:=CompareMethod.Text)
        ' The browser reloads two seconds after the session should have expired, at this page's
        ' URL with Setup swapped for SetupLogout. With 20 minutes the header is
        ' "1202;URL=…/SetupLogout.aspx".
        Me.Response.AppendHeader("Refresh", Convert.ToString((AppConfig.SessionTimeoutMins * 60) + 2) + ";URL=" + timeoutURL)

        ' Which instruction text appears depends on whether the directory holds an e-mail address
        ' for the user.
        If String.IsNullOrWhiteSpace(ub.ADEmail) Then
            Me.pnlADEmail.Visible = False
            ctrlText = Me.GetLocalResourceObject("lblEmailInstructionsResource1.Text").ToString
            ctrlToolTip = Me.GetLocalResourceObject("lblEmailInstructionsResource1.ToolTip").ToString
        Else
            Me.pnlADEmail.Visible = True
            Me.lblEmailMain.Text = ub.ADEmail
            ctrlText = Me.GetLocalResourceObject("lblEmailInstructionsResource2.Text").ToString
            ctrlToolTip = Me.GetLocalResourceObject("lblEmailInstructionsResource2.ToolTip").ToString
        End If
        Me.lblEmailInstructions.Text = ctrlText
        Me.lblEmailInstructions.ToolTip = ctrlToolTip

        Me.lblEmailResult.Text = "&nbsp;"
        ' The session (and the Refresh above) end SessionTimeoutMins after this request.
        Session("SUExpTim") = Date.Now.AddMinutes(AppConfig.SessionTimeoutMins).ToLongTimeString
        ' The expiry time has just been stored as a long time string, and the label formats it
        ' with the number of minutes.
        Dim sExp As String = CStr(Session("SUExpTim"))
        If Not String.IsNullOrWhiteSpace(sExp) Then
            ctrlText = Me.GetLocalResourceObject("lblSessionExpiresResource1.Text").ToString
            ctrlToolTip = Me.GetLocalResourceObject("lblSessionExpiresResource1.ToolTip").ToString
            Me.lblSessionExpires.Text = String.Format(ctrlText, sExp, AppConfig.SessionTimeoutMins)
            Me.lblSessionExpires.ToolTip = ctrlToolTip
        End If
        ' Fields are reset only on a first load, so on postbacks the typed values survive through
        ' the controls' posted state.
        If ipost = False Then
            'first time in this level of Setup
            mLog4.Log4.Debug("Not a postback of Setup")
            Me.tbEmailAddl.Text = Me.emAddl
            Me.tbAnsCanned.Text = String.Empty
            Me.tbHintCanned.Text = String.Empty
            Me.tbQOwn.Text = String.Empty
            Me.tbAnsOwn.Text = String.Empty
            Me.tbHintOwn.Text = String.Empty

            DomText = Me.GetLocalResourceObject("lblDomSecurityResource1.Text").ToString
            Me.lblDomSecurity.Text = String.Format(DomText, Me.domUser)

            ue = 0
            ' ue is 0 without hints or the Hints flag with them, and it picks the matching
            ' instruction text from SSPR_Instr2s.
            If AppConfig.AllowHints Then ue = Gbl.SSPR_Instr2_Flags.Hints
            Me.lblInstr2.Text = Gbl.SSPR_Instr2s(ue)
            Me.ddlCQuests.Items.Clear()
            For Each cq As CannedQuestion In AppConfig.CQuestsActive
                ' Each item's value is the canned question's ID, which btnAddCanned_Click passes
                ' on as cqid.
                Me.ddlCQuests.Items.Add(New ListItem(cq.Question, cq.ID.ToString))
            Next
            mLog4.Log4.Debug("Setup Page_Load calling GetQuestions")
            Me.GetQuestions()
            mLog4.Log4.Debug("Setup Page_Load end")

        End If

    End Sub

    ''' <summary>
    ''' Puts the local-resource text on the first Label of the page's UpdateProgress template.
    ''' </summary>
    Private Sub SetupLocalResources()
        ' Searches the UpdateProgress control tree by type name and takes the first Label found.
        ' Nothing changes when there is no Label.
        Dim lbl As Label = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", Me.PageUpdateProgress), Label)
        If lbl IsNot Nothing Then
            lbl.Text = Me.GetLocalResourceObject("LabelResource1.Text").ToString
        End If
    End Sub

    ''' <summary>
    ''' Lists the user's questions (UserRec.UQs) in rblQuestions, each item's value the question's
    ''' QID.
    ''' </summary>
    Private Sub GetQuestions()
        Me.rblQuestions.Items.Clear()
        Dim ur = Gbl.UserRecGetByID(Me.UID, Me.Session.SessionID)
        ' With no user record the list is left empty.
        If ur Is Nothing Then Return
        For Each q As UQ In ur.UQs
            Me.rblQuestions.Items.Add(New ListItem(q.QText, q.QID.ToString))
        Next
    End Sub

    Private Sub btnAddCanned_Click(sender As Object, e As EventArgs) Handles btnAddCanned.Click
        Dim cq As ListItem = Me.ddlCQuests.SelectedItem
        ' Canned questions are stored under their ID with the text shown in the list, while own
        ' questions use ID 0.
        If cq IsNot Nothing Then Me.AddQuestion(CInt(cq.Value), cq.Text, Me.tbAnsCanned, Me.tbHintCanned)
    End Sub

    Private Sub btnAddOwn_Click(sender As Object, e As EventArgs) Handles btnAddOwn.Click
        ' The question must not be blank after trimming. It is trimmed before it is stored, and
        ' the box is cleared only after a successful insert.
        If Not AppConfig.AllowCustomQuestions Then Return
        If String.IsNullOrWhiteSpace(Me.tbQOwn.Text) Then
            Me.lblError.Text = Me.GetLocalResourceObject("WPEmptyQuestion").ToString
            Me.pnlError.Visible = True
        ElseIf Me.AddQuestion(0, Me.tbQOwn.Text.Trim, Me.tbAnsOwn, Me.tbHintOwn) Then
            Me.tbQOwn.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Stores a question (canned question ID, or 0 for an own one) through Gbl.QInsert. The answer is normalised
    ''' and hashed exactly as SecurityQuestion compares it (Trim, ToLower, CompressAllWhite, MD5); the hint is kept
    ''' only when AllowHints. An empty answer, or a user who already has MaxQuestions, is refused with its message.
    ''' </summary>
    Private Function AddQuestion(cqid As Integer, txtq As String, tbAns As TextBox, tbHint As TextBox) As Boolean
        Dim msg As String
        ' UID stays 0 when Page_Load has redirected (the click events still run after it).
        If Me.UID = 0 Then Return False
        Dim ur = Gbl.UserRecGetByID(Me.UID, Me.Session.SessionID)
        If String.IsNullOrWhiteSpace(tbAns.Text) Then
            msg = Me.GetLocalResourceObject("WPEmptyAnswer").ToString
        ElseIf ur.UQs.Count >= AppConfig.MaxQuestions Then
            msg = String.Format(Me.GetLocalResourceObject("WPMaxQuestions").ToString, AppConfig.MaxQuestions)
        Else
            Dim ansMd5 As Byte() = Crypto.CalculateMd5FromString(CompressWhitespace.CompressAllWhite(tbAns.Text.Trim().ToLower()))
            Dim hint As String = If(AppConfig.AllowHints, tbHint.Text.Trim, String.Empty)
            msg = Gbl.QInsert(Me.UID, Me.Session.SessionID, cqid, txtq, ansMd5, hint, Gbl.GetIPAddr(Request))
        End If
        ' Both boxes are cleared on every outcome, so the answer is never sent back to the
        ' browser, and a refused answer has to be typed again.
        tbAns.Text = String.Empty
        tbHint.Text = String.Empty
        ' QInsert returns an empty string on success, and any other text is shown as the error.
        If Not String.IsNullOrEmpty(msg) Then
            Me.lblError.Text = msg
            Me.pnlError.Visible = True
        End If
        Me.GetQuestions()
        ' True only when no message was set, which tells btnAddOwn_Click to clear its question
        ' box.
        Return String.IsNullOrEmpty(msg)
    End Function

    Private Sub btnDelQ_Click(sender As Object, e As EventArgs) Handles btnDelQ.Click
        If Me.UID = 0 OrElse Me.rblQuestions.SelectedItem Is Nothing Then Return
        ' The selected item's value is the question's QID, as set by GetQuestions.
        Gbl.QDelete(Me.UID, Me.Session.SessionID, CInt(Me.rblQuestions.SelectedValue), Request.Path, Gbl.GetIPAddr(Request))
        Me.GetQuestions()
    End Sub

    ''' <summary>
    ''' Changes the additional e-mail address (Gbl.EmailAddlUpdate); an address Gbl.validateEmail rejects is refused.
    ''' </summary>
    Private Sub btnUpdateEmail_Click(sender As Object, e As EventArgs) Handles btnUpdateEmail.Click
        ' The trimmed text is what gets validated and stored.
        Dim newEM As String = Me.tbEmailAddl.Text.Trim
        If Not Gbl.validateEmail(newEM) Then
            Me.lblEmailResult.Text = Me.GetLocalResourceObject("WPBadEmail").ToString
        ElseIf Gbl.EmailAddlUpdate(Me.UID, Me.emAddl, newEM, Me.Session.SessionID, Gbl.GetIPAddr(Request)) Then
            ' Updates the field only for the rest of this request, because Page_Load reloads it
            ' from the user record on the next one.
            Me.emAddl = newEM
            Me.lblEmailResult.Text = Me.GetLocalResourceObject("WPEmailUpdated").ToString
        Else
            Me.lblEmailResult.Text = Me.GetLocalResourceObject("WPEmailNotUpdated").ToString
        End If
    End Sub

End Class
