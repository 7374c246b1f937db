Imports System.Web.UI

Public Class AccountUnlocked
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nothing runs on load, so the page shows only the controls declared for it.
    ''' </summary>
    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
