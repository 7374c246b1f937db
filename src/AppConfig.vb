Imports SSPR.ConfigIDs

''' <summary>
''' Site settings, held in Shared fields and read everywhere as AppConfig.X.
''' Each setting has a ConfigIDs.ConfigID member of the same name (rows of table Config).
''' Fields left without a value stay Nothing / 0 / False until they are loaded.
''' </summary>
Public Class AppConfig

    ''' <summary>
    ''' How the account and session warnings on Setup.aspx are shown: None keeps their own panel,
    ''' MergedWithInstructions moves them into the instructions panel.
    ''' </summary>
    Public Enum WarningDisplay As Integer
        ''' <summary>
        ''' Zero is the enum's default, so AccountWarningDisplay and SessionWarningDisplay read as
        ''' None until LoadFromDatabase sets them.
        ''' </summary>
        None = 0
        ''' <summary>
        ''' LoadFromDatabase stores whatever integer the Config row holds, and CType to an enum does
        ''' not check it, so a row holding 2 gives a value equal to neither member.
        ''' </summary>
        MergedWithInstructions = 1
    End Enum

    ''' <summary>
    ''' Number of non-e-mail strings that udpGetEmailSettings returns; the size of EmailStrings.
    ''' </summary>
    Public Const NumNonEmailStrings As Integer = 10

    '    licence
    Public Shared LicTerm As Date
    ''' <summary>
    ''' Only SetLicense fills this, from the licence's Users, and LoadFromDatabase reads no Config
    ''' row for it.
    ''' </summary>
    Public Shared LicUsers As Integer
    Public Shared LicDBCnt As Integer
    ''' <summary>
    ''' Unlike LicUsers, this comes from a Config row and not from the licence.
    ''' </summary>
    Public Shared LicUserWarnThreshold As Integer
    ''' <summary>
    ''' It starts as String.Empty rather than Nothing, so it can be read as text before any load,
    ''' and SetLicense replaces it.
    ''' </summary>
    Public Shared LicTo As String = String.Empty
    Public Shared LicMPMD5 As String
    Public Shared LicMPMD5c As String
    Public Shared LicRel As String

    '    lockouts: durations and windows in minutes, the others counts
    Public Shared LkoutResetSQFail As Integer
    ''' <summary>
    ''' Each count and duration is set by CInt of the Config text, so a row such as "5" gives 5 and
    ''' non-numeric text makes the load throw.
    ''' </summary>
    Public Shared LkoutResetUnFail As Integer
    Public Shared LkoutResetSessDuration As Integer
    Public Shared LkoutResetUserDuration As Integer
    Public Shared LkoutResetUserWindow As Integer
    Public Shared LkoutResetShowRemainThreshold As Integer
    ''' <summary>
    ''' These flags are loaded with CBool, which takes "True" or "False" in any letter case and
    ''' numeric text, where "0" is False and any other number is True.
    ''' </summary>
    Public Shared LkoutResetSessShowUntil As Boolean
    Public Shared LkoutResetUserShowUntil As Boolean
    ''' <summary>
    ''' The Setup settings mirror the Reset ones, except that Setup has a session window where Reset
    ''' has a user window, and Setup has no question-failure count.
    ''' </summary>
    Public Shared LkoutSetupUnFail As Integer
    Public Shared LkoutSetupSessDuration As Integer
    Public Shared LkoutSetupUserDuration As Integer
    Public Shared LkoutSetupSessWindow As Integer
    Public Shared LkoutSetupShowRemainThreshold As Integer
    Public Shared LkoutSetupSessShowUntil As Boolean
    Public Shared LkoutSetupUserShowUntil As Boolean

    '    messages of the day: file name (its extension is used), Base64 MD5 of the text, iframe height and scrolling
    Public Shared MotdAU As String
    ''' <summary>
    ''' The hash is loaded as text, and nothing in this class computes it or checks it against the
    ''' file.
    ''' </summary>
    Public Shared MotdAUMd5 As String
    ''' <summary>
    ''' Height is loaded with CInt and scrolling as text as it stands, and each page's four values
    ''' come from four Config rows of their own.
    ''' </summary>
    Public Shared MotdAUHeight As Integer
    Public Shared MotdAUScroll As String
    Public Shared MotdEnrol As String
    Public Shared MotdEnrolMd5 As String
    Public Shared MotdEnrolHeight As Integer
    Public Shared MotdEnrolScroll As String
    Public Shared MotdHttps As String
    Public Shared MotdHttpsMd5 As String
    Public Shared MotdHttpsHeight As Integer
    Public Shared MotdHttpsScroll As String
    Public Shared MotdIS As String
    Public Shared MotdISMd5 As String
    Public Shared MotdISHeight As Integer
    Public Shared MotdISScroll As String
    Public Shared MotdLExc As String
    Public Shared MotdLExcMd5 As String
    Public Shared MotdLExcHeight As Integer
    Public Shared MotdLExcScroll As String
    Public Shared MotdLExp As String
    Public Shared MotdLExpMd5 As String
    Public Shared MotdLExpHeight As Integer
    Public Shared MotdLExpScroll As String
    Public Shared MotdLSR As String
    Public Shared MotdLSRMd5 As String
    Public Shared MotdLSRHeight As Integer
    Public Shared MotdLSRScroll As String
    Public Shared MotdLSS As String
    Public Shared MotdLSSMd5 As String
    Public Shared MotdLSSHeight As Integer
    Public Shared MotdLSSScroll As String
    Public Shared MotdLUR As String
    Public Shared MotdLURMd5 As String
    Public Shared MotdLURHeight As Integer
    Public Shared MotdLURScroll As String
    Public Shared MotdLUS As String
    Public Shared MotdLUSMd5 As String
    Public Shared MotdLUSHeight As Integer
    Public Shared MotdLUSScroll As String
    Public Shared MotdLogin1 As String
    Public Shared MotdLogin1Md5 As String
    Public Shared MotdLogin1Height As Integer
    Public Shared MotdLogin1Scroll As String
    Public Shared MotdLogout As String
    Public Shared MotdLogoutMd5 As String
    Public Shared MotdLogoutHeight As Integer
    Public Shared MotdLogoutScroll As String
    Public Shared MotdNE As String
    Public Shared MotdNEMd5 As String
    Public Shared MotdNEHeight As Integer
    Public Shared MotdNEScroll As String
    Public Shared MotdNP As String
    Public Shared MotdNPMd5 As String
    Public Shared MotdNPHeight As Integer
    Public Shared MotdNPScroll As String
    Public Shared MotdPU As String
    Public Shared MotdPUMd5 As String
    Public Shared MotdPUHeight As Integer
    Public Shared MotdPUScroll As String
    Public Shared MotdReset As String
    Public Shared MotdResetMd5 As String
    Public Shared MotdResetHeight As Integer
    Public Shared MotdResetScroll As String
    '    the session-expired pages take the file name from MotdLogout
    Public Shared MotdResetExpiredMd5 As String
    ''' <summary>
    ''' The load reads only hash, height and scrolling rows for the expired pages, with no file-name
    ''' row among them.
    ''' </summary>
    Public Shared MotdResetExpiredHeight As Integer
    Public Shared MotdResetExpiredScroll As String
    Public Shared MotdSQ As String
    Public Shared MotdSQMd5 As String
    Public Shared MotdSQHeight As Integer
    Public Shared MotdSQScroll As String
    Public Shared MotdTFQ As String
    Public Shared MotdTFQMd5 As String
    Public Shared MotdTFQHeight As Integer
    Public Shared MotdTFQScroll As String
    Public Shared MotdUA As String
    Public Shared MotdUAMd5 As String
    Public Shared MotdUAHeight As Integer
    Public Shared MotdUAScroll As String
    Public Shared MotdUD As String
    Public Shared MotdUDMd5 As String
    Public Shared MotdUDHeight As Integer
    Public Shared MotdUDScroll As String

    '    master page header and footer
    Public Shared MPHdr As String
    ''' <summary>
    ''' The header and footer use the same four-value layout as the messages of the day.
    ''' </summary>
    Public Shared MPHdrMd5 As String
    Public Shared MPHdrHeight As Integer
    Public Shared MPHdrScroll As String
    Public Shared MPFtr As String
    Public Shared MPFtrMd5 As String
    Public Shared MPFtrHeight As Integer
    Public Shared MPFtrScroll As String

    '    user alert e-mails
    Public Shared EmailUserAlertCc As String
    Public Shared EmailUserAlertBcc As String
    ''' <summary>
    ''' Each Suppress flag is loaded with CBool like the lockout flags, and False is also its value
    ''' before loading.
    ''' </summary>
    Public Shared SuppressLckOutAlert As Boolean
    Public Shared SuppressLogin1Alert As Boolean
    Public Shared SuppressQAccAlert As Boolean
    Public Shared SuppressQFailAlert As Boolean
    Public Shared SuppressQPassAlert As Boolean
    ''' <summary>
    ''' The comma and semicolon set holds only until LoadFromDatabase replaces it with each
    ''' character of the Config text, so ",;" gives the same two characters and empty text gives an
    ''' empty array.
    ''' </summary>
    Public Shared EmailSepChrs As Char() = {","c, ";"c}
    Public Shared EmailRegex As String
    ''' <summary>
    ''' Gbl.GetSettingsEmails adds to it, and LoadFromDatabase clears it first so that a reload
    ''' keeps no entries from the previous one.
    ''' </summary>
    Public Shared EmailStrDict As New Dictionary(Of String, String())
    ''' <summary>
    ''' A VB array bound is the upper index, so NumNonEmailStrings - 1 gives exactly ten elements, 0
    ''' to 9, each Nothing until filled.
    ''' </summary>
    Public Shared EmailStrings As String() = New String(NumNonEmailStrings - 1) {}

    '    SMTP for Email.SendMail
    Public Shared EmailSmtpHost As String
    Public Shared EmailSmtpPort As Integer
    ''' <summary>
    ''' This is loaded as the number of a MailKit SecureSocketOptions member and cast without a
    ''' range check.
    ''' </summary>
    Public Shared EmailSmtpSendOptions As MailKit.Security.SecureSocketOptions
    Public Shared EmailSmtpFrom As String
    Public Shared EmailSmtpUserName As String
    Public Shared EmailSmtpPassword As String

    '    log4net SMTP appender recipients, also the admin recipients
    Public Shared L4SmtpTo As String
    Public Shared L4SmtpCC As String
    Public Shared L4SmtpBcc As String

    '    domains; DefaultDomainID is the 1-based position in DomListActive
    Public Shared DomListActive As New List(Of Domain)
    ''' <summary>
    ''' For example, a value of 2 names DomListActive(1), the second enabled domain in DisplayOrder.
    ''' </summary>
    Public Shared DefaultDomainID As Integer
    ''' <summary>
    ''' On load this is replaced by the characters of the DomSepChrs row, in the same way as
    ''' EmailSepChrs.
    ''' </summary>
    Public Shared DomSepChrs As Char() = {"\"c}

    '    questions
    Public Shared MinQuestions As Integer
    Public Shared MaxQuestions As Integer
    ''' <summary>
    ''' These are loaded as separate counts, and LoadFromDatabase enforces no order among
    ''' MinQuestions, MaxQuestions and MinAnswers.
    ''' </summary>
    Public Shared MinAnswers As Integer
    Public Shared AllowHints As Boolean
    Public Shared AllowCustomQuestions As Boolean
    ''' <summary>
    ''' Each load assigns a new list here, while DomListActive is cleared and refilled in place, so
    ''' a reference to this list taken before a reload keeps the old questions.
    ''' </summary>
    Public Shared CQuestsActive As New List(Of CannedQuestion)

    '    misc
    Public Shared CentralServer As String
    ''' <summary>
    ''' AsyncClient.AsyncCSConnect resolves CentralServer through DNS and tries this port on each
    ''' IPv4 address it gets, stopping at the first that connects.
    ''' </summary>
    Public Shared CentralServerPort As Integer
    Public Shared SessionTimeoutMins As Integer
    Public Shared UsernameValidationRegex As String
    Public Shared WebpagesHTTPSRoot As String
    Public Shared AccountWarningDisplay As WarningDisplay
    Public Shared SessionWarningDisplay As WarningDisplay

    ''' <summary>
    ''' Takes the licensee, term and user count from lic. A licence without a Termination never ends;
    ''' Users 0 ("Unlimited") leaves the user count unchecked.
    ''' </summary>
    Private Shared Sub SetLicense(lic As License)
        LicTo = lic.LicensedTo
        ' Termination is nullable, and the two-argument If returns it when it has a value and
        ' Date.MaxValue otherwise, so any real date compared with LicTerm is still before it.
        LicTerm = If(lic.Termination, Date.MaxValue)
        ' The count is copied as given, so the 0 of an unlimited licence reaches LicUsers
        ' unchanged.
        LicUsers = lic.Users
    End Sub

    ''' <summary>
    ''' Loads every setting from the Config rows, the enabled domains (connection data decoded from BData as
    ''' Gbl.dlDom lays it out), the enabled canned questions, the e-mail strings, the enabled-user count and the
    ''' header/footer image table. No licence is configured, so the licence is the expired trial licence.
    ''' </summary>
    Public Shared Sub LoadFromDatabase(db As Database1Entities)
        ' All Config rows are read in one query here, so each lookup below works on this in-memory
        ' list rather than going back to the database.
        Dim cfgs As List(Of Config) = db.Configs.ToList
        ' cv only saves passing cfgs each time, and every field below takes CfgCvtStr's text,
        ' converted with CInt, CBool or CType where the field is not a String.
        Dim cv = Function(id As ConfigID) CfgCvtStr(id, cfgs)

        ' The assignments run in order and nothing catches a failed conversion, so a bad row stops
        ' the load. Fields before it are already updated, while later fields, the domains, the
        ' questions and the licence keep their earlier values.
        LicUserWarnThreshold = CInt(cv(ConfigID.LicUserWarnThreshold))
        LicMPMD5 = cv(ConfigID.LicMPMD5)
        LicMPMD5c = cv(ConfigID.LicMPMD5c)
        LicRel = cv(ConfigID.LicRel)

        LkoutResetSQFail = CInt(cv(ConfigID.LkoutResetSQFail))
        LkoutResetUnFail = CInt(cv(ConfigID.LkoutResetUnFail))
        LkoutResetSessDuration = CInt(cv(ConfigID.LkoutResetSessDuration))
        LkoutResetUserDuration = CInt(cv(ConfigID.LkoutResetUserDuration))
        LkoutResetUserWindow = CInt(cv(ConfigID.LkoutResetUserWindow))
        LkoutResetShowRemainThreshold = CInt(cv(ConfigID.LkoutResetShowRemainThreshold))
        LkoutResetSessShowUntil = CBool(cv(ConfigID.LkoutResetSessShowUntil))
        LkoutResetUserShowUntil = CBool(cv(ConfigID.LkoutResetUserShowUntil))
        LkoutSetupUnFail = CInt(cv(ConfigID.LkoutSetupUnFail))
        LkoutSetupSessDuration = CInt(cv(ConfigID.LkoutSetupSessDuration))
        LkoutSetupUserDuration = CInt(cv(ConfigID.LkoutSetupUserDuration))
        LkoutSetupSessWindow = CInt(cv(ConfigID.LkoutSetupSessWindow))
        LkoutSetupShowRemainThreshold = CInt(cv(ConfigID.LkoutSetupShowRemainThreshold))
        LkoutSetupSessShowUntil = CBool(cv(ConfigID.LkoutSetupSessShowUntil))
        LkoutSetupUserShowUntil = CBool(cv(ConfigID.LkoutSetupUserShowUntil))

        MotdAU = cv(ConfigID.MotdAU)
        MotdAUMd5 = cv(ConfigID.MotdAUMd5)
        MotdAUHeight = CInt(cv(ConfigID.MotdAUHeight))
        MotdAUScroll = cv(ConfigID.MotdAUScroll)
        MotdEnrol = cv(ConfigID.MotdEnrol)
        MotdEnrolMd5 = cv(ConfigID.MotdEnrolMd5)
        MotdEnrolHeight = CInt(cv(ConfigID.MotdEnrolHeight))
        MotdEnrolScroll = cv(ConfigID.MotdEnrolScroll)
        MotdHttps = cv(ConfigID.MotdHttps)
        MotdHttpsMd5 = cv(ConfigID.MotdHttpsMd5)
        MotdHttpsHeight = CInt(cv(ConfigID.MotdHttpsHeight))
        MotdHttpsScroll = cv(ConfigID.MotdHttpsScroll)
        MotdIS = cv(ConfigID.MotdIS)
        MotdISMd5 = cv(ConfigID.MotdISMd5)
        MotdISHeight = CInt(cv(ConfigID.MotdISHeight))
        MotdISScroll = cv(ConfigID.MotdISScroll)
        MotdLExc = cv(ConfigID.MotdLExc)
        MotdLExcMd5 = cv(ConfigID.MotdLExcMd5)
        MotdLExcHeight = CInt(cv(ConfigID.MotdLExcHeight))
        MotdLExcScroll = cv(ConfigID.MotdLExcScroll)
        MotdLExp = cv(ConfigID.MotdLExp)
        MotdLExpMd5 = cv(ConfigID.MotdLExpMd5)
        MotdLExpHeight = CInt(cv(ConfigID.MotdLExpHeight))
        MotdLExpScroll = cv(ConfigID.MotdLExpScroll)
        MotdLSR = cv(ConfigID.MotdLSR)
        MotdLSRMd5 = cv(ConfigID.MotdLSRMd5)
        MotdLSRHeight = CInt(cv(ConfigID.MotdLSRHeight))
        MotdLSRScroll = cv(ConfigID.MotdLSRScroll)
        MotdLSS = cv(ConfigID.MotdLSS)
        MotdLSSMd5 = cv(ConfigID.MotdLSSMd5)
        MotdLSSHeight = CInt(cv(ConfigID.MotdLSSHeight))
        MotdLSSScroll = cv(ConfigID.MotdLSSScroll)
        MotdLUR = cv(ConfigID.MotdLUR)
        MotdLURMd5 = cv(ConfigID.MotdLURMd5)
        MotdLURHeight = CInt(cv(ConfigID.MotdLURHeight))
        MotdLURScroll = cv(ConfigID.MotdLURScroll)
        MotdLUS = cv(ConfigID.MotdLUS)
        MotdLUSMd5 = cv(ConfigID.MotdLUSMd5)
        MotdLUSHeight = CInt(cv(ConfigID.MotdLUSHeight))
        MotdLUSScroll = cv(ConfigID.MotdLUSScroll)
        MotdLogin1 = cv(ConfigID.MotdLogin1)
        MotdLogin1Md5 = cv(ConfigID.MotdLogin1Md5)
        MotdLogin1Height = CInt(cv(ConfigID.MotdLogin1Height))
        MotdLogin1Scroll = cv(ConfigID.MotdLogin1Scroll)
        MotdLogout = cv(ConfigID.MotdLogout)
        MotdLogoutMd5 = cv(ConfigID.MotdLogoutMd5)
        MotdLogoutHeight = CInt(cv(ConfigID.MotdLogoutHeight))
        MotdLogoutScroll = cv(ConfigID.MotdLogoutScroll)
        MotdNE = cv(ConfigID.MotdNE)
        MotdNEMd5 = cv(ConfigID.MotdNEMd5)
        MotdNEHeight = CInt(cv(ConfigID.MotdNEHeight))
        MotdNEScroll = cv(ConfigID.MotdNEScroll)
        MotdNP = cv(ConfigID.MotdNP)
        MotdNPMd5 = cv(ConfigID.MotdNPMd5)
        MotdNPHeight = CInt(cv(ConfigID.MotdNPHeight))
        MotdNPScroll = cv(ConfigID.MotdNPScroll)
        MotdPU = cv(ConfigID.MotdPU)
        MotdPUMd5 = cv(ConfigID.MotdPUMd5)
        MotdPUHeight = CInt(cv(ConfigID.MotdPUHeight))
        MotdPUScroll = cv(ConfigID.MotdPUScroll)
        MotdReset = cv(ConfigID.MotdReset)
        MotdResetMd5 = cv(ConfigID.MotdResetMd5)
        MotdResetHeight = CInt(cv(ConfigID.MotdResetHeight))
        MotdResetScroll = cv(ConfigID.MotdResetScroll)
        MotdResetExpiredMd5 = cv(ConfigID.MotdResetExpiredMd5)
        MotdResetExpiredHeight = CInt(cv(ConfigID.MotdResetExpiredHeight))
        MotdResetExpiredScroll = cv(ConfigID.MotdResetExpiredScroll)
        MotdSQ = cv(ConfigID.MotdSQ)
        MotdSQMd5 = cv(ConfigID.MotdSQMd5)
        MotdSQHeight = CInt(cv(ConfigID.MotdSQHeight))
        MotdSQScroll = cv(ConfigID.MotdSQScroll)
        MotdTFQ = cv(ConfigID.MotdTFQ)
        MotdTFQMd5 = cv(ConfigID.MotdTFQMd5)
        MotdTFQHeight = CInt(cv(ConfigID.MotdTFQHeight))
        MotdTFQScroll = cv(ConfigID.MotdTFQScroll)
        MotdUA = cv(ConfigID.MotdUA)
        MotdUAMd5 = cv(ConfigID.MotdUAMd5)
        MotdUAHeight = CInt(cv(ConfigID.MotdUAHeight))
        MotdUAScroll = cv(ConfigID.MotdUAScroll)
        MotdUD = cv(ConfigID.MotdUD)
        MotdUDMd5 = cv(ConfigID.MotdUDMd5)
        MotdUDHeight = CInt(cv(ConfigID.MotdUDHeight))
        MotdUDScroll = cv(ConfigID.MotdUDScroll)

        MPHdr = cv(ConfigID.MPHdr)
        MPHdrMd5 = cv(ConfigID.MPHdrMd5)
        MPHdrHeight = CInt(cv(ConfigID.MPHdrHeight))
        MPHdrScroll = cv(ConfigID.MPHdrScroll)
        MPFtr = cv(ConfigID.MPFtr)
        MPFtrMd5 = cv(ConfigID.MPFtrMd5)
        MPFtrHeight = CInt(cv(ConfigID.MPFtrHeight))
        MPFtrScroll = cv(ConfigID.MPFtrScroll)

        EmailUserAlertCc = cv(ConfigID.EmailUserAlertCc)
        EmailUserAlertBcc = cv(ConfigID.EmailUserAlertBcc)
        SuppressLckOutAlert = CBool(cv(ConfigID.SuppressLckOutAlert))
        SuppressLogin1Alert = CBool(cv(ConfigID.SuppressLogin1Alert))
        SuppressQAccAlert = CBool(cv(ConfigID.SuppressQAccAlert))
        SuppressQFailAlert = CBool(cv(ConfigID.SuppressQFailAlert))
        SuppressQPassAlert = CBool(cv(ConfigID.SuppressQPassAlert))
        EmailSepChrs = cv(ConfigID.EmailSepChrs).ToCharArray
        EmailRegex = cv(ConfigID.EmailRegex)
        EmailSmtpHost = cv(ConfigID.EmailSmtpHost)
        EmailSmtpPort = CInt(cv(ConfigID.EmailSmtpPort))
        ' CInt runs first and then CType to the enum, so the row must hold the member's number,
        ' not its name.
        EmailSmtpSendOptions = CType(CInt(cv(ConfigID.EmailSmtpSendOptions)), MailKit.Security.SecureSocketOptions)
        EmailSmtpFrom = cv(ConfigID.EmailSmtpFrom)
        EmailSmtpUserName = cv(ConfigID.EmailSmtpUserName)
        EmailSmtpPassword = cv(ConfigID.EmailSmtpPassword)

        L4SmtpTo = cv(ConfigID.L4SmtpTo)
        L4SmtpCC = cv(ConfigID.L4SmtpCC)
        L4SmtpBcc = cv(ConfigID.L4SmtpBcc)

        ' This is read before the domain list below is rebuilt, and nothing here checks that the
        ' position exists in that list.
        DefaultDomainID = CInt(cv(ConfigID.DefaultDomainID))
        DomSepChrs = cv(ConfigID.DomSepChrs).ToCharArray

        MinQuestions = CInt(cv(ConfigID.MinQuestions))
        MaxQuestions = CInt(cv(ConfigID.MaxQuestions))
        MinAnswers = CInt(cv(ConfigID.MinAnswers))
        AllowHints = CBool(cv(ConfigID.AllowHints))
        AllowCustomQuestions = CBool(cv(ConfigID.AllowCustomQuestions))

        CentralServer = cv(ConfigID.CentralServer)
        CentralServerPort = CInt(cv(ConfigID.CentralServerPort))
        SessionTimeoutMins = CInt(cv(ConfigID.SessionTimeoutMins))
        UsernameValidationRegex = cv(ConfigID.UsernameValidationRegex)
        WebpagesHTTPSRoot = cv(ConfigID.WebpagesHTTPSRoot)
        AccountWarningDisplay = CType(CInt(cv(ConfigID.AccountWarningDisplay)), WarningDisplay)
        SessionWarningDisplay = CType(CInt(cv(ConfigID.SessionWarningDisplay)), WarningDisplay)

        '    BData: Int32 slots named by Gbl.dlDom (4 bytes each, byte lengths of the texts among them),
        '    then from slot Server on the texts in UTF-16LE: server, container, user name, password
        DomListActive.Clear()
        ' ToList runs the query once, before the loop sets properties on each entity, and the
        ' DisplayOrder sort fixes the 1-based positions that DefaultDomainID refers to.
        For Each dm As Domain In db.Domains.Where(Function(d) Not d.Disabled).OrderBy(Function(d) d.DisplayOrder).ToList
            ' Slot i is the Int32 in bytes 4*i to 4*i+3, in the byte order BitConverter uses on
            ' this machine; for example, slot 2 is bytes 8 to 11.
            Dim slot = Function(i As Gbl.dlDom) BitConverter.ToInt32(dm.BData, 4 * i)
            ' CUShort throws OverflowException for a slot below 0 or above 65535, and that stops
            ' the load.
            dm.ContextType = CUShort(slot(Gbl.dlDom.ContextType))
            dm.ContextOptions = CUShort(slot(Gbl.dlDom.ContextOpt))
            dm.Port = CUShort(slot(Gbl.dlDom.Port))
            ' The texts begin at the byte offset of slot Server itself, so p starts there, and the
            ' texts follow one another with no separator.
            Dim p As Integer = 4 * Gbl.dlDom.Server
            ' The lengths count bytes, two per UTF-16 code unit, so a 3-character server name has
            ' LenServer 6 and occupies bytes p to p+5.
            dm.Server = Text.Encoding.Unicode.GetString(dm.BData, p, slot(Gbl.dlDom.LenServer))
            ' Advancing p by each byte length places the next text directly after the previous
            ' one.
            p += slot(Gbl.dlDom.LenServer)
            dm.ContainerDN = Text.Encoding.Unicode.GetString(dm.BData, p, slot(Gbl.dlDom.LenCont))
            p += slot(Gbl.dlDom.LenCont)
            dm.Username = Text.Encoding.Unicode.GetString(dm.BData, p, slot(Gbl.dlDom.LenUN))
            p += slot(Gbl.dlDom.LenUN)
            ' The password is the last text, so p is not moved after it, and GetString throws if
            ' any length runs past the end of BData.
            dm.Password = Text.Encoding.Unicode.GetString(dm.BData, p, slot(Gbl.dlDom.LenPW))
            DomListActive.Add(dm)
        Next

        ' The questions use the same filter and order as the domains: enabled rows sorted by
        ' DisplayOrder.
        CQuestsActive = db.CannedQuestions.Where(Function(c) Not c.Disabled).OrderBy(Function(c) c.DisplayOrder).ToList

        '    GetSettingsEmails adds to EmailStrDict, so a second load starts from an empty one
        EmailStrDict.Clear()
        ' An empty or whitespace return means no error, while anything else is only logged below,
        ' and the load goes on with whatever entries were added.
        Dim emErr As String = Gbl.GetSettingsEmails(db)
        If Not String.IsNullOrWhiteSpace(emErr) Then
            mLog4.Log4.Error("LoadFromDatabase: " & emErr)
        End If

        Gbl.GetDBEnabledUsers(db)

        '    no custom header/footer image is configured: .png copies without an MD5
        For i As Integer = 0 To 9
            ' The loop runs for indexes 0 to 9, so SSPR_MPHdrs and SSPR_MPFtrs must each hold at
            ' least ten entries.
            Gbl.SSPR_MPHdrs(i).CustomFilename = String.Empty
            Gbl.SSPR_MPHdrs(i).CustomFilenameMd5 = String.Empty
            ' Gbl.SSPR_MPHdrImgFmt receives i as argument {0}, giving one file name per index.
            Gbl.SSPR_MPHdrs(i).SecuredFilename = String.Format(Gbl.SSPR_MPHdrImgFmt, i)
            Gbl.SSPR_MPFtrs(i).CustomFilename = String.Empty
            Gbl.SSPR_MPFtrs(i).CustomFilenameMd5 = String.Empty
            Gbl.SSPR_MPFtrs(i).SecuredFilename = String.Format(Gbl.SSPR_MPFtrImgFmt, i)
        Next

        '    no licence is configured and none ships
        SetLicense(License.CreateExpiredTrialLicense(String.Empty))
    End Sub

End Class
