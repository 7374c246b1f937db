''' <summary>
''' One activity row with user ID, code, access time and an optional reference number.
''' </summary>
Public Class udpUserActivitySince_Result
    Public Property UserID As Integer
    Public Property Code As Integer
    Public Property AccessTime As Date
    Public Property Refnum As Integer?
End Class
