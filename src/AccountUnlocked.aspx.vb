Imports System.Web.UI
Imports System.IO

Public Class AccountUnlocked
    Inherits System.Web.UI.Page

#Region " Page Events "

    Private Async Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Gbl.NoBrowserCaching(Request, Response)
        ' Marks this user's session as having reached the account-unlocked stage.
        Session("SessionState") = Gbl.SessionStates.AccountUnlocked

        Dim strMotdFilePath = "Message_Account-Unlocked_secured.html"

        Dim strMotdExt As String = AppConfig.MotdAU
        ' Only the extension of the configured value is used, so a setting of "motd.md" gives
        ' "Message_Account-Unlocked_secured.md"; a blank setting keeps ".html".
        If Not String.IsNullOrWhiteSpace(strMotdExt) Then
            strMotdFilePath = Path.ChangeExtension(strMotdFilePath, Path.GetExtension(strMotdExt))
        End If

        ' The file is resolved under the application root, and its relative name is passed as
        ' well.
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & strMotdFilePath), pnlMotd, AppConfig.MotdAUMd5, AppConfig.MotdAUHeight, AppConfig.MotdAUScroll, ifrmMotd, strMotdFilePath, Request)

        Await Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)
    End Sub

#End Region

End Class
