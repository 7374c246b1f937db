Imports System
Imports System.Data.Entity.Core
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Core.Objects
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.IO
Imports System.Web.UI.HtmlControls

Imports log4net

Partial Public Class SessionExpired
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Setting SessionExpired lets pages that check the sequence state see that the reset session
    ''' timed out.
    ''' </summary>
    Public Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Needed so that a timeout expiring on Password Reset page will go to a page with a properly set session state

        Session.Item("SessionState") = Gbl.SessionStates.SessionExpired

        'Added Below so no caching
        'Should no throw a warning in a loop
        Dim intError As String = "alert('Your Password-Reset session has expired')"
        ' Registration is keyed by this page type and "Info", so a second registration under that
        ' key in the same request is ignored.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", intError, True)
        NoBrowserCaching(Request, Response)
        Dim MOTD As String = "Message_Reset_Expired_secured.html"
        Dim motdin = AppConfig.MotdLogout
        If Not String.IsNullOrWhiteSpace(motdin) Then
            ' Only the extension of MotdLogout is used; the base name stays fixed.
            MOTD = Path.ChangeExtension(MOTD, IO.Path.GetExtension(motdin))
        End If
        Await GetMotdAsync(Server.MapPath("~/" & MOTD), pnlMotd, AppConfig.MotdResetExpiredMd5, AppConfig.MotdResetExpiredHeight, AppConfig.MotdResetExpiredScroll, ifrmMotd, MOTD, Request)
        ' Page header & Footer 
        Await GetStdHdrFtrImgs(CType(Master.Master, MasterPage), Server, Request)

    End Sub
End Class
