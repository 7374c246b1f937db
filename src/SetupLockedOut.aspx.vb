Imports System.Web.UI

''' <summary>
''' Locked-out setup notice page; code-behind sets none of its labels.
''' </summary>
Public Class SetupLockedOut
    Inherits Page

End Class
