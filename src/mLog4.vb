' Sets up log4net for the web application. It derives a logger name from the application's virtual
' path and optionally loads an XML configuration file. It then overrides settings on three
' appenders, found by name, using values from a Config list and AppConfig. The Log4 logger is
' bound to LoggerName when the module is first used. ConfigureLog4Net must run before appenders
' carry the overridden settings, and it sets Log4Configured when done.
Imports System.Web
Imports log4net
Imports log4net.Repository.Hierarchy
Imports log4net.Appender
Imports log4net.Config
Imports System.IO
Imports System.Reflection
Imports System.Net.Mail
Imports sDiag = System.Diagnostics

Public Module mLog4
  ''' <summary>
  ''' Evaluated once when the module first initializes, so the logger name is fixed from then on.
  ''' </summary>
  Public ReadOnly Log4 As ILog = LogManager.GetLogger(LoggerName)

  Private _loggerName As String
  ''' <summary>
  ''' Used while initializing Log4Net to set logger configuration in the web.config 
  ''' rather then necessitating another file to configure it separately.
  ''' </summary>
  Public ReadOnly Property LoggerName As String
    Get
      ' Computed on first read and then cached in _loggerName.
      If String.IsNullOrWhiteSpace(_loggerName) Then
        Const _dotSlashSSPR As String = "/SSPR"
        Dim virtualPath As String = _dotSlashSSPR
        Dim pth As String = HttpRuntime.AppDomainAppVirtualPath
        ' Example: a site at the root "/" falls back to "/SSPR", giving "SSPR"; a path of
        ' "/Portal" gives "Portal".
        If Not String.Equals(pth, "/", StringComparison.OrdinalIgnoreCase) Then virtualPath = pth
        Dim lgNam As String = virtualPath.Substring(1)
        If Not String.IsNullOrWhiteSpace(lgNam) Then _loggerName = lgNam
        ' Used when the path yields only whitespace after the leading slash.
        If String.IsNullOrWhiteSpace(_loggerName) Then _loggerName = MethodBase.GetCurrentMethod().DeclaringType.ToString
      End If
      Return _loggerName
    End Get
  End Property
  ''' <summary>
  ''' IF user specifies an XML configuration file it gets used KISS and recommended. It has proven less confusing to avoid
  ''' reliance on code to manage Appenders, settings, and thresholds programmatically. But the code support is provided.
  ''' </summary>
  Public Sub ConfigureLog4Net(cfgs As List(Of Config), log4ConfigFile As String, appName As String, EL1 As sDiag.EventLog)
    ' Without the file, no XML is loaded and only appenders already in the repository are
    ' adjusted.
    If File.Exists(log4ConfigFile) Then
      If EL1 IsNot Nothing Then EL1.WriteEntry("Parse log4net config")
      Try
        XmlConfigurator.Configure(New FileInfo(log4ConfigFile))
      Catch ex As Exception
        ' A parse failure is reported to the event log only, and configuration continues with the
        ' repository as it stands.
        If EL1 IsNot Nothing Then EL1.WriteEntry("Exception parsing Log4Net config", sDiag.EventLogEntryType.Error)
      End Try
    End If
    Dim h As Hierarchy = CType(LogManager.GetRepository, Hierarchy)
    Dim apndrs As IAppender() = h.GetAppenders()
    Dim ev1 As IAppender
    Dim v As String

    For Each ev1 In apndrs
      Dim otype As Type = ev1.GetType
      ' The exact type and the name in the constants below must both match; other appenders are
      ' left as the XML defines them.
      If otype = GetType(RollingFileAppender) AndAlso ev1.Name = SSPRl4n_RollingFileAppender Then
        Dim fp As RollingFileAppender = DirectCast(ev1, RollingFileAppender)
        If EL1 IsNot Nothing Then EL1.WriteEntry("Configuring log4net RollingFileAppender")
        ' Keeps the file extension at the end of rolled file names, so date and roll suffixes go
        ' before it.
        fp.PreserveLogFileNameExtension = True
        ' Each setting is overridden only when the config value is non-blank and, where numeric or
        ' Boolean, parses; otherwise the XML value stays.
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4DatePattern, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.DatePattern = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4File, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.File = v
        Dim i64 As Int64
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4MaxFileSize, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso Int64.TryParse(v, i64) Then fp.MaxFileSize = i64
        Dim i32 As Int32
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4MaxSizeRollBackups, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso Int32.TryParse(v, i32) Then fp.MaxSizeRollBackups = i32
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4RollingFileThresholdWeb, cfgs)
        ' Defaults to Info when no threshold is configured.
        If String.IsNullOrWhiteSpace(v) Then v = "Info"
        fp.Threshold = h.LevelMap(v)
        ' Activation is needed for the changed properties to take effect on the running appender.
        fp.ActivateOptions()
      ElseIf otype = GetType(SmtpAppender) AndAlso ev1.Name = SSPRl4n_SmtpAppender Then
        Dim fp As SmtpAppender = DirectCast(ev1, SmtpAppender)
        If EL1 IsNot Nothing Then EL1.WriteEntry("Configuring log4net SmtpAppender")
        ' Starts as Basic; only the exact strings "None" and "NTLM" change it, and any other value
        ' keeps Basic.
        fp.Authentication = SmtpAppender.SmtpAuthentication.Basic
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpAuthentication, cfgs)
        If Not String.IsNullOrWhiteSpace(v) Then
          Select Case v
            Case "None" : fp.Authentication = SmtpAppender.SmtpAuthentication.None
            Case "NTLM" : fp.Authentication = SmtpAppender.SmtpAuthentication.Ntlm
          End Select
        End If
        ' Bcc, Cc and To come from AppConfig, not from the cfgs list.
        v = AppConfig.L4SmtpBcc : If Not String.IsNullOrWhiteSpace(v) Then fp.Bcc = v
        Dim i32 As Int32
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpBufferSize, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso Int32.TryParse(v, i32) Then fp.BufferSize = i32
        v = AppConfig.L4SmtpCC : If Not String.IsNullOrWhiteSpace(v) Then fp.Cc = v
        Dim bool1 As Boolean
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpEnableSsl, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso Boolean.TryParse(v, bool1) Then fp.EnableSsl = bool1
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpFrom, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.From = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpPassword, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.Password = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpPort, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso Int32.TryParse(v, i32) Then fp.Port = i32
        Dim mp As MailPriority
        ' The value must be a MailPriority member name, such as High.
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpPriority, cfgs) : If Not String.IsNullOrWhiteSpace(v) AndAlso [Enum].TryParse(v, mp) Then fp.Priority = mp
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpReplyTo, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.ReplyTo = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpHost, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.SmtpHost = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpSubject, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.Subject = v
        v = AppConfig.L4SmtpTo : If Not String.IsNullOrWhiteSpace(v) Then fp.To = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpUsername, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.Username = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4SmtpThresholdWeb, cfgs)
        ' Mail and event log appenders default to Warn.
        If String.IsNullOrWhiteSpace(v) Then v = "Warn"
        fp.Threshold = h.LevelMap(v)
        fp.ActivateOptions()
      ElseIf otype = GetType(EventLogAppender) AndAlso ev1.Name = SSPRl4n_EventLogAppender Then
        Dim fp As EventLogAppender = DirectCast(ev1, EventLogAppender)
        If EL1 IsNot Nothing Then EL1.WriteEntry("Configuring log4net EventLogAppender")
        If Not String.IsNullOrWhiteSpace(appName) Then fp.ApplicationName = appName
        ' A configured application name takes precedence over appName, because it is assigned
        ' second.
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4EventApplicationName, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.ApplicationName = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4EventLogName, cfgs) : If Not String.IsNullOrWhiteSpace(v) Then fp.LogName = v
        v = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.L4EventLogThresholdWeb, cfgs)
        If String.IsNullOrWhiteSpace(v) Then v = "Warn"
        fp.Threshold = h.LevelMap(v)
        fp.ActivateOptions()
      End If
    Next
    ' Set even when the XML file is missing or fails to parse.
    Log4Configured = True
    Log4.Info("Log4net configured")
  End Sub
  Public Enum L4Level
    Debug
    Info
    Warn
    [Error]
    Fatal
  End Enum
  Public Log4Configured As Boolean
  ''' <summary>
  ''' These names must match appender names in the XML for the overrides above to apply.
  ''' </summary>
  Friend Const SSPRl4n_RollingFileAppender As String = "SSPRRollingFileAppender"
  Friend Const SSPRl4n_SmtpAppender As String = "SSPRSmtpAppender"
  Friend Const SSPRl4n_EventLogAppender As String = "SSPREventLogAppender"
End Module
