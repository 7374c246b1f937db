''' <summary>
''' Holds a returned ID, additional email text and two nullable status codes.
''' </summary>
Public Class udpUpdateADEMail_Result
    Public Property RetID As Integer?
    Public Property RetEmailAddl As String
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
End Class
