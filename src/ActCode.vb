''' <summary>
''' Activity codes written to the user activity log (udpUserActivity) and read back by Gbl.UserSQActivitySince.
''' </summary>
Public Enum ActCode As Integer
    ''' <summary>User record fetched or a new setup user added.</summary>
    ActUserFetched = 100
    ''' <summary>A security question was shown.</summary>
    ActSQShown = 200
    ''' <summary>A security question was answered right.</summary>
    ActSQPass = 201
    ''' <summary>A security question was answered wrong; these count towards the per-user reset lockout.</summary>
    ActSQResetAttempt = 202
End Enum
