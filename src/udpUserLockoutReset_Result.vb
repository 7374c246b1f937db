Public Class udpUserLockoutReset_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    Public Property RetStsValue As Integer?
    ''' <summary>
    ''' RetFound has three states: True, False, or Nothing.
    ''' </summary>
    Public Property RetFound As Boolean?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
