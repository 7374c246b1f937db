Imports System.Web.UI

Public Class NotEnrolled
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Load does no work; the page's content comes from its declared controls.
    ''' </summary>
    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        End Sub


End Class
