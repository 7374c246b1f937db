''' <summary>
''' Identifies the settings held in table Config: a row's ID is the CInt of its ConfigID.
''' Every AppConfig setting has a member of the same name; the L4* members tune log4net (mLog4).
''' </summary>
Public Class ConfigIDs

    ''' <summary>
    ''' Name of this site instance; passed to Crypto.GetMasterKeys.
    ''' </summary>
    Public Shared InstanceName As String

    ''' <summary>
    ''' The member values are the row IDs that CfgCvtStr matches with CInt(id), so renumbering a
    ''' member makes its lookup miss the existing row and return Nothing. New members need an unused
    ''' value; the blocks are spaced so each group has room to grow.
    ''' </summary>
    Public Enum ConfigID As Integer
        LicUserWarnThreshold = 1
        LicMPMD5 = 2
        LicMPMD5c = 3
        LicRel = 4

        ''' <summary>
        ''' Lockout settings sit at 20 to 34, between the licence block (1 to 4) and the message
        ''' block that starts at 100.
        ''' </summary>
        LkoutResetSQFail = 20
        LkoutResetUnFail = 21
        LkoutResetSessDuration = 22
        LkoutResetUserDuration = 23
        LkoutResetUserWindow = 24
        LkoutResetShowRemainThreshold = 25
        LkoutResetSessShowUntil = 26
        LkoutResetUserShowUntil = 27
        LkoutSetupUnFail = 28
        LkoutSetupSessDuration = 29
        LkoutSetupUserDuration = 30
        LkoutSetupSessWindow = 31
        LkoutSetupShowRemainThreshold = 32
        LkoutSetupSessShowUntil = 33
        LkoutSetupUserShowUntil = 34

        ''' <summary>
        ''' Each message has consecutive Md5, Height and Scroll members. All but MotdResetExpired
        ''' also have a text member just before them, so a group's members differ by one.
        ''' </summary>
        MotdAU = 100
        MotdAUMd5 = 101
        MotdAUHeight = 102
        MotdAUScroll = 103
        MotdEnrol = 104
        MotdEnrolMd5 = 105
        MotdEnrolHeight = 106
        MotdEnrolScroll = 107
        MotdHttps = 108
        MotdHttpsMd5 = 109
        MotdHttpsHeight = 110
        MotdHttpsScroll = 111
        MotdIS = 112
        MotdISMd5 = 113
        MotdISHeight = 114
        MotdISScroll = 115
        MotdLExc = 116
        MotdLExcMd5 = 117
        MotdLExcHeight = 118
        MotdLExcScroll = 119
        MotdLExp = 120
        MotdLExpMd5 = 121
        MotdLExpHeight = 122
        MotdLExpScroll = 123
        MotdLSR = 124
        MotdLSRMd5 = 125
        MotdLSRHeight = 126
        MotdLSRScroll = 127
        MotdLSS = 128
        MotdLSSMd5 = 129
        MotdLSSHeight = 130
        MotdLSSScroll = 131
        MotdLUR = 132
        MotdLURMd5 = 133
        MotdLURHeight = 134
        MotdLURScroll = 135
        MotdLUS = 136
        MotdLUSMd5 = 137
        MotdLUSHeight = 138
        MotdLUSScroll = 139
        MotdLogin1 = 140
        MotdLogin1Md5 = 141
        MotdLogin1Height = 142
        MotdLogin1Scroll = 143
        MotdLogout = 144
        MotdLogoutMd5 = 145
        MotdLogoutHeight = 146
        MotdLogoutScroll = 147
        MotdNE = 148
        MotdNEMd5 = 149
        MotdNEHeight = 150
        MotdNEScroll = 151
        MotdNP = 152
        MotdNPMd5 = 153
        MotdNPHeight = 154
        MotdNPScroll = 155
        MotdPU = 156
        MotdPUMd5 = 157
        MotdPUHeight = 158
        MotdPUScroll = 159
        MotdReset = 160
        MotdResetMd5 = 161
        MotdResetHeight = 162
        MotdResetScroll = 163
        MotdResetExpiredMd5 = 164
        MotdResetExpiredHeight = 165
        MotdResetExpiredScroll = 166
        MotdSQ = 167
        MotdSQMd5 = 168
        MotdSQHeight = 169
        MotdSQScroll = 170
        MotdTFQ = 171
        MotdTFQMd5 = 172
        MotdTFQHeight = 173
        MotdTFQScroll = 174
        MotdUA = 175
        MotdUAMd5 = 176
        MotdUAHeight = 177
        MotdUAScroll = 178
        MotdUD = 179
        MotdUDMd5 = 180
        MotdUDHeight = 181
        MotdUDScroll = 182

        ''' <summary>
        ''' The AppConfig members of the same names feed GetStdHdrFtrImgs. A blank MPHdrMd5 or
        ''' MPFtrMd5 skips loading that include file, and a height of zero or less keeps the iframe
        ''' height from the markup.
        ''' </summary>
        MPHdr = 300
        MPHdrMd5 = 301
        MPHdrHeight = 302
        MPHdrScroll = 303
        MPFtr = 304
        MPFtrMd5 = 305
        MPFtrHeight = 306
        MPFtrScroll = 307

        ''' <summary>
        ''' Settings for alert email and SMTP delivery.
        ''' </summary>
        EmailUserAlertCc = 400
        EmailUserAlertBcc = 401
        SuppressLckOutAlert = 402
        SuppressLogin1Alert = 403
        SuppressQAccAlert = 404
        SuppressQFailAlert = 405
        SuppressQPassAlert = 406
        EmailSepChrs = 407
        EmailRegex = 408
        EmailSmtpHost = 409
        EmailSmtpPort = 410
        EmailSmtpSendOptions = 411
        EmailSmtpFrom = 412
        EmailSmtpUserName = 413
        EmailSmtpPassword = 414

        ''' <summary>
        ''' Settings for log4net's SMTP, rolling file and event log outputs.
        ''' </summary>
        L4SmtpTo = 500
        L4SmtpCC = 501
        L4SmtpBcc = 502
        L4DatePattern = 503
        L4File = 504
        L4MaxFileSize = 505
        L4MaxSizeRollBackups = 506
        L4RollingFileThresholdWeb = 507
        L4SmtpAuthentication = 508
        L4SmtpBufferSize = 509
        L4SmtpEnableSsl = 510
        L4SmtpFrom = 511
        L4SmtpPassword = 512
        L4SmtpPort = 513
        L4SmtpPriority = 514
        L4SmtpReplyTo = 515
        L4SmtpHost = 516
        L4SmtpSubject = 517
        L4SmtpUsername = 518
        L4SmtpThresholdWeb = 519
        L4EventApplicationName = 520
        L4EventLogName = 521
        L4EventLogThresholdWeb = 522

        ''' <summary>
        ''' Domain defaults and domain separators, then question and answer limits, then site-wide
        ''' settings.
        ''' </summary>
        DefaultDomainID = 600
        DomSepChrs = 601

        MinQuestions = 700
        MaxQuestions = 701
        MinAnswers = 702
        AllowHints = 703
        AllowCustomQuestions = 704

        CentralServer = 800
        CentralServerPort = 801
        SessionTimeoutMins = 802
        UsernameValidationRegex = 803
        WebpagesHTTPSRoot = 804
        AccountWarningDisplay = 805
        SessionWarningDisplay = 806
    End Enum

    ''' <summary>
    ''' The value of setting id as text, or Nothing when cfgs holds no row for it (or the row has no value).
    ''' BValue is read by DType: "Int32" and "Int64" are little-endian binary integers, "Boolean" one byte
    ''' (0 = False); any other DType, "String" among them, is UTF-8 text.
    ''' </summary>
    Public Shared Function CfgCvtStr(id As ConfigID, cfgs As List(Of Config)) As String
        ' If several rows share an ID, the first one in list order wins. A Nothing list throws
        ' here rather than returning Nothing.
        Dim cfg As Config = cfgs.FirstOrDefault(Function(c) c.ID = CInt(id))
        If IsNothing(cfg) OrElse IsNothing(cfg.BValue) Then
            Return Nothing
        End If
        ' The DType match is case-sensitive, so "int32" falls to Case Else and its bytes are read
        ' as UTF-8 text.
        Select Case cfg.DType
            Case "Int32"
                ' Reads only the first four bytes, so extra bytes are ignored and fewer than four
                ' throw. For example, bytes 2C 01 00 00 give 300, returned as "300".
                Return BitConverter.ToInt32(cfg.BValue, 0).ToString
            Case "Int64"
                ' Likewise needs at least eight bytes; anything after them is ignored.
                Return BitConverter.ToInt64(cfg.BValue, 0).ToString
            Case "Boolean"
                ' Only the first byte counts: 0 gives "False" and any other value gives "True". An
                ' empty array throws here.
                Return (cfg.BValue(0) <> 0).ToString
            Case Else
                ' For example, the bytes 32 35 decode to "25". An empty array returns an empty
                ' string, not Nothing.
                Return System.Text.Encoding.UTF8.GetString(cfg.BValue)
        End Select
    End Function

End Class
