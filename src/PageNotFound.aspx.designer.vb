Option Strict On
Option Explicit On

Partial Public Class PageNotFound
End Class
