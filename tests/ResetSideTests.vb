Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Threading
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls

' The reset side behind Default.aspx's licence check, which sends every browser to LicenseExpired.aspx while no licence
' is configured: the handlers that the pages run after that check (ResetPassword.ResetButton_Click, SecurityQuestion's
' SetupContext, ValSQAns_ServerValidate and btnSubmitAnswer_Click), each called on a page given a request and a session
' of its own, as the web host would, against the database of scripts/test.sh. A user enrols as Setup.aspx.vb stores
' questions (Gbl.QInsert with the answer normalised and hashed). Setup.aspx's Page_Load for a signed-in user whose
' record is not found is run the same way: the site caches every user it has signed in, so no browser reaches it.
Public Class ResetSideTests
    Implements IDisposable

    Private Const Sid As String = "reset-test"
    Private Const Ip As String = "127.0.0.1"
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>question text -> answer as enrolled</summary>
    Private ReadOnly Answers As New Dictionary(Of String, String)

    Public Sub New()
        TestHost.StartDb()
        ' The pages' GetLocalResourceObject asks the resource provider factory that the web host sets up from the
        ' site's App_LocalResources; outside it, this one gives each key back as its text.
        GetType(HttpContext).GetField("provider_factory", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, New KeyResources)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub

    Private Class KeyResources
        Inherits ResourceProviderFactory
        Implements IResourceProvider
        Public Overrides Function CreateGlobalResourceProvider(classKey As String) As IResourceProvider
            Return Me
        End Function
        Public Overrides Function CreateLocalResourceProvider(virtualPath As String) As IResourceProvider
            Return Me
        End Function
        Public Function GetObject(resourceKey As String, culture As CultureInfo) As Object Implements IResourceProvider.GetObject
            Return resourceKey
        End Function
        Public ReadOnly Property ResourceReader As IResourceReader Implements IResourceProvider.ResourceReader
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A user of the test domain with n questions, enrolled as Setup.aspx.vb's AddQuestion stores them; an account of
    ''' the directory unless inDirectory is False (an account removed since).
    ''' </summary>
    Private Function Enrol(n As Integer, Optional inDirectory As Boolean = True) As DB.UserRec
        Dim name As String = If(inDirectory, TestHost.NewAccount("Reset-Pass1", False), TestHost.NewUserName())
        Dim ur As DB.UserRec = Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", name, Nothing, 0, Sid, Ip)
        For i As Integer = 0 To n - 1
            Dim cq As CannedQuestion = AppConfig.CQuestsActive(i)
            Dim ans As String = "Blue  Whale " & i
            Answers(cq.Question) = ans
            Dim ansMd5 As Byte() = Crypto.CalculateMd5FromString(CompressWhitespace.CompressAllWhite(ans.Trim().ToLower()))
            Assert.Equal("", Gbl.QInsert(ur.UserID, Sid, cq.ID, cq.Question, ansMd5, "hint " & i, Ip))
        Next
        Gbl.TrashURfromCache(ur.UserID)
        Return ur
    End Function

    Private Shared Function NewSession() As IHttpSessionState
        Return New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(), New HttpStaticObjectsCollection(),
                                             20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
    End Function

    ''' <summary>A page of type T with a request for pageName in the session ssn (a browser's cookie).</summary>
    Private Shared Function NewPage(Of T As {Page, New})(pageName As String, ssn As IHttpSessionState) As T
        Dim ctx As New HttpContext(New HttpRequest(pageName, "https://127.0.0.1/" & pageName, ""), New HttpResponse(New StringWriter()))
        ctx.ApplicationInstance = New HttpApplication()
        SessionStateUtility.AddHttpSessionStateToContext(ctx, ssn)
        HttpContext.Current = ctx
        Dim pg As New T() With {.AppRelativeVirtualPath = "~/" & pageName}
        GetType(Page).GetMethod("SetContext", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pg, {ctx})
        Return pg
    End Function

    Private Shared Sub SetMember(obj As Object, name As String, value As Object)
        Dim p As PropertyInfo = obj.GetType().GetProperty(name, Members)
        If p IsNot Nothing Then p.SetValue(obj, value) Else obj.GetType().GetField(name, Members).SetValue(obj, value)
    End Sub

    Private Shared Function GetMember(obj As Object, name As String) As Object
        Dim p As PropertyInfo = obj.GetType().GetProperty(name, Members)
        Return If(p IsNot Nothing, p.GetValue(obj), obj.GetType().GetField(name, Members).GetValue(obj))
    End Function

    ''' <summary>
    ''' Runs a page method under the page's synchronization context as Global.asax.vb installs it, and then, as at the
    ''' page's LoadComplete, what its Async Subs left queued; their exceptions come out here.
    ''' </summary>
    Private Shared Function Run(pg As Page, method As String, ParamArray args As Object()) As Object
        Dim old As SynchronizationContext = SynchronizationContext.Current
        PageSynchronizationContext.Install(pg)
        Try
            Dim rtn As Object = pg.GetType().GetMethod(method, Members).Invoke(pg, args)
            GetType(Page).GetMethod("OnLoadComplete", Members).Invoke(pg, {EventArgs.Empty})
            Return rtn
        Finally
            SynchronizationContext.SetSynchronizationContext(old)
            If ExecutionContext.IsFlowSuppressed Then ExecutionContext.RestoreFlow()
        End Try
    End Function

    ''' <summary>Default.aspx's Reset button for userName in the test domain.</summary>
    Private Shared Function Reset(userName As String, ssn As IHttpSessionState) As ResetPassword
        Dim pg As ResetPassword = NewPage(Of ResetPassword)("Default.aspx", ssn)
        Dim rbl As New RadioButtonList
        For Each d As Domain In AppConfig.DomListActive
            rbl.Items.Add(New ListItem(d.DomainName, CStr(d.ID)))
        Next
        rbl.Items.FindByText("SSPRTEST").Selected = True
        SetMember(pg, "rblDomains", rbl)
        SetMember(pg, "tbUserName", New TextBox With {.Text = userName})
        pg.Validate()
        Run(pg, "ResetButton_Click", pg, EventArgs.Empty)
        Return pg
    End Function

    Private Shared Function RedirectedTo(pg As Page) As String
        Dim loc As String = pg?.Response.RedirectLocation
        Return If(loc Is Nothing, Nothing, loc.Substring(loc.LastIndexOf("/"c) + 1))
    End Function

    ''' <summary>
    ''' SecurityQuestion.aspx posted back with an answer to the question the session is at: SetupContext (as Page_Load
    ''' runs it on a postback, with the state Page_Load sets), the validators (ValSQAns_ServerValidate), the Submit button.
    ''' </summary>
    Private Function Answer(ssn As IHttpSessionState, answerFor As Func(Of String, String)) As SecurityQuestion
        Dim pg As SecurityQuestion = NewPage(Of SecurityQuestion)("SecurityQuestion.aspx", ssn)
        pg.Session("SessionState") = Gbl.SessionStates.SecurityQuestion
        SetMember(pg, "UID", CInt(pg.Session("UID")))
        For Each c As String In {"lblSQs", "lblQ", "lblHint", "lblFailureTextSQ", "trOHint", "btnAnotherQ", "tbAnswer", "upnlAddQOwn", "ValSQAns"}
            Dim ctl As Control = CType(Activator.CreateInstance(pg.GetType().GetProperty(c, Members).PropertyType), Control)
            ctl.ID = c
            pg.Controls.Add(ctl)
            SetMember(pg, c, ctl)
        Next
        Dim cv As CustomValidator = CType(GetMember(pg, "ValSQAns"), CustomValidator)
        cv.ControlToValidate = "tbAnswer"
        AddHandler cv.ServerValidate, Sub(s, e) Run(pg, "ValSQAns_ServerValidate", s, e)
        pg.Validators.Add(cv)

        Run(pg, "SetupContext")
        CType(GetMember(pg, "tbAnswer"), TextBox).Text = answerFor(Answers(CType(GetMember(pg, "curUQ"), UQ).QText))
        pg.Validate()
        Run(pg, "btnSubmitAnswer_Click", pg, EventArgs.Empty)
        Return pg
    End Function

    <Fact>
    Public Sub EnrolledUser_IsFoundByNameAndDomainWithItsQuestionsDecrypted()
        Dim ur As DB.UserRec = Enrol(AppConfig.MinQuestions)
        Dim ssn As IHttpSessionState = NewSession()
        Assert.Equal("SecurityQuestion.aspx", RedirectedTo(Reset(ur.Name, ssn)))
        Assert.Equal(ur.UserID, CInt(ssn("UID")))
        Dim order As String() = CStr(ssn("UQIndexes")).Split(Gbl.ValSepChr, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(Enumerable.Range(1, AppConfig.MinQuestions).Select(Function(i) CStr(i)), order.OrderBy(Function(s) s))

        Dim fromCache As Boolean
        Dim found As DB.UserRec = Gbl.UserRecGetByName("SSPRTEST", ur.Name, Sid, fromCache)
        Assert.Equal(Answers.Keys.OrderBy(Function(s) s), found.UQs.Select(Function(q) q.QText).OrderBy(Function(s) s))
        Assert.All(found.UQs, Sub(q) Assert.StartsWith("hint ", q.QHint))
    End Sub

    <Fact>
    Public Sub Answers_RightOnesInAnyCaseAndSpacingPassToNewPasswordAndWrongOnesFail()
        Dim ur As DB.UserRec = Enrol(AppConfig.MinQuestions)
        Dim ssn As IHttpSessionState = NewSession()
        Assert.Equal("SecurityQuestion.aspx", RedirectedTo(Reset(ur.Name, ssn)))

        Dim pg As SecurityQuestion = Answer(ssn, Function(a) a.Replace("Whale", "Wale"))
        Assert.False(pg.IsValid)
        Assert.Null(RedirectedTo(pg))
        Assert.Equal(0, CInt(ssn("QAns")))

        For i As Integer = 1 To AppConfig.MinAnswers
            pg = Answer(ssn, Function(a) "  " & a.ToUpper().Replace(" ", vbTab & " ") & " ")
            Assert.True(pg.IsValid)
            Assert.Equal(If(i < AppConfig.MinAnswers, "SecurityQuestion.aspx", "NewPassword.aspx"), RedirectedTo(pg))
        Next
        Assert.Equal(Gbl.SessionStates.SecurityQuestionsPassed, CType(ssn("SessionState"), Gbl.SessionStates))
        Dim codes As List(Of Integer) = Gbl.GetUserActivitySince(ur.UserID, Date.Now.AddMinutes(-5), "test").Select(Function(a) a.Code).ToList
        Assert.Equal(1, codes.Where(Function(c) c = ActCode.ActSQResetAttempt).Count)
        Assert.Equal(AppConfig.MinAnswers, codes.Where(Function(c) c = ActCode.ActSQPass).Count)
    End Sub

    <Fact>
    Public Sub WrongAnswers_LkoutResetUnFailOfThemInTheUserWindowLockTheUser()
        Dim ur As DB.UserRec = Enrol(AppConfig.MinQuestions)
        Dim wrong As Integer = 0
        Dim pg As SecurityQuestion = Nothing
        ' in sessions of their own, each left before its own lockout
        Do While wrong < AppConfig.LkoutResetUnFail
            Dim ssn As IHttpSessionState = NewSession()
            Assert.Equal("SecurityQuestion.aspx", RedirectedTo(Reset(ur.Name, ssn)))
            For i As Integer = 1 To Math.Min(AppConfig.LkoutResetSQFail - 1, AppConfig.LkoutResetUnFail - wrong)
                Assert.Null(RedirectedTo(pg))
                pg = Answer(ssn, Function(a) "no")
                wrong += 1
            Next
        Loop
        Assert.Equal("LockedOutUserReset.aspx", RedirectedTo(pg))
        Gbl.TrashURfromCache(ur.UserID)
        Dim lockedUntil As Date = Gbl.UserRecGetByID(ur.UserID, Sid).LockoutTimeReset
        Assert.InRange(lockedUntil, Date.Now.AddMinutes(AppConfig.LkoutResetUserDuration - 1), Date.Now.AddMinutes(AppConfig.LkoutResetUserDuration))
        ' and Default.aspx turns the user away until then
        Assert.Equal("LockedOutUserReset.aspx", RedirectedTo(Reset(ur.Name, NewSession())))
    End Sub

    <Fact>
    Public Sub WrongAnswers_LkoutResetSQFailOfThemInOneSessionLockTheSession()
        Dim ur As DB.UserRec = Enrol(AppConfig.MinQuestions)
        Dim ssn As IHttpSessionState = NewSession()
        Assert.Equal("SecurityQuestion.aspx", RedirectedTo(Reset(ur.Name, ssn)))
        Dim pg As SecurityQuestion = Nothing
        For i As Integer = 1 To AppConfig.LkoutResetSQFail
            Assert.Null(RedirectedTo(pg))
            pg = Answer(ssn, Function(a) "no")
        Next
        Assert.Equal("LockedoutSessReset.aspx", RedirectedTo(pg))
        Assert.InRange(CDate(ssn("LSRTim")), Date.Now.AddMinutes(AppConfig.LkoutResetSessDuration - 1), Date.Now.AddMinutes(AppConfig.LkoutResetSessDuration))
        Gbl.TrashURfromCache(ur.UserID)
        Assert.True(Gbl.UserRecGetByID(ur.UserID, Sid).LockoutTimeReset < Date.Now)
    End Sub

    <Fact>
    Public Sub UnknownUsers_CountTowardsTheSessionLockout()
        Dim ssn As IHttpSessionState = NewSession()
        For i As Integer = 1 To AppConfig.LkoutResetUnFail
            Dim pg As ResetPassword = Reset(TestHost.NewUserName(), ssn)
            Assert.Equal(i, Gbl.GetSessFailedTimes("RFLTims", pg.Session).Count)
            Assert.Equal(If(i < AppConfig.LkoutResetUnFail, "NotEnrolled.aspx", "LockedOutSessReset.aspx"), RedirectedTo(pg))
        Next
        Assert.True(CDate(ssn("LSRTim")) > Date.Now)
    End Sub

    <Fact>
    Public Sub DisabledRemovedAndTooFewQuestionsUsers_AreSentToTheirPages()
        Assert.Equal("TooFewQs.aspx", RedirectedTo(Reset(Enrol(AppConfig.MinQuestions - 1).Name, NewSession())))
        Dim ur As DB.UserRec = Enrol(AppConfig.MinQuestions)
        Dim removed As DB.UserRec = Enrol(AppConfig.MinQuestions, False)
        Using db As New Database1Entities(Gbl.DB1EConnectionString)
            db.Users.Single(Function(u) u.ID = ur.UserID).Disabled = True
            db.Users.Single(Function(u) u.ID = removed.UserID).Email = "kept@ssprtest.local"
            db.SaveChanges()
        End Using
        Assert.Equal("UserDisabled.aspx", RedirectedTo(Reset(ur.Name, NewSession())))
        ' an account the directory no longer has is not enrolled, and its stored address stays
        Assert.Equal("NotEnrolled.aspx", RedirectedTo(Reset(removed.Name, NewSession())))
        Gbl.TrashURfromCache(removed.UserID)
        Assert.Equal("kept@ssprtest.local", Gbl.UserRecGetByID(removed.UserID, Sid).EmailMain)
    End Sub

    <Fact>
    Public Sub Setup_PostedBackForASignedInUserWithoutARecord_Loads()
        Dim ssn As IHttpSessionState = NewSession()
        ssn("SessionState") = Gbl.SessionStates.Setup
        Dim pg As SecuredPages_Setup = NewPage(Of SecuredPages_Setup)("SecuredPages/Setup.aspx", ssn)
        GetType(Page).GetField("isPostBack", Members).SetValue(pg, True)
        GetType(HttpRequest).GetField("http_method", Members).SetValue(pg.Request, "POST")
        For Each p As PropertyInfo In GetType(SecuredPages_Setup).GetProperties(Members).Where(Function(pi) pi.DeclaringType Is GetType(SecuredPages_Setup) AndAlso GetType(Control).IsAssignableFrom(pi.PropertyType))
            p.SetValue(pg, Activator.CreateInstance(p.PropertyType))
        Next
        Dim domId As Integer = AppConfig.DomListActive.Single(Function(d) d.DomainName = "SSPRTEST").ID
        HttpContext.Current.User = New CustomPrincipal(New System.Security.Principal.GenericIdentity("SSPRTEST\nobody"), domId, Integer.MaxValue - 1, "")

        Run(pg, "Page_Load", pg, EventArgs.Empty)
        Assert.False(CType(GetMember(pg, "pnlError"), Panel).Visible)
    End Sub

End Class
