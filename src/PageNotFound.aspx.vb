Imports System.Web.UI

Public Class PageNotFound
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles Me.Load wires this up even though the handler is Private.
    ''' </summary>
    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
