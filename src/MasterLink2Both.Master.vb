''' <summary>
''' Master page that builds secure URLs for both the setup and reset links from the current request.
''' It hides the reset panel when the path contains /default.aspx, compared case-insensitively, and
''' the request already came over SSL.
''' </summary>
Public Class MasterLink2Both
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log4.Info("Reached MasterLink2Both Page_Load for " & Request.Path & " with SSL=" & Request.IsSecureConnection.ToString)

        hlSetup.NavigateUrl = MakeURLSecure("SetupLogin1.aspx", Request.Url)
        hlReset.NavigateUrl = MakeURLSecure("Default.aspx", Request.Url)
        Log4.Debug("Set hlSetup.NavigateUrl=" & hlSetup.NavigateUrl)
        Log4.Debug("Set hlReset.NavigateUrl=" & hlReset.NavigateUrl)

        If Request.Path.ToLower.Contains("/default.aspx") AndAlso Request.IsSecureConnection Then
            pnlResetReset.Visible = False
            Log4.Debug("Default.aspx is SSL so removed reset link")
        End If
    End Sub

End Class
