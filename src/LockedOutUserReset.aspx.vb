Imports System.Web.UI

''' <summary>
''' Locked-out user reset page; code-behind sets none of its controls.
''' </summary>
Public Class LockedoutUserReset
    Inherits Page

End Class
