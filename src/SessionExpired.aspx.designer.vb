Option Strict On
Option Explicit On


Partial Public Class SessionExpired

    '''<summary>
    '''CSPdummy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CSPdummy As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''hdnSideChan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnSideChan As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ifrmMotd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ifrmMotd As Global.System.Web.UI.HtmlControls.HtmlIframe

    '''<summary>
    '''pnlMotd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMotd As Global.System.Web.UI.WebControls.Panel
End Class
