' Gbl and AppConfig keep shared state that several test classes change, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHost
    Private dbConfigured As Boolean

    ''' <summary>
    ''' Gives the test AppDomain the application path that the web host gives the site's
    ''' (mLog4 names its logger after it).
    ''' </summary>
    Sub Start()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    ''' <summary>
    ''' Points Gbl at the database that scripts/db-start.sh starts (port SSPR_DB_PORT, else 3307) and loads
    ''' AppConfig from its seed rows.
    ''' </summary>
    Sub StartDb()
        Start()
        '    Once Start has given the AppDomain a virtual path, Mono reads the config of a web application (none
        '    here), so the MySQL provider is set in code; EF takes it only before its first use.
        If Not dbConfigured Then
            Data.Entity.DbConfiguration.SetConfiguration(New MySql.Data.Entity.MySqlEFConfiguration())
            dbConfigured = True
        End If
        Dim port As String = Environment.GetEnvironmentVariable("SSPR_DB_PORT")
        If String.IsNullOrEmpty(port) Then port = "3307"
        Gbl.DB1EConnectionString = "metadata=res://*/Database1.csdl|res://*/Database1.ssdl|res://*/Database1.msl;provider=MySql.Data.MySqlClient;provider connection string=""server=127.0.0.1;port=" & port & ";database=sspr;user id=sspr;password=sspr-dev;Use Procedure Bodies=false;"""
        Using db As New Database1Entities(Gbl.DB1EConnectionString)
            AppConfig.LoadFromDatabase(db)
        End Using
    End Sub

    ''' <summary>
    ''' A user name not used before, so the tests pass again on the same database.
    ''' </summary>
    Function NewUserName() As String
        Return "t" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' A new account (user name not used before) in the directory stand-in's accounts file that the site and the
    ''' central-service stand-in read (SSPR_DIRECTORY_FILE, set by scripts/test.sh); its name.
    ''' </summary>
    Function NewAccount(pwd As String, locked As Boolean) As String
        Dim accountsFile As String = Environment.GetEnvironmentVariable("SSPR_DIRECTORY_FILE")
        Assert.False(String.IsNullOrEmpty(accountsFile), "SSPR_DIRECTORY_FILE is not set: run the tests with scripts/test.sh")
        Dim name As String = NewUserName()
        IO.File.AppendAllText(accountsFile, String.Join(vbTab, name, pwd, name & "@ssprtest.local", If(locked, "1", "0"), "0") & vbLf)
        Return name
    End Function
End Module
