''' <summary>
''' User lookup outcome with the same fields as udpUserGetByID_Result, except that the reset lockout
''' property is named RetLockoutTimerReset.
''' </summary>
Public Class udpUserIDGet_Result
    Public Property RetID As Integer?
    Public Property RetStsValue As Integer?
    Public Property RetEmailAddl As String
    Public Property RetEmailMain As String
    Public Property RetUserName As String
    Public Property RetDomID As Integer?
    Public Property RetLockoutTimerReset As Date?
    Public Property RetLockoutTimeSetup As Date?
End Class
