''' <summary>
''' Master page whose only link, reset, is pointed at a secure Default.aspx URL built from the
''' current request.
''' </summary>
Public Class MasterLink2Reset
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Log4.Info("Reached MasterLink2Reset Page_Load for " & Request.Path)

        hlReset.NavigateUrl = MakeURLSecure("Default.aspx", Request.Url)
        Log4.Debug("Set hlReset.NavigateUrl=" & hlReset.NavigateUrl)
    End Sub

End Class
