Public Class udpUserEmailAddlUpdate_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    ''' <summary>
    ''' RetFound has three states: True, False, or Nothing when no value came back.
    ''' </summary>
    Public Property RetFound As Boolean?
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
