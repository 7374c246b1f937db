' Gbl and AppConfig keep shared state that several test classes change, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHost
    ''' <summary>
    ''' Gives the test AppDomain the application path that the web host gives the site's
    ''' (mLog4 names its logger after it).
    ''' </summary>
    Sub Start()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub
End Module
