Imports System.Web.UI

Public Class PageNotFound
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles Me.Load wires this up even though the handler is Private.
    ''' </summary>
    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Each hit on this page is logged at Fatal, the highest log4net level.
        mLog4.Log4.Fatal("PageNotFound Page_Load")

        Gbl.NoBrowserCaching(Request, Response) ' must come after load javascripts since adds inline script to head

        ' now get standard Header and Footer
        Await Gbl.GetStdHdrFtrImgs(Me.Master.Master, Server, Request)
    End Sub

End Class
