' Logs a Fatal entry on every load of the error page, then passes the request and response to
' Gbl.NoBrowserCaching.
Option Strict On
Option Infer On

Public Class ErrorPage
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Log4.Fatal("ErrorPage Page_Load reached")
        Gbl.NoBrowserCaching(Request, Response)
    End Sub
End Class
