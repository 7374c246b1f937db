''' <summary>
''' The only member is the parameterless constructor, which just calls the Page constructor.
''' </summary>
Public Class SetupLogin2
    Inherits System.Web.UI.Page

#Region "Setup_Login2 Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class
