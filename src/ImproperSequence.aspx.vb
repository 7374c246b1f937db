Imports System.Web.UI

''' <summary>
''' Out-of-order step notice page; code-behind sets none of its labels.
''' </summary>
Public Class ImproperSequence
    Inherits Page

End Class
