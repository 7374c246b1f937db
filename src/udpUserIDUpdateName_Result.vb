Public Class udpUserIDUpdateName_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    ''' <summary>
    ''' Only a nullable status comes back; check HasValue before use.
    ''' </summary>
    Public Property RetStsValue As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
