Imports System.Web.UI

Partial Public Class PasswordUpdated
    Inherits Page
    Private Async Function pg_Load(sender As Object, e As EventArgs) As Task
        Gbl.NoBrowserCaching(Request, Response)
        Session("SessionState") = Gbl.SessionStates.PasswordUpdated
        Dim pfn As String = "Message_Password-Updated_secured.html"
        Dim mn As String = AppConfig.MotdPU
        ' The page file keeps its base name but takes the extension of the configured notice
        ' setting, so a ".txt" setting serves "Message_Password-Updated_secured.txt".
        If Not String.IsNullOrWhiteSpace(mn) Then pfn = IO.Path.ChangeExtension(pfn, IO.Path.GetExtension(mn))
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & pfn), pnlMotd, AppConfig.MotdPUMd5, AppConfig.MotdPUHeight, AppConfig.MotdPUScroll, ifrmMotd, pfn, Request)
        Await Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)
    End Function
End Class
