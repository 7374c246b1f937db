Imports System.Web.UI.WebControls

''' <summary>
''' Outage page with no page logic; it only logs when rendering is done.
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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

    ''' <summary>
    ''' Logs by page title so the log shows which page finished pre-rendering.
    ''' </summary>
    Private Sub Unavailable_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        mLog4.Log4.Debug(Me.Title & " PreRenderComplete")
    End Sub
End Class
