Public Class udpQDelete_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    ''' <summary>
    ''' Named RetStatus1 and RetStatus2 here, not RetStsValue as elsewhere.
    ''' </summary>
    Public Property RetStatus1 As Integer?
    Public Property RetStatus2 As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
