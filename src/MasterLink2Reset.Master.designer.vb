Option Strict On
Option Explicit On


Partial Public Class MasterLink2Reset

    '''<summary>
    '''cph2RHead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2RHead As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''pnlReset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlReset As Global.System.Web.UI.WebControls.Panel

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
    '''cph2RForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph2RForm As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
