' Page_Load only awaits pg_Load, which turns off browser caching, records PasswordUpdated as the
' session state, shows the message-of-the-day panel and iframe, then fills the standard header and
' footer from the grandparent master page.
Imports System.Web.UI

Public Class PasswordUpdated
    Inherits System.Web.UI.Page

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Await pg_Load(sender, e)
    End Sub

    Private Sub PasswordUpdated_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Log4.Debug(Me.Title & " PreRenderComplete")
    End Sub

    Private Async Function pg_Load(sender As Object, e As EventArgs) As Task
        Gbl.NoBrowserCaching(Request, Response)
        Session("SessionState") = Gbl.SessionStates.PasswordUpdated
        Dim pfn As String = "Message_Password-Updated_secured.html"
        Dim mn As String = AppConfig.MotdPU
        ' The file name keeps its stem but takes the extension of the AppConfig.MotdPU setting, so
        ' a setting ending in .htm gives Message_Password-Updated_secured.htm; a blank setting
        ' keeps .html.
        If Not String.IsNullOrWhiteSpace(mn) Then pfn = IO.Path.ChangeExtension(pfn, IO.Path.GetExtension(mn))
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & pfn), pnlMotd, AppConfig.MotdPUMd5, AppConfig.MotdPUHeight, AppConfig.MotdPUScroll, ifrmMotd, pfn, Request)
        Await Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)
    End Function
End Class
