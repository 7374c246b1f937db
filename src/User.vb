''' <summary>
''' Plain user record with IDs, name, two email fields, a disabled flag, create and modify times,
''' and two lockout times that may be null.
''' </summary>
Public Class User

    Public Property ID As Integer
    Public Property DomainID As Integer
    Public Property UserName As String
    Public Property Email As String
    Public Property EmailAddl As String
    Public Property Disabled As Boolean
    Public Property ModifyTime As Date
    Public Property CreateTime As Date
    Public Property LockoutTimeReset As Date?
    Public Property LockoutTimeSetup As Date?

End Class
