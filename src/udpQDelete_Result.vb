''' <summary>
''' Holds two status codes, either of which may be null.
''' </summary>
Public Class udpQDelete_Result
    Public Property RetStatus1 As Integer?
    Public Property RetStatus2 As Integer?
End Class
