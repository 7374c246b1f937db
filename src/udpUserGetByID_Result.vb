''' <summary>
''' User lookup outcome with ID, status, main and additional emails, user name, domain ID and two
''' optional lockout times.
''' </summary>
Public Class udpUserGetByID_Result
    Public Property RetID As Integer?
    Public Property RetStsValue As Integer?
    Public Property RetEmailAddl As String
    Public Property RetEmailMain As String
    Public Property RetUserName As String
    Public Property RetDomID As Integer?
    Public Property RetLockoutTimeReset As Date?
    Public Property RetLockoutTimeSetup As Date?
End Class
