Imports System.Web.UI.WebControls

''' <summary>
''' Outage page: signs out, sets the Unavailable state and shows its message.
''' </summary>
Public Class Unavailable
    Inherits System.Web.UI.Page

    '''<summary>
    '''ifrmMotd control.
    '''</summary>
    Protected WithEvents ifrmMotd As Global.System.Web.UI.HtmlControls.HtmlIframe

    '''<summary>
    '''pnlMotd control.
    '''</summary>
    Protected WithEvents pnlMotd As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblWelcome1 control.
    '''</summary>
    Protected WithEvents lblWelcome1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblWelcome2 control.
    '''</summary>
    Protected WithEvents lblWelcome2 As Global.System.Web.UI.WebControls.Label

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Await DoPageLoad()

    End Sub

    ''' <summary>
    ''' Logs by page title so the log shows which page finished pre-rendering.
    ''' </summary>
    Private Sub Unavailable_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        mLog4.Log4.Debug(Me.Title & " PreRenderComplete")
    End Sub

    Private Async Function DoPageLoad() As Task
        ' Before we do anything else, see if this page is displayed as a result of a HTTP POST
        Dim blnIsPostBack As Boolean = Me.IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)

        mLog4.Log4.Debug("Doing FormsAuthentication.SignOut")
        ' Sign out before anything else, so the forms ticket is cleared however the user reached
        ' this page.
        System.Web.Security.FormsAuthentication.SignOut()

        ' Say nobody ever see this page in their browser's history
        Gbl.NoBrowserCaching(Request, Response)

        Dim prevSessionState As Integer
        Integer.TryParse(Session("SessionState"), prevSessionState)
        ' Overwrites any earlier state, so later requests in this session see Unavailable.
        Session("SessionState") = Gbl.SessionStates.Unavailable

        ' Build name of ASPX page containing the MOTD
        Dim sAspxPage As String = "Message_Unavailable_secured.html"
        Dim sMotdPath As String = AppConfig.MotdUA
        If Not String.IsNullOrWhiteSpace(sMotdPath) Then     ' Use same file extension as MOTD file, not .html
            ' For example, an MOTD file ending .aspx changes the page name to
            ' Message_Unavailable_secured.aspx. A blank MotdUA keeps .html.
            sAspxPage = IO.Path.ChangeExtension(sAspxPage, IO.Path.GetExtension(sMotdPath))
        End If

        Dim tskMotd As Task = Gbl.GetMotdAsync(Server.MapPath("~/" & sAspxPage), pnlMotd, AppConfig.MotdUAMd5, AppConfig.MotdUAHeight, AppConfig.MotdUAScroll, ifrmMotd, sAspxPage, Request)

        ' The MOTD finishes before the header and footer start, so the two never run at once.
        Await tskMotd

        ' Then add standard header and footer images
        Dim tskHdrFtr As Task = Gbl.GetStdHdrFtrImgs(Master.Master, Server, Request)

        Await tskHdrFtr

    End Function    ' DoPageLoad

End Class
