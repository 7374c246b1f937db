Option Strict On
Imports System.Data.SqlClient
Public Class UserDisabled
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load


    End Sub
    ''' <summary>
    ''' The Handles clause, not the method name, binds this to this page's event.
    ''' </summary>
    Private Sub NotEnoughQuestions_PreRenderComplete(sender As Object, e As System.EventArgs) Handles Me.PreRenderComplete
        Log4.Debug(Title & " PreRenderComplete")

    End Sub

End Class
