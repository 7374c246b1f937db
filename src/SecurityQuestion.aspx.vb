Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Gbl

''' <summary>
''' This is the page that users are redirected to when they forget their passwords.
''' </summary>
Partial Public Class SecurityQuestion
    Inherits Page

    Public Sub New()
        AddHandler Load, AddressOf Page_Load
    End Sub

    ''' <summary>
    ''' Number of failed logins recorded in the session.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Private Property SessFailedLoginCount As Integer
        Get
            Dim ans As Integer
            Dim failLoginList = GetSessFailedTimes("RFLTims", Session)

            ans = failLoginList.Count

            Dim s = Times2String(failLoginList)
            Session("RFLTims") = s
            Log4.Debug($"Default.asp Get set RFLTims to: {ans.ToString}{vbCrLf}{s}")
            _lastSessFailedLoginCountVal = ans
            Return ans

        End Get
        Set(value As Integer)
            If value = 0 Then
                Log4.Debug($"Default.aspx removing RFLTims")
                Session.Remove("RFLTims")
                _lastSessFailedLoginCountVal = 0
                Return
            End If

            Dim failLoginList = GetSessFailedTimes("RFLTims", Session)

            Dim iOldValue = failLoginList.Count

            If value <> iOldValue + 1 Then
                Throw New ArgumentException(String.Format("Bad value for RFLTims old: {0} new: {1} - check code",
                                                           iOldValue, value))
            End If
            failLoginList.Add(Date.Now)

            Dim str = Times2String(failLoginList)
            Session("RFLTims") = str

            _lastSessFailedLoginCountVal = failLoginList.Count
            Log4.Debug($"Default.aspx Set updated RFLTims to: {failLoginList.Count.ToString}{vbCrLf}{str}")
        End Set
    End Property

    ''' <summary>
    ''' The last value read or set for SessFailedLoginCount.
    ''' </summary>
    Private _lastSessFailedLoginCountVal As Integer

    Private _UID As Integer = 0

    ''' <summary>
    ''' Property for the UID of the user whose credentials
    ''' we are updating.
    ''' </summary>
    ''' <value>Integer specifying the UID of the target UR</value>
    Private Property UID() As Integer
        Get
            Log4.Debug("SQs getting UID Property " & _UID.ToString)
            Return _UID
        End Get
        Set(ByVal value As Integer)
            Log4.Debug(String.Format("SQs setting UID Property to {0} was {1}", value.ToString, _UID))
            _UID = value
        End Set
    End Property

    ''' <summary>
    ''' The UserRec for the user whose password we are attempting to change.
    ''' It is loaded with the current UID if it is not set.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Private ReadOnly Property UR As DB.UserRec
        Get
            Dim f As Boolean
            If _UR Is Nothing Then
                _UR = UserRecGetByID(UID, Session.SessionID, f)
            End If
            Return _UR
        End Get
    End Property

    Private _UR As DB.UserRec = Nothing

    Private ADEmail As String = String.Empty

    Private emAddl As String = String.Empty

    Private ADQnA As String
    Private ADHash As String

    Private _UQs As List(Of UQ) = Nothing

    Private ReadOnly Property UQs() As List(Of UQ)
        Get
            If _UQs Is Nothing AndAlso UR IsNot Nothing Then
                _UQs = _UR.UQs
            End If

            If _UQs IsNot Nothing Then
                Log4.Debug($"UQs Property Get - Count {_UQs.Count.ToString}")
            Else
                Log4.Debug($"UQs Property Get returning Nothing")
            End If

            Return _UQs
        End Get
    End Property

    ''' <summary>
    ''' Set by SetupContext to the user's current question.
    ''' </summary>
    Private curUQ As UQ = Nothing

    Private sState%

    Private UName$

    Private DName$

    Private domUser$

    ''' <summary>
    ''' Index into curQidxStrs of the current question.
    ''' </summary>
    Private curQidx%

    ''' <summary>
    ''' The count of questions answered so far in the current session.
    ''' </summary>
    Private curQAns%

    ''' <summary>
    ''' Array of (1-based) indices into UQs for the questions of
    ''' the current session, in the order they are asked.
    ''' </summary>
    Private curQidxStrs$()

    ''' <summary>
    ''' Set up the controls on the page for the current question, based on the
    ''' session state and the security questions of the user.
    ''' </summary>
    ''' <returns>The current question, or Nothing if the user was redirected</returns>
    ''' <remarks></remarks>
    Private Function SetupContext() As UQ
        Dim UQ As UQ

        curUQ = Nothing

        Integer.TryParse(Session("SessionState"), sState)
        Log4.Debug($"In SQ SetupContext SessionState is {sState}")

        If sState <> Gbl.SessionStates.Reset AndAlso sState <> Gbl.SessionStates.SecurityQuestion Then
            Log4.Error(ImpropSeq(sState, Request))
            Dim url As String = MakeUrlSecure("ImproperSequence.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing
        End If

        '-- Get number of questions to be answered.
        Dim ansCount = AppConfig.MinAnswers

        Dim qAns As Integer = Session("QAns")


        If IsNothing(qAns) Then
            Log4.Error("Redirecting because SQ SetupContext qAns is nothing")
            Dim url As String = MakeUrlSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing

        End If

        Dim qIdx As Integer = Session("QIndex")
        If IsNothing(qIdx) Then
            Log4.Error("Redirecting because SQ SetupContext qidx is nothing")
            Dim url As String = MakeUrlSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing

        End If


        ' Number of the user's questions
        Dim maxUQN = UQs.Count

        If qIdx < 0 OrElse qIdx >= maxUQN Then
            Log4.Error("Redirecting because SQ SetupContext qidx is " & qIdx.ToString)

            Dim url As String = MakeUrlSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing

        End If


        '
        ' get the question indexes of the session.
        ' The sequence in Session("UQIndexes") is in the answering sequence.

        Dim prevStr As String = Session("UQIndexes")
        If IsNothing(prevStr) Then

            Log4.Error("Redirectiong because SQ SetupContext UQIndexes not set up")

            Dim url As String = MakeUrlSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing
        End If

        Dim origUQIdxs = prevStr.Split(ValSepChr, StringSplitOptions.RemoveEmptyEntries)

        If origUQIdxs.Length <> maxUQN Then
            Throw New ApplicationException("SQs Internal Error 2")
        End If

        Dim uqidx As Integer
        If Not Integer.TryParse(origUQIdxs(qIdx), uqidx) Then
            Throw New ApplicationException("SQs Internal Error 3")
        End If
        If uqidx <= 0 OrElse uqidx > maxUQN Then
            Throw New ApplicationException("SQs Internal Error 4")
        End If

        Dim str = Me.GetLocalResourceObject("WPSecurityQuestion001f").ToString
        lblSQs.Text = String.Format(str, qAns + 1, ansCount)

        Dim left%
        left = ansCount - qAns

        ' another question is offered only if enough questions are left
        btnAnotherQ.Visible = qIdx < origUQIdxs.Length - left   ' Zero indexing

        UQ = UQs(uqidx - 1)
        curUQ = UQ
        curQidx = qIdx
        curQidxStrs = origUQIdxs
        curQAns = qAns

        Return UQ
    End Function

    ''' <summary>
    ''' Moves on to the next question.
    ''' </summary>
    ''' <param name="sender">Automatic parameter</param>
    ''' <param name="e">Automatic parameter</param>
    ''' <remarks></remarks>
    Private Sub btnAnotherQ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAnotherQ.Click

        curQidx += 1
        Session("QIndex") = curQidx   ' current question index
        Dim url As String = MakeUrlSecure("SecurityQuestion.aspx", Request.Url)
        Response.Redirect(url, False)
        Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
        HttpContext.Current.ApplicationInstance.CompleteRequest()

    End Sub

    ''' <summary>
    ''' Goes on to the next question, or to the new password page once
    ''' enough questions have been answered.
    ''' </summary>
    ''' <param name="sender">Automatic parameter</param>
    ''' <param name="e">Automatic parameter</param>
    Private Sub btnSubmitAnswer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSubmitAns.Click
        If Not Page.IsValid Then
            Exit Sub
        End If

        tbAnswer.Text = String.Empty

        curQidx += 1
        curQAns += 1

        ' See if we redirect to change password

        If curQAns >= AppConfig.MinAnswers Then

            Session("SessionState") = Gbl.SessionStates.SecurityQuestionsPassed

            Session.Remove("UQIndexes")
            Session.Remove("QIndex")
            Session.Remove("QAns")

            Dim url As String = MakeUrlSecure("NewPassword.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()

        Else

            Session("QIndex") = curQidx   ' current question index
            Session("QAns") = curQAns
            Dim url As String = MakeUrlSecure("SecurityQuestion.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()

        End If

    End Sub

    ''' <summary>
    ''' Get the user's UQs, redirecting to the error page if there are none.
    ''' </summary>
    ''' <returns>List of the user's UQs</returns>
    Private Function GetUQs() As List(Of UQ)
        Log4.Debug("At GetUQs for ID " & UID.ToString)

        Dim userQs As List(Of UQ) = UQs

        If userQs IsNot Nothing Then

            Log4.Debug($"Using existing Me.UQs (count {userQs.Count.ToString})")

        Else

            Log4.Error($"GetUQs failed")
            Dim url As String = MakeUrlSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(url, False)
            Log4.Debug(String.Format("Did Redirect to {0} so now CompleteRequest", url))
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return Nothing

        End If

        Return userQs

    End Function

    Private Sub SetupLocalResources()
        Dim lbl As Label

        lbl = FindFirstControlRecursive("System.Web.UI.WebControls.Label", udpAddOwn)
        If lbl IsNot Nothing Then
            lbl.Text = Me.GetLocalResourceObject("lblPleaseWaitResource1.Text").ToString()
        End If

        Dim btn As Button

        lbl = udpAddOwn.FindControl("lblSQs")
        lbl.Text = Me.GetLocalResourceObject("lblSQsResource1.Text").ToString()
        lbl = udpAddOwn.FindControl("Label10")
        lbl.Text = Me.GetLocalResourceObject("Label10Resource1.Text").ToString()
        lbl.ToolTip = Me.GetLocalResourceObject("Label10Resource1.ToolTip").ToString()
        lbl = udpAddOwn.FindControl("LblQ")
        lbl.Text = Me.GetLocalResourceObject("lblQResource1.Text").ToString()
        lbl = udpAddOwn.FindControl("Label7")
        lbl.Text = Me.GetLocalResourceObject("Label7Resource1.Text").ToString()
        lbl.ToolTip = Me.GetLocalResourceObject("Label7Resource1.ToolTip").ToString()
        lbl = udpAddOwn.FindControl("RequiredFieldValidator1")
        lbl.Text = Me.GetLocalResourceObject("RequiredFieldValidator1Resource1.Text").ToString()
        lbl = udpAddOwn.FindControl("ValSQAns")
        lbl.Text = Me.GetLocalResourceObject("ValSQAnsResource1.Text").ToString()
        lbl = udpAddOwn.FindControl("Label9")
        lbl.Text = Me.GetLocalResourceObject("Label9Resource1.Text").ToString()
        lbl = udpAddOwn.FindControl("lblHint")
        lbl.Text = Me.GetLocalResourceObject("lblHintResource1.Text").ToString()
        btn = udpAddOwn.FindControl("btnSubmitAns")
        btn.Text = Me.GetLocalResourceObject("btnSubmitAnsResource1.Text").ToString()
        btn.ToolTip = Me.GetLocalResourceObject("btnSubmitAnsResource1.ToolTip").ToString()
        lbl = udpAddOwn.FindControl("lblFailureTextSQ")
        lbl.Text = Me.GetLocalResourceObject("lblFailureTextSQResource1.Text").ToString()
        btn = udpAddOwn.FindControl("btnAnotherQ")
        btn.Text = Me.GetLocalResourceObject("btnAnotherQResource1.Text").ToString()
        btn.ToolTip = Me.GetLocalResourceObject("btnAnotherQResource1.ToolTip").ToString()


    End Sub

    Private Sub SecurityQuestion_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Log4.Debug(Title & " PreRenderComplete")
    End Sub

End Class
