''' <summary>
''' Carries two nullable status codes and nothing else.
''' </summary>
Public Class udpUserActivity_Result
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
End Class
