' AppConfig.LoadFromDatabase against the seed of src/App_Data/SSPR.sql.
Public Class AppConfigTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the database is started, and AppConfig loaded
    ''' from it, before every test; later tests call StartDb again to reload it.
    ''' </summary>
    Public Sub New()
        TestHost.StartDb()
    End Sub

    <Fact>
    Public Sub Settings_AreTheConfigRowsInTheirTypes()
        Assert.Equal(3, AppConfig.MinQuestions)
        Assert.Equal(30, AppConfig.LkoutResetUserWindow)
        Assert.True(AppConfig.AllowHints)
        Assert.Equal("no", AppConfig.MPHdrScroll)
        ' The expected value is a one-element Char array holding a single backslash.
        Assert.Equal({"\"c}, AppConfig.DomSepChrs)
        Assert.Equal(MailKit.Security.SecureSocketOptions.None, AppConfig.EmailSmtpSendOptions)
        Assert.Equal(AppConfig.WarningDisplay.None, AppConfig.AccountWarningDisplay)
    End Sub

    <Fact>
    Public Sub Domains_CarryTheConnectionDataDecodedFromBData()
        Dim dm As Domain = AppConfig.DomListActive.Single(Function(d) d.DomainName = "SSPRTEST")
        Assert.Equal(1US, dm.ContextType)
        Assert.Equal(1US, dm.ContextOptions)
        Assert.Equal("127.0.0.1", dm.Server)
        Assert.Equal(389US, dm.Port)
        Assert.Equal("DC=ssprtest,DC=local", dm.ContainerDN)
        Assert.Equal("", dm.Username)
        Assert.Equal("", dm.Password)
    End Sub

    <Fact>
    Public Sub DomainFromID_AnUnknownIdIsReportedAndLeavesTheCallersDomain()
        Dim dm As New Domain
        ' An unknown id comes back as an error string, and the Domain passed in stays untouched,
        ' so its DomainName is still Nothing.
        Assert.Contains("Bad domID=-1", Gbl.GetDomainFromID(-1, "test", dm))
        Assert.Null(dm.DomainName)
    End Sub

    <Fact>
    Public Sub CannedQuestions_AreTheEnabledOnesInDisplayOrder()
        Assert.Equal(8, AppConfig.CQuestsActive.Count)
        Assert.Equal("What was the name of your first pet?", AppConfig.CQuestsActive(0).Question)
        ' OrderBy is stable, so the IDs match only if the active list already runs in ascending
        ' DisplayOrder.
        Assert.Equal(AppConfig.CQuestsActive.OrderBy(Function(c) c.DisplayOrder).Select(Function(c) c.ID), AppConfig.CQuestsActive.Select(Function(c) c.ID))
    End Sub

    <Fact>
    Public Sub EmailStrings_SurviveASecondLoad()
        ' A second load must leave the e-mail strings and their dictionary entries in place.
        TestHost.StartDb()
        Assert.Equal("SSPR: ", AppConfig.EmailStrings(0))
        Assert.Equal("Security question answered wrongly", AppConfig.EmailStrDict(Gbl.SUAEID_SQ_Fail)(0))
    End Sub

    <Fact>
    Public Sub EnabledUserCount_FollowsTheUsersTable()
        ' Counts before and after a reload: adding one user with a fresh name must raise LicDBCnt
        ' by exactly one, as the count is read again from the Users table.
        Dim before As Integer = AppConfig.LicDBCnt
        Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", TestHost.NewUserName(), Nothing, 0, "sid", "127.0.0.1")
        TestHost.StartDb()
        Assert.Equal(before + 1, AppConfig.LicDBCnt)
    End Sub

    <Fact>
    Public Sub HeaderFooterImages_HaveTheirSecuredBaseNames()
        ' Index 0 of the headers and index 9 of the footers give each name's digit, and a footer
        ' with no custom file has an empty MD5.
        Assert.Equal("MPHdrImg0_secured", Gbl.SSPR_MPHdrs(0).SecuredFilename)
        Assert.Equal("MPFtrImg9_secured", Gbl.SSPR_MPFtrs(9).SecuredFilename)
        Assert.Equal("", Gbl.SSPR_MPFtrs(9).CustomFilenameMd5)
    End Sub

End Class
