''' <summary>
''' Only Refnum is nullable; check HasValue before reading it.
''' </summary>
Public Class udpUserActivitySince_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    Public Property UserID As Integer
    Public Property Code As Integer
    Public Property AccessTime As Date
    Public Property Refnum As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
