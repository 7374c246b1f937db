''' <summary>
''' Every field may be Nothing, so test HasValue before use.
''' </summary>
Public Class udpUserADEMailUpdate_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    Public Property RetID As Integer?
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
