Imports System.IO, System.Net, System.Net.Mail, System.Security.Cryptography, System.Text, System.Web, System.Web.Security, System.Web.UI, System.Web.UI.WebControls, System.DirectoryServices, System.DirectoryServices.AccountManagement

Partial Public Class SessionExpired
    Inherits System.Web.UI.Page

    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim motd As String

        ' The expired state is written before anything else, so it is recorded even if the MOTD or
        ' header load fails.
        Me.Session("SessionState") = Gbl.SessionStates.SessionExpired
        Dim strJavaScript As String = "alert('Your Password-Reset session has expired')"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", strJavaScript, True)

        Gbl.NoBrowserCaching(Request, Response)

        'MOTD
        motd = "Message_Reset_Expired_secured.html"
        ' The file extension follows MotdLogout, while the hash, height and scroll come from the
        ' MotdResetExpired settings.
        Dim lClnt = AppConfig.MotdLogout
        If Not String.IsNullOrWhiteSpace(lClnt) Then
            motd = Path.ChangeExtension(motd, Path.GetExtension(lClnt))
        End If
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & motd), Me.pnlMotd, AppConfig.MotdResetExpiredMd5,
            AppConfig.MotdResetExpiredHeight, AppConfig.MotdResetExpiredScroll, Me.ifrmMotd, motd, Request)

        Await Gbl.GetStdHdrFtrImgs(CType(Me.Master.Master, MasterPage), Server, Request)

        Exit Sub

    End Sub

End Class
