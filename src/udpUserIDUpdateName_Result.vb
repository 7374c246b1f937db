''' <summary>
''' Carries only a single status code, which may be null.
''' </summary>
Public Class udpUserIDUpdateName_Result
    Public Property RetStsValue As Integer?
End Class
