Partial Public Class SecurityQuestion
    Inherits System.Web.UI.Page
End Class
