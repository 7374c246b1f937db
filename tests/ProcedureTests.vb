' The database procedures, reached through the Gbl members that call them. Every test makes its own user.
Public Class ProcedureTests

    ''' <summary>
    ''' These are the session id and client address passed to every Gbl call below.
    ''' </summary>
    Private Const Sid As String = "test-session"
    Private Const Ip As String = "127.0.0.1"

    ''' <summary>
    ''' This runs before each test, as xUnit makes a new instance for every one.
    ''' </summary>
    Public Sub New()
        TestHost.StartDb()
    End Sub

    ''' <summary>
    ''' A new user of the test domain, left out of Gbl's user cache so the next read goes to the database.
    ''' </summary>
    Private Shared Function NewUser() As Integer
        Dim ur As DB.UserRec = Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", TestHost.NewUserName(), Nothing, 0, Sid, Ip)
        Gbl.TrashURfromCache(ur.UserID)
        Return ur.UserID
    End Function

    ''' <summary>
    ''' Drops the cached record first, so the read returns what the procedures stored, not the copy
    ''' in Gbl.URs.
    ''' </summary>
    Private Shared Function FromDb(uid As Integer) As DB.UserRec
        Gbl.TrashURfromCache(uid)
        Return Gbl.UserRecGetByID(uid, Sid)
    End Function

    ''' <summary>
    ''' Reads the count straight from the CannedQuestions table, bypassing Gbl. Single throws if the
    ''' ID is absent.
    ''' </summary>
    Private Shared Function UsedCount(cqid As Integer) As Integer
        Using db As New Database1Entities(Gbl.DB1EConnectionString)
            Return db.CannedQuestions.Single(Function(c) c.ID = cqid).UsedCount
        End Using
    End Function

    <Fact>
    Public Sub UserGetOrAdd_AddsOnceAndFindsTheUserAgainByDomainOrAlias()
        Dim name As String = TestHost.NewUserName()
        Dim ur As DB.UserRec = Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", name, Nothing, 0, Sid, Ip)
        Assert.True(ur.UserID > 0)
        Gbl.TrashURfromCache(ur.UserID)
        ' With the cache emptied, the lookup goes to the database, and the domain given as
        ' ssprtest.local must resolve to the same user as SSPRTEST.
        Assert.Equal(ur.UserID, Gbl.UserRecGetOrAddNoEmail(0, "ssprtest.local", name, Nothing, 0, Sid, Ip).UserID)
    End Sub

    <Fact>
    Public Sub UserGetOrAdd_RefusesAnUnknownDomain()
        ' An unknown domain yields Nothing rather than a new user.
        Assert.Null(Gbl.UserRecGetOrAddNoEmail(0, "NODOMAIN", TestHost.NewUserName(), Nothing, 0, Sid, Ip))
    End Sub

    <Fact>
    Public Sub UserGetByName_ReadsTheUserFromTheDatabase()
        Dim name As String = TestHost.NewUserName()
        Dim uid As Integer = Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", name, Nothing, 0, Sid, Ip).UserID
        Gbl.TrashURfromCache(uid)
        ' This is preset to True so the assert proves the lookup cleared it.
        Dim fromCache As Boolean = True
        Dim ur As DB.UserRec = Gbl.UserRecGetByName("SSPRTEST", name, Sid, fromCache)
        Assert.False(fromCache)
        Assert.Equal(uid, ur.UserID)
        ' A name never added gives Nothing.
        Assert.Null(Gbl.UserRecGetByName("SSPRTEST", TestHost.NewUserName(), Sid, fromCache))
    End Sub

    <Fact>
    Public Sub Activity_CountsWrongAnswersInTheWindow()
        Dim uid As Integer = NewUser()
        Gbl.RecordUserActivity(uid, ActCode.ActSQResetAttempt, 1, Ip)
        Gbl.RecordUserActivity(uid, ActCode.ActSQPass, 1, Ip)
        Gbl.RecordUserActivity(uid, ActCode.ActSQResetAttempt, 2, Ip)
        ' The five-minute window takes in the ActUserFetched entry that NewUser's add leaves ahead
        ' of the three recorded here.
        Dim codes As List(Of Integer) = Gbl.GetUserActivitySince(uid, Date.Now.AddMinutes(-5), "test").Select(Function(a) a.Code).ToList
        Assert.Equal({ActCode.ActUserFetched, ActCode.ActSQResetAttempt, ActCode.ActSQPass, ActCode.ActSQResetAttempt}.Select(Function(c) CInt(c)), codes)
        ' Only the two reset attempts count; the pass between them does not.
        Assert.Equal(2, Gbl.UserSQActivitySince(uid, "test"))
    End Sub

    <Fact>
    Public Sub LockoutTimes_AreStoredPerFlow()
        Dim uid As Integer = NewUser()
        ' Each flow gets a different date, so a swap of the reset and setup columns would show.
        Dim resetEnd As New Date(2031, 1, 2, 3, 4, 5)
        Dim setupEnd As New Date(2032, 6, 7, 8, 9, 10)
        Assert.True(Gbl.SetUserRSLOTim(uid, resetEnd, "test", Sid))
        Assert.True(Gbl.SetUserSULOTim(uid, setupEnd, "test", Sid))
        Dim ur As DB.UserRec = FromDb(uid)
        Assert.Equal(resetEnd, ur.LockoutTimeReset)
        Assert.Equal(setupEnd, ur.LockoutTimeSetup)
    End Sub

    <Fact>
    Public Sub LockoutTime_FailsForAnUnknownUser()
        ' For ID -1 neither setter finds a user to update, and both return False.
        Assert.False(Gbl.SetUserRSLOTim(-1, Date.Now, "test", Sid))
        Assert.False(Gbl.SetUserSULOTim(-1, Date.Now, "test", Sid))
    End Sub

    <Fact>
    Public Sub QInsert_StoresTheQuestionAnswerHashAndHint()
        Dim uid As Integer = NewUser()
        Dim cq As CannedQuestion = AppConfig.CQuestsActive(1)
        Dim ansMd5 As Byte() = Crypto.CalculateMd5FromString("Springfield")
        ' An empty string means the insert succeeded.
        Assert.Equal("", Gbl.QInsert(uid, Sid, cq.ID, cq.Question, ansMd5, "a city", Ip))
        Dim uq As UQ = FromDb(uid).UQs.Single()
        Assert.Equal(cq.ID, uq.QCQID)
        Assert.Equal(cq.Question, uq.QText)
        Assert.Equal(ansMd5, uq.QAnsMd5)
        Assert.Equal("a city", uq.QHint)
    End Sub

    <Fact>
    Public Sub QInsertAndQDelete_CountTheCannedQuestionsUse()
        Dim uid As Integer = NewUser()
        Dim cqid As Integer = AppConfig.CQuestsActive(2).ID
        ' The count is read before inserting, so the check holds whatever count earlier tests
        ' left.
        Dim before As Integer = UsedCount(cqid)
        Gbl.QInsert(uid, Sid, cqid, AppConfig.CQuestsActive(2).Question, New Byte(15) {}, "", Ip)
        Assert.Equal(before + 1, UsedCount(cqid))
        Dim qid As Integer = FromDb(uid).UQs.Single().QID
        ' The QID comes from the stored row, since QInsert returns only a message string.
        Assert.True(Gbl.QDelete(uid, Sid, qid, "test", Ip))
        Assert.Empty(FromDb(uid).UQs)
        Assert.Equal(before, UsedCount(cqid))
    End Sub

    <Fact>
    Public Sub EmailAddlUpdate_ReplacesOnlyTheValueItWasGiven()
        Dim uid As Integer = NewUser()
        ' Nothing as the old value fits a user with no additional address yet.
        Assert.True(Gbl.EmailAddlUpdate(uid, Nothing, "first@example.org", Sid, Ip))
        ' The old value given does not match the stored one, so nothing changes and False comes
        ' back.
        Assert.False(Gbl.EmailAddlUpdate(uid, "other@example.org", "second@example.org", Sid, Ip))
        Assert.Equal("first@example.org", FromDb(uid).EmailAddl)
    End Sub

    <Fact>
    Public Sub UserUpdateName_StoresTheNameAndCachesTheUserOnce()
        Dim uid As Integer = NewUser()
        Dim name As String = TestHost.NewUserName()
        Gbl.UserRecUpdateName(uid, name, "", Sid)
        ' Storing the same user twice must not add a second cache entry.
        Gbl.UserRecUpdateName(uid, name, "", Sid)
        ' Gbl.URs is shared with other threads, so it is read under a lock on the list itself.
        SyncLock Gbl.URs
            Assert.Single(Gbl.URs, Function(u) u.UserID = uid)
        End SyncLock
        Assert.Equal(name, FromDb(uid).Name)
    End Sub

    ''' <summary>
    ''' Two requests at once, as the web host runs them: one looks up a user cached behind many others while the
    ''' other drops a user from the cache and reads it back in.
    ''' </summary>
    <Fact>
    Public Sub UserCache_TakesLookupsWhileAnotherRequestChangesIt()
        Dim moved As Integer = NewUser(), found As Integer = NewUser()
        SyncLock Gbl.URs
            ' Twenty thousand fillers with negative IDs, unlike the positive ones of added users,
            ' make each cache lookup long enough for the two threads to overlap.
            Gbl.URs.AddRange(Enumerable.Range(1, 20000).Select(Function(i) New DB.UserRec With {.UserID = -i}))
        End SyncLock
        Try
            Gbl.UserRecGetByID(found, Sid)
            Dim until As Date = Date.Now.AddSeconds(2)
            ' For two seconds the other thread keeps dropping and reloading moved while this one
            ' looks up found.
            Dim changer As Task = Task.Run(Sub()
                                               Do While Date.Now < until
                                                   Gbl.TrashURfromCache(moved)
                                                   Gbl.UserRecGetByID(moved, Sid)
                                               Loop
                                           End Sub)
            Do While Date.Now < until
                Assert.Equal(found, Gbl.UserRecGetByID(found, Sid).UserID)
            Loop
            ' Wait rethrows any exception the changing thread hit.
            changer.Wait()
        Finally
            SyncLock Gbl.URs
                ' This removes the fillers even on failure, so later tests see the cache without
                ' them.
                Gbl.URs.RemoveAll(Function(u) u.UserID < 0)
            End SyncLock
        End Try
    End Sub

End Class
