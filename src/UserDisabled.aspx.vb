Option Strict On
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Public Class UserDisabled
    Inherits System.Web.UI.Page


    Protected Async Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Await DoPageLoad()

    End Sub
    ''' <summary>
    ''' The Handles clause, not the method name, binds this to this page's event.
    ''' </summary>
    Private Sub UserDisabled_PreRenderComplete(sender As Object, e As System.EventArgs) Handles Me.PreRenderComplete
        Log4.Debug(Title & " PreRenderComplete")

    End Sub

    Private Async Function DoPageLoad() As Task
        mLog4.Log4.Debug("Doing FormsAuthentication.SignOut")
        ' Sign out before anything else, so the forms ticket is cleared however the user reached
        ' this page.
        System.Web.Security.FormsAuthentication.SignOut()

        ' Say nobody ever see this page in their browser's history
        Gbl.NoBrowserCaching(Request, Response)

        Session("SessionState") = Gbl.SessionStates.UserDisabled

        ' Build name of ASPX page containing the message
        Dim sAspxPage As String = "Message_User-Disabled_secured.html"
        Dim sMotdPath As String = AppConfig.MotdUD
        If Not String.IsNullOrWhiteSpace(sMotdPath) Then     ' Use same file extension as MOTD file, not .html
            ' For example, an MOTD file ending .aspx changes the page name to
            ' Message_User-Disabled_secured.aspx. A blank MotdUD keeps .html.
            sAspxPage = IO.Path.ChangeExtension(sAspxPage, IO.Path.GetExtension(sMotdPath))
        End If

        Dim tskMotd As Task = Gbl.GetMotdAsync(Server.MapPath("~/" & sAspxPage), pnlMotd, AppConfig.MotdUDMd5, AppConfig.MotdUDHeight, AppConfig.MotdUDScroll, ifrmMotd, sAspxPage, Request)

        ' The MOTD finishes before the header and footer start, so the two never run at once.
        Await tskMotd

        ' Then add standard header and footer images
        Dim tskHdrFtr As Task = Gbl.GetStdHdrFtrImgs(CType(Master.Master, MasterPage), Server, Request)

        Await tskHdrFtr

    End Function   ' DoPageLoad

End Class
