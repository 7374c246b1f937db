''' <summary>
''' Both status values are nullable; check HasValue before comparing them.
''' </summary>
Public Class udpUserActivity_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
