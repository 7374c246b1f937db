' Carries one user result as plain properties; its numeric, date and flag fields are nullable, so
' an absent value stays Nothing.
Imports System.ComponentModel.DataAnnotations.Schema

Public Class UserGetResult
  Public Property RetID As Int32?
  Public Property RetEmailAddl As String
  Public Property RetEmailMain As String
  Public Property RetUserName As String
  Public Property RetDomID As Int32?
  Public Property RetLockoutTimeReset As DateTime?
  Public Property RetLockoutTimeSetup As DateTime?
  Public Property RetDisabled As Boolean?
End Class
