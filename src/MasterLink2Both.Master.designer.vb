Option Strict On
Option Explicit On


Partial Public Class MasterLink2Both

    '''<summary>
    '''cph2BHead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2BHead As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''pnlReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlReset As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlResetReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlResetReset As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReset As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''hlReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlReset As Global.System.Web.UI.WebControls.HyperLink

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
    '''cph2BForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2BForm As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
