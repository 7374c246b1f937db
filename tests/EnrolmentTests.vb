Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

' Enrolment as a browser does it over HTTPS on the started site (SetupLogin1, SetupLogin2, SecuredPages/Setup.aspx) and
' the alert e-mails it raises (through the central-service stand-in to the SMTP server, messages in .run/smtp.log).
' Each test signs in with an account of its own, added to the accounts file the site reads (SSPR_DIRECTORY_FILE):
' the site keeps its users in Gbl.URs until it restarts, so a lockout or a question left by an earlier run on the same
' site and database touches no later one.
Public Class EnrolmentTests

    Private ReadOnly SmtpLog As String = Path.Combine(If(Environment.GetEnvironmentVariable("SSPR_RUN_DIR"), ".run"), "smtp.log")
    Private Const Pwd As String = "Enrol-Pass1"
    Private Const Locked As String = "Setup is locked for this browser session"

    Public Sub New()
        TestHost.StartDb()
    End Sub

    ''' <summary>a new enabled account of the accounts file, with the password Pwd; its name</summary>
    Private Function NewAccount() As String
        Return TestHost.NewAccount(Pwd, False)
    End Function

    Private Shared Function Fields(ParamArray kv As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>SetupLogin1 with the test domain and name (its Log In pressed)</summary>
    Private Shared Async Function Login1(c As SiteClient, name As String) As Task
        If c.Url Is Nothing OrElse c.Url.AbsolutePath <> "/SetupLogin1.aspx" Then Await c.GetAsync("SetupLogin1.aspx")
        Dim domId As String = AppConfig.DomListActive.Single(Function(d) d.DomainName = "SSPRTEST").ID.ToString
        Await c.PostAsync("btnLogin", Fields("rblDomains", domId, "tbUserName", name))
    End Function

    ''' <summary>both steps of the setup login</summary>
    Private Shared Async Function SignIn(c As SiteClient, name As String, password As String) As Task
        Await Login1(c, name)
        Assert.Equal("/SetupLogin2.aspx", c.Url.AbsolutePath)
        Await c.PostAsync("btnLogin", Fields("tbPassword", password))
    End Function

    ''' <summary>the questions Setup.aspx lists: QID and text</summary>
    Private Shared Function Listed(html As String) As List(Of KeyValuePair(Of String, String))
        Return Regex.Matches(html, "<input[^>]*rblQuestions[^>]*value=""(\d+)""[^>]*/><label[^>]*>([^<]*)</label>").Cast(Of Match)() _
            .Select(Function(m) New KeyValuePair(Of String, String)(m.Groups(1).Value, HttpUtility.HtmlDecode(m.Groups(2).Value))).ToList
    End Function

    Private Shared Function FromDb(name As String) As DB.UserRec
        Dim fromCache As Boolean
        Dim ur As DB.UserRec = Gbl.UserRecGetByName("SSPRTEST", name, "test", fromCache)
        Gbl.TrashURfromCache(ur.UserID)
        Return Gbl.UserRecGetByID(ur.UserID, "test")
    End Function

    Private Shared Function Holds(data As Byte(), part As Byte()) As Boolean
        Return Enumerable.Range(0, data.Length - part.Length + 1).Any(Function(i) data.Skip(i).Take(part.Length).SequenceEqual(part))
    End Function

    ''' <summary>the messages the SMTP server has printed since offset (its log's length at the time)</summary>
    Private Function MailsSince(offset As Long) As List(Of String)
        Using fs As New FileStream(SmtpLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), rd As New StreamReader(fs)
            fs.Seek(offset, SeekOrigin.Begin)
            Return Regex.Split(rd.ReadToEnd(), "-+ END MESSAGE -+").Where(Function(m) m.Contains("MESSAGE FOLLOWS")).ToList
        End Using
    End Function

    <Fact>
    Public Async Function Enrol_AddsAndDeletesQuestionsAndChangesTheEmail_QuestionsStoredEncrypted() As Task
        Dim name As String = NewAccount()
        Dim cq1 As CannedQuestion = AppConfig.CQuestsActive(0), cq2 As CannedQuestion = AppConfig.CQuestsActive(1)
        Const own As String = "Name of my first teacher?"
        Dim addl As String = name & "@example.org"
        Using c As New SiteClient()
            Await SignIn(c, name, Pwd)
            Assert.Equal("/SecuredPages/Setup.aspx", c.Url.AbsolutePath)
            Assert.Contains("You are logged in as SSPRTEST\" & name, c.Html)
            Assert.Empty(Listed(c.Html))

            Await c.PostAsync("btnAddCanned", Fields("ddlCQuests", cq1.ID.ToString, "tbAnsCanned", "  Spring" & vbTab & " Field ", "tbHintCanned", "a town"))
            Await c.PostAsync("btnAddCanned", Fields("ddlCQuests", cq2.ID.ToString, "tbAnsCanned", "Rex", "tbHintCanned", ""))
            Await c.PostAsync("btnAddOwn", Fields("tbQOwn", own, "tbAnsOwn", "Mrs  SMITH", "tbHintOwn", "school"))
            Dim qs As List(Of KeyValuePair(Of String, String)) = Listed(c.Html)
            Assert.Equal({cq1.Question, cq2.Question, own}, qs.Select(Function(q) q.Value))

            Await c.PostAsync("btnDelQ", Fields("rblQuestions", qs(1).Key))
            Assert.Equal({cq1.Question, own}, Listed(c.Html).Select(Function(q) q.Value))

            Await c.PostAsync("btnUpdateEmail", Fields("tbEmailAddl", addl))
            Assert.Contains("Your additional e-mail address has been saved.", c.Html)
        End Using

        ' What is stored decrypts back to what was typed, the answers hashed as SecurityQuestion compares them
        Dim ur As DB.UserRec = FromDb(name)
        Assert.Equal(addl, ur.EmailAddl)
        Dim uqs As List(Of UQ) = ur.UQs.OrderBy(Function(q) q.QID).ToList
        Assert.Equal({cq1.ID, 0}, uqs.Select(Function(q) q.QCQID))
        Assert.Equal({cq1.Question, own}, uqs.Select(Function(q) q.QText))
        Assert.Equal({"a town", "school"}, uqs.Select(Function(q) q.QHint))
        Assert.Equal(Crypto.CalculateMd5FromString("spring field"), uqs(0).QAnsMd5)
        Assert.Equal(Crypto.CalculateMd5FromString("mrs smith"), uqs(1).QAnsMd5)

        ' and the Questions rows hold none of it in the clear
        Using db As New Database1Entities(Gbl.DB1EConnectionString)
            Dim rows As List(Of Byte()) = db.QViews.Where(Function(v) v.UID = ur.UserID).Select(Function(v) v.BData).ToList
            Assert.Equal(2, rows.Count)
            For Each bd As Byte() In rows
                For Each s As String In {cq1.Question, own, "a town", "school"}
                    Assert.False(Holds(bd, Text.Encoding.Unicode.GetBytes(s)) OrElse Holds(bd, Text.Encoding.UTF8.GetBytes(s)), s)
                Next
                Assert.False(Holds(bd, uqs(0).QAnsMd5) OrElse Holds(bd, uqs(1).QAnsMd5))
            Next
        End Using
    End Function

    ' A wrong password counts against the session and, at LkoutSetupUnFail, locks setup for the session and the user.
    <Fact>
    Public Async Function WrongPassword_GivesItsError_ThenLocksTheSessionAndTheUser() As Task
        Dim name As String = NewAccount()
        Using c As New SiteClient()
            Await Login1(c, name)
            For i As Integer = 1 To AppConfig.LkoutSetupUnFail - 1
                Await c.PostAsync("btnLogin", Fields("tbPassword", "Wrong-Pass" & i))
                Assert.Equal("/SetupLogin2.aspx", c.Url.AbsolutePath)
                Assert.Contains("The password is not correct.", c.Html)
                Dim left As Integer = AppConfig.LkoutSetupUnFail - i
                Assert.Equal(left <= AppConfig.LkoutSetupShowRemainThreshold, c.Html.Contains(String.Format("You have {0} login attempt(s) left", left)))
            Next
            Await c.PostAsync("btnLogin", Fields("tbPassword", "Wrong-Pass"))
            Assert.Equal("/LockedOutSessSetup.aspx", c.Url.AbsolutePath)
            Assert.Contains(Locked, c.Html)
            Await c.GetAsync("SetupLogin1.aspx")
            Assert.Equal("/LockedOutSessSetup.aspx", c.Url.AbsolutePath)
        End Using
        ' another browser: the user is locked, the right password is not asked for
        Using c As New SiteClient()
            Await Login1(c, name)
            Assert.Equal("/LockedoutUserSetup.aspx", c.Url.AbsolutePath)
            Assert.Contains("Setup is locked for this account", c.Html)
        End Using
        Assert.True(FromDb(name).LockoutTimeSetup > Date.Now)
    End Function

    <Fact>
    Public Async Function UnknownUser_GivesItsError_ThenLocksTheSession() As Task
        Dim name As String = TestHost.NewUserName()
        Using c As New SiteClient()
            ' a name the validator refuses (sent without the browser's own check) is refused with its reason, looked up
            ' nowhere and not counted
            Await Login1(c, "no such name!")
            Assert.Contains("The user name contains characters that are not allowed.", c.Html)
            Assert.DoesNotContain("was not found", c.Html)
            For i As Integer = 1 To AppConfig.LkoutSetupUnFail - 1
                Await Login1(c, name)
                Assert.Equal("/SetupLogin1.aspx", c.Url.AbsolutePath)
                Assert.Contains("The user """ & name & """ was not found in the domain ""SSPRTEST"".", c.Html)
                Dim left As Integer = AppConfig.LkoutSetupUnFail - i
                Assert.Equal(left <= AppConfig.LkoutSetupShowRemainThreshold, c.Html.Contains(String.Format("You have {0} login attempt(s) left", left)))
            Next
            Await Login1(c, name)
            Assert.Equal("/LockedOutSessSetup.aspx", c.Url.AbsolutePath)
            Assert.Contains(Locked, c.Html)
            Await c.GetAsync("SetupLogin1.aspx")
            Assert.Equal("/LockedOutSessSetup.aspx", c.Url.AbsolutePath)
        End Using
    End Function

    <Fact>
    Public Async Function EmptyAnswerOrBadEmail_IsRefusedWithItsMessage() As Task
        Dim name As String = NewAccount()
        Using c As New SiteClient()
            Await SignIn(c, name, Pwd)
            Await c.PostAsync("btnAddCanned", Fields("ddlCQuests", AppConfig.CQuestsActive(0).ID.ToString, "tbAnsCanned", "  ", "tbHintCanned", "x"))
            Assert.Contains("Please type an answer to the question.", c.Html)
            Await c.PostAsync("btnAddOwn", Fields("tbQOwn", "My own question?", "tbAnsOwn", "", "tbHintOwn", ""))
            Assert.Contains("Please type an answer to the question.", c.Html)
            Assert.Empty(Listed(c.Html))
            Await c.PostAsync("btnUpdateEmail", Fields("tbEmailAddl", "not an address"))
            Assert.Contains("The e-mail address is not valid. Please check it and try again.", c.Html)
        End Using
        Dim ur As DB.UserRec = FromDb(name)
        Assert.Empty(ur.UQs)
        Assert.True(String.IsNullOrEmpty(ur.EmailAddl))
    End Function

    ''' <summary>the one message since offset to rcpt with that subject, waited for up to 10 s</summary>
    Private Async Function MailArrives(offset As Long, rcpt As String, subject As String) As Task(Of String)
        Dim mine As List(Of String) = Nothing
        For i As Integer = 1 To 100
            mine = MailsSince(offset).Where(Function(m) m.Contains("To: " & rcpt) AndAlso m.Contains("Subject: " & subject)).ToList
            If mine.Count > 0 Then Exit For
            Await Task.Delay(100)
        Next
        Return Assert.Single(mine)
    End Function

    ' Setup.aspx raises an alert for its signed-in user on its first load; SetupLogin1, an anonymous page, raises one
    ' for a user already known (here after the first sign-in), and both reach the SMTP server.
    <Fact>
    Public Async Function AlertEmail_FromSetupAndFromAnonymousSetupLogin1_Arrive() As Task
        Dim name As String = NewAccount()
        Dim rcpt As String = name & "@ssprtest.local"
        Dim start As Long = New FileInfo(SmtpLog).Length
        Using c As New SiteClient()
            Await SignIn(c, name, Pwd)
            Assert.Equal("/SecuredPages/Setup.aspx", c.Url.AbsolutePath)
        End Using
        Await MailArrives(start, rcpt, "Security question setup opened")

        Using c As New SiteClient()
            Await Login1(c, name)
            Assert.Equal("/SetupLogin2.aspx", c.Url.AbsolutePath)
        End Using
        Assert.Contains("A sign-in to security question setup was started for SSPRTEST\" & name & ".", Await MailArrives(start, rcpt, "Security question setup sign-in"))
    End Function

    <Fact>
    Public Sub AdminEmail_SendMailReachesTheSmtpServer()
        Dim subj As String = "Admin " & Guid.NewGuid().ToString("N")
        Dim start As Long = New FileInfo(SmtpLog).Length
        ' from the sender it is given
        Assert.Equal("", Email.SendMail("admin@ssprtest.local", subj, "Licensed users are running out.", "", "",
                                        "licensing@ssprtest.local", "127.0.0.1", AppConfig.EmailSmtpPort,
                                        AppConfig.EmailSmtpUserName, AppConfig.EmailSmtpPassword))
        Dim mail As String = MailsSince(start).Single(Function(m) m.Contains("Subject: " & subj))
        Assert.Contains("To: admin@ssprtest.local", mail)
        Assert.Contains("From: licensing@ssprtest.local", mail)
    End Sub

End Class
