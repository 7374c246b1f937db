' Page load for the improper-sequence notice: it disables browser caching, records
' ImproperSequence as the session state, then fills the message panel and the outer master's
' standard header, footer and images through Gbl helpers.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Web.UI

Partial Public Class ImproperSequence
    Inherits System.Web.UI.Page

    Protected Async Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim RequestHttpPost As Boolean
        '
        Dim prevState As Integer
        Dim tmpFilename As String
        '
        RequestHttpPost = IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Gbl.NoBrowserCaching(Request, Response)
        ' --------------------------
        ' prior state can be any or none
        Integer.TryParse(CStr(Session("SessionState")), prevState)
        '
        Session("SessionState") = Gbl.SessionStates.ImproperSequence
        tmpFilename = "Message_Improper-Sequence_secured.html"
        Dim motdSetting = AppConfig.MotdIS
        ' Only the extension of the MotdIS setting is used; for example, a setting ending in .txt
        ' makes the file Message_Improper-Sequence_secured.txt.
        If Not String.IsNullOrWhiteSpace(motdSetting) Then tmpFilename = System.IO.Path.ChangeExtension(tmpFilename, System.IO.Path.GetExtension(motdSetting))
        Await Gbl.GetMotdAsync(Server.MapPath("~/" & tmpFilename), pnlMotd, AppConfig.MotdISMd5, AppConfig.MotdISHeight, AppConfig.MotdISScroll, ifrmMotd, tmpFilename, Request)

        Await Gbl.GetStdHdrFtrImgs(DirectCast(Me.Master.Master, MasterPage), Server, Request)
    End Sub

End Class
