Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Web.UI.WebControls

' The site's exchanges with the central service, run by its own client code (NewPassword's ConverseWithCentServAsync as
' the two buttons call it) against the stand-in of stubs/CentralService; the alert e-mails it relays are tested in
' EnrolmentTests. scripts/test.sh starts it on the accounts file SSPR_DIRECTORY_FILE, a copy made for the run.
Public Class CentralServiceTests


    Public Sub New()
        TestHost.StartDb()
    End Sub

    ''' <summary>a new account in the accounts file and its Users row</summary>
    Private Function NewAccount(pwd As String, locked As Boolean) As DB.UserRec
        Return Gbl.UserRecGetOrAddNoEmail(0, "SSPRTEST", TestHost.NewAccount(pwd, locked), Nothing, 0, "sid", "127.0.0.1")
    End Function

    Private Function Authenticates(ur As DB.UserRec, pwd As String) As Boolean
        Dim uservalid As String = Nothing, emailMain As String = Nothing, cp As CustomPrincipal = Nothing
        Return Gbl.AuthenticateUser(ur.UserID, ur.domId, ur.Name, pwd, uservalid, emailMain, cp)
    End Function

    Private Shared Function Member(pg As NewPassword, name As String) As Object
        Dim f As FieldInfo = GetType(NewPassword).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return f.GetValue(pg)
    End Function

    ''' <summary>
    ''' NewPassword's exchange as btnUpdatePwd_Click (unlock False) and btnUnlock_Click (True) start it, with the
    ''' session's UID and the password box set as Page_Load and the form leave them
    ''' </summary>
    Private Async Function Converse(uid As Integer, pwd As String, unlock As Boolean) As Task(Of NewPassword)
        Dim t As Type = GetType(NewPassword)
        Dim nonPublic As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim pg As New NewPassword()
        t.GetProperty("tbPassword", nonPublic).SetValue(pg, New TextBox With {.Text = pwd})
        t.GetProperty("lblNewPwdError", nonPublic).SetValue(pg, New Label)
        t.GetProperty("pnlNewPwdError", nonPublic).SetValue(pg, New Panel)
        t.GetProperty("UID", nonPublic).SetValue(pg, uid)
        t.GetField("csUnlockFlag", nonPublic).SetValue(pg, unlock)
        Await CType(t.GetMethod("ConverseWithCentServAsync", nonPublic).Invoke(pg, Nothing), Task)
        Return pg
    End Function

    <Fact>
    Public Async Function SetPassword_TheNewOneSignsInAndTheOldOneNoLonger() As Task
        Dim ur As DB.UserRec = NewAccount("Old-Pass1", False)
        Assert.True(Authenticates(ur, "Old-Pass1"))

        Dim pg As NewPassword = Await Converse(ur.UserID, "Nouveau-Mot2é", False)

        Assert.Null(Member(pg, "csError"))
        Assert.True(CBool(Member(pg, "csPwdStatus")))
        Assert.True(Authenticates(ur, "Nouveau-Mot2é"))
        Assert.False(Authenticates(ur, "Old-Pass1"))
    End Function

    <Fact>
    Public Async Function Unlock_ClearsTheLockAndKeepsThePassword() As Task
        Dim ur As DB.UserRec = NewAccount("Locked-Pass1", True)
        Assert.False(Authenticates(ur, "Locked-Pass1"))

        Dim pg As NewPassword = Await Converse(ur.UserID, "", True)

        Assert.True(CBool(Member(pg, "csPwdStatus")))
        Assert.True(Authenticates(ur, "Locked-Pass1"))
    End Function

    <Fact>
    Public Async Function UnknownUser_IsRefusedWithItsReasonOnThePage() As Task
        Dim pg As NewPassword = Await Converse(Integer.MaxValue, "Any-Pass1", False)

        Assert.False(CBool(Member(pg, "csPwdStatus")))
        Assert.Contains("Unknown user", CStr(Member(pg, "csError")))
        ' the page shows the service's reason
        Dim lbl As Label = CType(GetType(NewPassword).GetProperty("lblNewPwdError", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pg), Label)
        Assert.Contains("Unknown user", lbl.Text)
    End Function

    ''' <summary>
    ''' the page's Website message made by hand with a wrong MAC key: the stand-in refuses it (a reply the right keys
    ''' open, with status 0 and the reason) and leaves the account as it was
    ''' </summary>
    <Fact>
    Public Async Function WrongKey_IsRefusedAndChangesNothing() As Task
        Dim ur As DB.UserRec = NewAccount("Kept-Pass1", False)
        Dim ct As CancellationToken = CancellationToken.None
        Using asc As New AsyncClient()
            Await asc.AsyncCSConnect()
            Assert.Equal("", asc.sbResults.ToString)
            asc.CurrentState = AsyncClient.CommandCodes.WsEstab
            asc.MessageCode = asc.CurrentState
            Await asc.SendAsync(NewPassword.ComposeEstablishSessionMsg(asc, AsyncClient.SessionFlags.FLAG_BASIC_SECURITY), ct)
            asc.HeaderReceived = False : asc.BytesReceived = 0 : asc.BytesExpected = 20 : asc.Bytes2Go = 20
            ' the establish reply read with debug logging on: its session key bytes are not logged
            Dim logged As New log4net.Appender.MemoryAppender
            log4net.Config.BasicConfigurator.Configure(logged)
            Try
                Await asc.ReceiveAsync(ct)
            Finally
                CType(log4net.LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy).Root.RemoveAppender(logged)
            End Try
            Assert.True(asc.tcpc.Client.Connected)
            Assert.Equal(94UI, asc.MessageSize)
            Assert.Contains(logged.GetEvents(), Function(ev) ev.RenderedMessage.Contains("Crypto bytes received"))
            Assert.DoesNotContain(logged.GetEvents(), Function(ev) ev.RenderedMessage.Contains(BitConverter.ToString(asc.Key, 6, 50)))

            Dim k(31) As Byte
            Crypto.GetWebsiteKey(k, asc.Key, 6, 50)
            Dim hk(63) As Byte
            Array.Copy(k, hk, 32)
            Array.Copy(asc.Key, 6, hk, 32, 32)
            Dim wrongHk As Byte() = CType(hk.Clone(), Byte())
            wrongHk(63) = wrongHk(63) Xor CByte(1)

            ' MAC(32) | unlock 0 | salt | UserID | salt | length | password, as the page lays it out
            Dim pwd As Byte() = Text.Encoding.UTF8.GetBytes("Other-Pass2")
            Dim plain(AsyncClient.WebsiteBData.Password_BData + pwd.Length - 1) As Byte
            Array.Copy(BitConverter.GetBytes(ur.UserID), 0, plain, AsyncClient.WebsiteBData.UserID, 4)
            Array.Copy(BitConverter.GetBytes(pwd.Length), 0, plain, AsyncClient.WebsiteBData.Password_Length, 4)
            Array.Copy(pwd, 0, plain, AsyncClient.WebsiteBData.Password_BData, pwd.Length)
            Using hm As New HMACSHA256(wrongHk)
                Array.Copy(hm.ComputeHash(plain, 32, plain.Length - 32), plain, 32)
            End Using
            Dim iv(15) As Byte
            AsyncClient.GetNonZeroBytes(iv, 0, 16)
            Dim cipher As Byte() = Nothing
            Using aes As New AesCryptoServiceProvider With {.KeySize = 256, .Key = k, .IV = iv}
                Crypto.doencryption(aes, False, plain, 0, plain.Length, cipher)
            End Using
            Dim len As Integer = 40 + cipher.Length
            Array.Copy(BitConverter.GetBytes(len), 0, asc.iobuf, 0, 4)
            Array.Copy(BitConverter.GetBytes(AsyncClient.CommandCodes.Website), 0, asc.iobuf, 12, 4)
            Array.Copy(iv, 0, asc.iobuf, 20, 16)
            Array.Copy(BitConverter.GetBytes(cipher.Length), 0, asc.iobuf, 36, 4)
            Array.Copy(cipher, 0, asc.iobuf, 40, cipher.Length)
            asc.CurrentState = AsyncClient.CommandCodes.Website
            asc.MessageCode = asc.CurrentState
            Await asc.SendAsync(len, ct)
            asc.HeaderReceived = False : asc.BytesReceived = 0 : asc.BytesExpected = 20 : asc.Bytes2Go = 20
            Await asc.ReceiveAsync(ct)
            Assert.True(asc.tcpc.Client.Connected)

            Array.Copy(asc.iobuf, 20, iv, 0, 16)
            Dim reply As Byte() = Nothing
            Using aes As New AesCryptoServiceProvider With {.KeySize = 256, .Key = k, .IV = iv}
                Crypto.doencryption(aes, True, asc.iobuf, 40, CInt(asc.MessageSize) - 40, reply)
            End Using
            Using hm As New HMACSHA256(hk)
                Assert.Equal(hm.ComputeHash(reply, 32, reply.Length - 32), reply.Take(32).ToArray())
            End Using
            Assert.Equal(0, reply(AsyncClient.WebsiteBDataResponse.Status))
            Dim errLen As Integer = BitConverter.ToInt32(reply, AsyncClient.WebsiteBDataResponse.Error_Length)
            Assert.Contains("MAC", Text.Encoding.UTF8.GetString(reply, AsyncClient.WebsiteBDataResponse.ErrorUTF8Text, errLen))
        End Using

        Assert.True(Authenticates(ur, "Kept-Pass1"))
        Assert.False(Authenticates(ur, "Other-Pass2"))
    End Function

End Class
