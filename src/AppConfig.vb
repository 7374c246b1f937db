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
        None = 0
        MergedWithInstructions = 1
    End Enum

    ''' <summary>
    ''' Number of non-e-mail strings that udpGetEmailSettings returns; the size of EmailStrings.
    ''' </summary>
    Public Const NumNonEmailStrings As Integer = 10

    '    licence
    Public Shared LicTerm As Date
    Public Shared LicUsers As Integer
    Public Shared LicDBCnt As Integer
    Public Shared LicUserWarnThreshold As Integer
    Public Shared LicTo As String = String.Empty
    Public Shared LicMPMD5 As String
    Public Shared LicMPMD5c As String
    Public Shared LicRel As String

    '    lockouts: durations and windows in minutes, the others counts
    Public Shared LkoutResetSQFail As Integer
    Public Shared LkoutResetUnFail As Integer
    Public Shared LkoutResetSessDuration As Integer
    Public Shared LkoutResetUserDuration As Integer
    Public Shared LkoutResetUserWindow As Integer
    Public Shared LkoutResetShowRemainThreshold As Integer
    Public Shared LkoutResetSessShowUntil As Boolean
    Public Shared LkoutResetUserShowUntil As Boolean
    Public Shared LkoutSetupUnFail As Integer
    Public Shared LkoutSetupSessDuration As Integer
    Public Shared LkoutSetupUserDuration As Integer
    Public Shared LkoutSetupSessWindow As Integer
    Public Shared LkoutSetupShowRemainThreshold As Integer
    Public Shared LkoutSetupSessShowUntil As Boolean
    Public Shared LkoutSetupUserShowUntil As Boolean

    '    messages of the day: file name (its extension is used), Base64 MD5 of the text, iframe height and scrolling
    Public Shared MotdAU As String
    Public Shared MotdAUMd5 As String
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
    Public Shared SuppressLckOutAlert As Boolean
    Public Shared SuppressLogin1Alert As Boolean
    Public Shared SuppressQAccAlert As Boolean
    Public Shared SuppressQFailAlert As Boolean
    Public Shared SuppressQPassAlert As Boolean
    Public Shared EmailSepChrs As Char() = {","c, ";"c}
    Public Shared EmailRegex As String
    Public Shared EmailStrDict As New Dictionary(Of String, String())
    Public Shared EmailStrings As String() = New String(NumNonEmailStrings - 1) {}

    '    SMTP for Email.SendMail
    Public Shared EmailSmtpHost As String
    Public Shared EmailSmtpPort As Integer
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
    Public Shared DefaultDomainID As Integer
    Public Shared DomSepChrs As Char() = {"\"c}

    '    questions
    Public Shared MinQuestions As Integer
    Public Shared MaxQuestions As Integer
    Public Shared MinAnswers As Integer
    Public Shared AllowHints As Boolean
    Public Shared AllowCustomQuestions As Boolean
    Public Shared CQuestsActive As New List(Of CannedQuestion)

    '    misc
    Public Shared CentralServer As String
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
    Public Shared Sub SetLicense(lic As License)
        LicTo = lic.LicensedTo
        LicTerm = If(lic.Termination, Date.MaxValue)
        LicUsers = lic.Users
    End Sub

End Class
