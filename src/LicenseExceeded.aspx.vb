Imports System.Web.UI

''' <summary>
''' Notice page for an exceeded licence; code-behind sets no labels.
''' </summary>
Public Class LicenseExceeded
    Inherits Page

End Class
