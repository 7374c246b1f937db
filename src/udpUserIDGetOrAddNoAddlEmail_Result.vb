''' <summary>
''' Same nine properties as udpUserIDGetOrAdd_Result: nullable IDs, user name, both emails, status,
''' a new flag and two lockout times.
''' </summary>
Public Class udpUserIDGetOrAddNoAddlEmail_Result
    Public Property RetID As Integer?
    Public Property RetDomID As Integer?
    Public Property RetUserName As String
    Public Property RetEmailMain As String
    Public Property RetEmailAddl As String
    Public Property RetStsValue As Integer?
    Public Property RetNewFlag As Integer?
    Public Property RetLockoutTimeReset As Date?
    Public Property RetLockoutTimeSetup As Date?
End Class
