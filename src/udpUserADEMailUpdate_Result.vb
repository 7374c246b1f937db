''' <summary>
''' Holds a returned ID and two status codes, each possibly null.
''' </summary>
Public Class udpUserADEMailUpdate_Result
    Public Property RetID As Integer?
    Public Property RetStsValue As Integer?
    Public Property RetStsValue2 As Integer?
End Class
