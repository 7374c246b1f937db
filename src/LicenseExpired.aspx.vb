Imports System.Web.UI

Public Class LicenseExpired
    Inherits Page

    ''' <summary>
    ''' Runs after every PreRender handler, so the logged Title includes their changes.
    ''' </summary>
    Private Sub LicExp_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        mLog4.Log4.Debug(Title & " PreRenderComplete")
    End Sub

End Class
