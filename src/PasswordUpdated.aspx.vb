Imports System.Web.UI

Public Class PasswordUpdated
    Inherits System.Web.UI.Page

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' PreRenderComplete runs after PreRender and any registered async page tasks, so this logs the
    ''' page as fully built.
    ''' </summary>
    Private Sub PasswordUpdated_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Log4.Debug(Me.Title & " PreRenderComplete")
    End Sub
End Class
