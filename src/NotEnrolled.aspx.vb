Imports System.Web.UI

Public Class NotEnrolled
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Marks the session NotEnrolled, so a later reload of a page that checks SessionState sees
    ''' that state, then shows the message and sets focus on Try Again.
    ''' </summary>
    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Gbl.NoBrowserCaching(Request, Response) ' because no recent callcentralserver response

        ' should only be targeted to by Server.Transfer
        Session("SessionState") = Gbl.SessionStates.NotEnrolled ' is only bookmark in case page is reloaded later ==> backwards link

        ' Display MOTD
        Dim motdpath As String = "Message_Not-Enrolled_secured.html" ' will be different file each time
        ' also see file in Default_aspx_vb where motd path is defined, could make it a system variable
        ' md5 will be reset any time the file changes

        Dim motdpage As String = AppConfig.MotdNE
        If Not String.IsNullOrWhiteSpace(motdpage) Then
            ' Only the extension comes from the configured page; the file name stays fixed.
            motdpath = IO.Path.ChangeExtension(motdpath, IO.Path.GetExtension(motdpage))
        End If
        Await Gbl.GetMotdAsync(Server.MapPath($"~/{motdpath}"), Me.pnlMotd,
            AppConfig.MotdNEMd5, AppConfig.MotdNEHeight, AppConfig.MotdNEScroll, ifrmMotd, motdpath, Request)

        ' get standard Header and Footer
        Await Gbl.GetStdHdrFtrImgs(Me.Master.Master, Server, Request)
        btnTryAgain.Focus()
    End Sub

End Class
