''' <summary>
''' Master page whose only link, setup, is pointed at a secure SetupLogin1.aspx URL built from the
''' current request.
''' </summary>
Public Class MasterLink2Setup
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Log4.Info("Reached MasterLink2Setup Page_Load for " & Request.Path)

        hlSetup.NavigateUrl = MakeURLSecure("SetupLogin1.aspx", Request.Url)
        Log4.Debug("Set hlSetup.NavigateUrl=" & hlSetup.NavigateUrl)
    End Sub

End Class
