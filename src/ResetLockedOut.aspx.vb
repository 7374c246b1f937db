Imports System.Web.UI

''' <summary>
''' Locked-out reset notice page; code-behind sets none of its labels.
''' </summary>
Public Class ResetLockedOut
    Inherits Page

End Class
