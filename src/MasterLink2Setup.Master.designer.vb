Option Strict On
Option Explicit On


Partial Public Class MasterLink2Setup

    '''<summary>
    '''cph2SHead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2SHead As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''pnlReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlReset As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblWelcome3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWelcome3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''hlSetup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlSetup As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''cph2SForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2SForm As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
