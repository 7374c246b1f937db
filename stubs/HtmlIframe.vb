' Stand-in: Mono's System.Web has no System.Web.UI.HtmlControls.HtmlIframe (added in .NET 4.5).
' A plain HtmlContainerControl that renders an <iframe> element; markup registers it with a tag prefix.
Namespace Global.System.Web.UI.HtmlControls
    Public Class HtmlIframe
        Inherits HtmlContainerControl

        Public Sub New()
            MyBase.New("iframe")
        End Sub

        Public Property Src As String
            Get
                Return Attributes("src")
            End Get
            Set(value As String)
                Attributes("src") = value
            End Set
        End Property
    End Class
End Namespace
