Imports System.IO
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Web.UI

''' <summary>
''' Application and request events of the site (Global.asax inherits this class).
''' </summary>
Public Class Global_asax
    Inherits HttpApplication

    ''' <summary>
    ''' Connection string, settings from the database, then log4net from App_Data/log4net.config and the Config rows.
    ''' The connection string is taken from web.config as it stands: there is no registry here holding another
    ''' database server or catalogue, so Gbl.FixConnString is not called.
    ''' </summary>
    Sub Application_Start(sender As Object, e As EventArgs)
        Gbl.DB1EConnectionString = WebConfigurationManager.ConnectionStrings("Database1Entities").ConnectionString
        Dim cfgs As List(Of Config)
        Using db As New Database1Entities(Gbl.DB1EConnectionString)
            AppConfig.LoadFromDatabase(db)
            cfgs = db.Configs.ToList
        End Using
        mLog4.ConfigureLog4Net(cfgs, Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "log4net.config"), Gbl.SSPR_EventSource, Nothing)
        Log4.Info("SSPR started, version " & Gbl.Version)
    End Sub

    ''' <summary>
    ''' Turns the forms ticket of a signed-in user back into the CustomPrincipal the secured pages read.
    ''' The ticket's Name is "DOMAIN\user"; its UserData is "domainID{TAB}UID{TAB}e-mail" (fields joined with
    ''' Gbl.UserDataSepChr), written by the sign-in page.
    ''' </summary>
    Sub Global_AcquireRequestState(sender As Object, e As EventArgs) Handles Me.AcquireRequestState
        If Context.User Is Nothing OrElse Not Context.User.Identity.IsAuthenticated Then Return
        Dim fid As FormsIdentity = TryCast(Context.User.Identity, FormsIdentity)
        If fid Is Nothing Then Return
        Dim ud As String() = fid.Ticket.UserData.Split(Gbl.UserDataSepChr, StringSplitOptions.None)
        If ud.Length < 3 Then Return
        Context.User = New CustomPrincipal(fid, CInt(ud(0)), CInt(ud(1)), ud(2))
    End Sub

    ''' <summary>
    ''' Gives each page request the synchronization context its Async Sub handlers need (stubs/PageSynchronizationContext.vb).
    ''' </summary>
    Sub Application_PreRequestHandlerExecute(sender As Object, e As EventArgs)
        Dim pg As Page = TryCast(Context.Handler, Page)
        If pg IsNot Nothing Then PageSynchronizationContext.Install(pg)
    End Sub

    ''' <summary>
    ''' Logs an unhandled exception and shows ErrorPage.aspx; a page that is not found is left to customErrors
    ''' (PageNotFound.aspx).
    ''' </summary>
    Sub Application_Error(sender As Object, e As EventArgs)
        Dim ex As Exception = Server.GetLastError
        Dim httpEx As HttpException = TryCast(ex, HttpException)
        If httpEx IsNot Nothing AndAlso httpEx.GetHttpCode = 404 Then Return
        Log4.Error("Unhandled exception for " & Request.Path, ex)
        Server.ClearError()
        Response.Redirect("~/ErrorPage.aspx", False)
    End Sub

End Class
