''' <summary>
''' Holds a nullable found flag plus two nullable status codes.
''' </summary>
Public Class udpUserEmailAddlUpdate_Result
    Public Property RetFound As Boolean?
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
End Class
