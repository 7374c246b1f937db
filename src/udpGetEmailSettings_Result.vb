''' <summary>
''' One setting per row, as a Name and a string Value.
''' </summary>
Public Class udpGetEmailSettings_Result
#Disable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
    Public Property Name As String
    Public Property Value As String
#Enable Warning 'StyleCop.CSharp.DocumentationRules: Partial Elements Are Documentationed In Master Page
End Class
