''' <summary>
''' Same two nullable fields as udpUserLockoutReset_Result: a status code and a found flag.
''' </summary>
Public Class udpUserLockoutSetup_Result
    Public Property RetStsValue As Integer?
    Public Property RetFound As Boolean?
End Class
