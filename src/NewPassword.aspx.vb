Imports log4net
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class NewPassword
    Inherits System.Web.UI.Page


    Private Const pwdMinBytes = 20
    Private Const pwdMaxBytes = 28

    ''' <summary>
    ''' 30000 ms is 30 seconds.
    ''' </summary>
    Private Const asyncWebsiteTimeoutMillisecs As Integer = 30000

    Dim _UID As Integer = 0
    Dim _UR As DB.UserRec = Nothing
    Dim DName, UName, emAddl, ADEmail, domUser As String
    Dim csBusy As Boolean
    Dim csError As String
    Dim csUnlockFlag, csPwdStatus, csPwdRetry As Boolean

    Private Property UID As Integer
        Get
            Log4.Debug("NewPwd getting UID Property " & _UID.ToString)
            Return _UID
        End Get
        Set(ByVal value As Integer)
            Log4.Debug(String.Format("NewPwd setting UID Property to {0} was {1}", value.ToString, _UID))
            _UID = value
        End Set
    End Property

    Private ReadOnly Property UR As DB.UserRec
        Get
            Dim urFlag As Boolean
            ' The record is fetched once per request and then cached in _UR. It depends on UID
            ' already being set from the session.
            If _UR Is Nothing Then _UR = Gbl.UserRecGetByID(CStr(UID), Session.SessionID, urFlag)
            Return _UR
        End Get
    End Property


    ''' <summary>
    ''' Only a session in the SecurityQuestionsPassed state gets the form; any other state goes to
    ''' ImproperSequence.aspx, and a missing UR goes to ErrorPage.aspx.
    ''' </summary>
    Private Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim methodName As String = TraceHelper.GetMemberName(NameOf(Page_Load))
        ' Counts as a post only when ASP.NET reports a postback and the HTTP method is POST, in
        ' any letter case.
        Dim isPost As Boolean = IsPostBack AndAlso
            String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)

        Gbl.NoBrowserCaching(Request, Response) ' because no recent callcentralserver response

        ' do most page setup first, before any code needed to determine visibility of controls
        ' (server doesn't send visible cue in Postback)
        SetupLocalResources()

        ' Both error divs start hidden on every load and become visible only where later code sets
        ' display to block.
        pnlError.Style.Item("display") = "none" ' a <div> not a server control
        pnlNewPwdError.Style.Item("display") = "none" ' another div

        mLog4.Log4.Debug($"{methodName}: Set pnlError.Style.Item(""display"")={pnlError.Style.Item("display")}")

        Dim SessState As Integer
        ' A missing or non-numeric session value leaves SessState at 0, which fails the state
        ' check below.
        Integer.TryParse(CType(Session("SessionState"), String), SessState)
        If SessState <> Gbl.SessionStates.SecurityQuestionsPassed Then
            ' bad state param - check where page came from 
            '   should be DefOrSpecCreds.aspx so could have come back 
            '   from any page further along in process
            ' do not redirect if Credential Provider messed with the page flow 
            mLog4.Log4.Error(Gbl.ImpropSeq(SessState, Request))

            Dim newUrlStrImproper As String = Gbl.MakeURLSecure("ImproperSequence.aspx", Request.Url)
            ' Redirect with False does not end the response, so CompleteRequest skips the
            ' remaining pipeline events and Return stops the rest of Page_Load.
            Response.Redirect(newUrlStrImproper, False)
            mLog4.Log4.Debug("Did Redirect to " & newUrlStrImproper & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return
        End If

        ' A missing UID is only logged and does not stop the load; UID is then left unchanged.
        Dim thisUIDO = Session("UID")
        If thisUIDO IsNot Nothing Then
            Dim thisUID = CType(thisUIDO, Integer)
            mLog4.Log4.Info($"In NewPwd Page_Load pulling UID {thisUID.ToString} from SID {Session.SessionID}")
            ' Zero and negative values both throw here, and Page_Load does not catch it.
            If thisUID <= 0 Then Throw New ApplicationException("In NewPwd Page_Load UID was 0")
            UID = thisUID
        Else
            mLog4.Log4.Error($"In NewPwd Page_Load no UID in SID {Session.SessionID}")
        End If

        If IsNothing(UR) Then
            mLog4.Log4.Error($"In NewPwd Page_Load but no UR")
            Dim newUrlStrErr As String = Gbl.MakeURLSecure("ErrorPage.aspx", Request.Url)
            Response.Redirect(newUrlStrErr, False)
            mLog4.Log4.Debug("Did Redirect to " & newUrlStrErr & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            Return
        End If

        DName = UR.Domain
        UName = UR.Name
        emAddl = UR.EmailAddl
        ADEmail = UR.EmailMain
        ' Only the first separator character is used, e.g. domain CORP, name jdoe and a first
        ' separator of "\" give CORP\jdoe.
        domUser = DName & CStr(AppConfig.DomSepChrs(0)) & UName

        Session.Timeout = AppConfig.SessionTimeoutMins ' do each time Page Loads
        Dim href As String = Request.Url.AbsoluteUri
        ' The page's name is matched in any letter case, as the server finds the page.
        Dim SessExpPage As String = Replace(href, "NewPassword.aspx", "SessionExpired.aspx", Compare:=CompareMethod.Text)
        ' The browser moves to SessionExpired.aspx two seconds after the timeout, e.g. 20 minutes
        ' gives "1202;URL=...".
        Response.AppendHeader("Refresh", Convert.ToString(AppConfig.SessionTimeoutMins * 60 + 2) & ";URL=" & SessExpPage)
        ' The expiry label, message of the day and header/footer are built on the first request
        ' only.
        If Not isPost Then
            Dim SessExpTime As String = CStr(DateTime.Now.AddMinutes(AppConfig.SessionTimeoutMins))
            Dim LocRes = GetLocalResourceObject("lblSessionExpiresResource1.Text").ToString()
            ' The resource string takes {0} as the expiry time in server local time and current
            ' culture, and {1} as the minutes.
            lblSessionExpires.Text = String.Format(LocRes, SessExpTime, AppConfig.SessionTimeoutMins)

            ' Display MOTD
            Dim motdpath As String = "Message_New-Password_secured.html" ' will be different file each time
            ' also see file in Default_aspx_vb where motd path is defined, could make it a system variable
            ' md5 will be reset any time the file changes

            Dim motdpage As String = AppConfig.MotdNP
            If Not String.IsNullOrWhiteSpace(motdpage) Then
                ' Only the extension is taken from the configured page, e.g. a .htm setting gives
                ' Message_New-Password_secured.htm.
                motdpath = IO.Path.ChangeExtension(motdpath, IO.Path.GetExtension(motdpage))
            End If
            Await Gbl.GetMotdAsync(Server.MapPath($"~/{motdpath}"), Me.pnlMotd,
                                   AppConfig.MotdNPMd5, AppConfig.MotdNPHeight, AppConfig.MotdNPScroll, ifrmMotd, motdpath, Request)

            ' if not post back then Session is untouched - exipre time only computed once at beg of session
            ' but we want to display it each time page is loaded
            ' NOTE if any code behind accesses a session variable that will restart the expire time even if Timeout property is not changed
            ' so any action even if no actual postback will refresh the session
            ' to actually test if a page was loaded via postback must use Request.

            ' get standard Header and Footer
            Await Gbl.GetStdHdrFtrImgs(Me.Master.Master, Server, Request)
        End If

        ' These two types of page (SecQ Valid and NewPassword) have password text boxes which must be linked to show/hide button
        ' to set focus:
        ' for FireFox: set PasswordInput.focus() then select(length, length)
        ' for Safari (desktop or iOS):  PasswordInput.focus(); ==> but does NOT put cursor at the end of present text!
        ' for Opera and Chrome (desktop and mobile and iOS-Chrome):  PasswordInput.focus(); PasswordInput.select();
        ' so for CHrome and Opera and Safari set focus with selection for Fx use SetSelAllOnFocus
        ' for IE does not matter, and Edge (IE11/10 use old way, ver 12 standard way)

        ' we must use Javascript method rather than the more general Page.SetFocus(mycontrol.ClientId) to set ctrl focus
        ' before load or after asynchronous postback so focus is set after a subsequent postback - as from the ShowPwd button
        ' ==> best to send ScriptManager.RegisterStartupScript since SetFocus does not survive postbacks at all (without UpdatePanel/SetFocusOnError)
        ' Runs on postbacks too, so focus is restored after the show/hide password button posts
        ' back.
        Gbl.SetFocusAndPosition(Me, Request.Path, tbPassword.ClientID, btnUpdatePwd.ClientID)

        mLog4.Log4.Debug("End of " & methodName)

    End Sub

    Private Sub SetupLocalResources()
        Dim l1 As Label, btn1 As Button, cmpVal1 As CompareValidator
        Dim cstVal1 As CustomValidator, reqVal1 As RequiredFieldValidator

        ' This takes the first Label under upUnlock, so placing another label earlier in that
        ' template would change which one gets this text.
        ' Mono's UpdateProgress makes its template's controls only at PreRender (no Label yet); the markup's
        ' meta:resourcekey then gives that Label the same text.
        l1 = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", upUnlock), Label)
        If l1 IsNot Nothing Then l1.Text = GetLocalResourceObject("lblUaResource1.Text").ToString
        l1 = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", udpAddOwn), Label)
        If l1 IsNot Nothing Then l1.Text = GetLocalResourceObject("lblUpResource1.Text").ToString
        ' Each id must match the markup. FindControl returns Nothing for an unknown id, and the
        ' property set on the next line then throws.
        cstVal1 = CType(upnlNewPwd.FindControl("valPwdMatch"), CustomValidator)
        cstVal1.ErrorMessage = GetLocalResourceObject("valPwdMatchResource1.ErrorMessage").ToString
        cstVal1.Text = GetLocalResourceObject("valPwdMatchResource1.Text").ToString
        cstVal1.ToolTip = GetLocalResourceObject("valPwdMatchResource1.ToolTip").ToString
        cmpVal1 = CType(upnlNewPwd.FindControl("valPwdCompare"), CompareValidator)
        cmpVal1.ErrorMessage = GetLocalResourceObject("valPwdCompareResource1.ErrorMessage").ToString
        cmpVal1.Text = GetLocalResourceObject("valPwdCompareResource1.Text").ToString
        cmpVal1.ToolTip = GetLocalResourceObject("valPwdCompareResource1.ToolTip").ToString
        reqVal1 = CType(upnlNewPwd.FindControl("valVerifRequired"), RequiredFieldValidator)
        reqVal1.ErrorMessage = GetLocalResourceObject("valVerifRequiredResource1.ErrorMessage").ToString
        reqVal1.Text = GetLocalResourceObject("valVerifRequiredResource1.Text").ToString
        reqVal1.ToolTip = GetLocalResourceObject("valVerifRequiredResource1.ToolTip").ToString
        reqVal1 = CType(upnlNewPwd.FindControl("valPwdRequired"), RequiredFieldValidator)
        reqVal1.ErrorMessage = GetLocalResourceObject("valPwdRequiredResource1.ErrorMessage").ToString
        reqVal1.Text = GetLocalResourceObject("valPwdRequiredResource1.Text").ToString
        reqVal1.ToolTip = GetLocalResourceObject("valPwdRequiredResource1.ToolTip").ToString
        btn1 = CType(upnlUnlock.FindControl("btnUnlock"), Button)
        btn1.Text = GetLocalResourceObject("btnUnlockResource1.Text").ToString
        btn1.ToolTip = GetLocalResourceObject("btnUnlockResource1.ToolTip").ToString
        btn1 = CType(upnlNewPwd.FindControl("btnUpdatePwd"), Button)
        btn1.Text = GetLocalResourceObject("btnUpdatePwdResource1.Text").ToString
        btn1.ToolTip = GetLocalResourceObject("btnUpdatePwdResource1.ToolTip").ToString

        l1 = CType(upnlUnlock.FindControl("lblUL"), Label)
        l1.Text = GetLocalResourceObject("lblULResource1.Text").ToString
        l1.ToolTip = GetLocalResourceObject("lblULResource1.ToolTip").ToString
        l1 = CType(upnlUnlock.FindControl("Label4"), Label)
        l1.Text = GetLocalResourceObject("Label4Resource1.Text").ToString
        l1.ToolTip = GetLocalResourceObject("Label4Resource1.ToolTip").ToString
        l1 = CType(upnlNewPwd.FindControl("Label3"), Label)
        l1.Text = GetLocalResourceObject("Label3Resource1.Text").ToString
        l1.ToolTip = GetLocalResourceObject("Label3Resource1.ToolTip").ToString
        l1 = CType(upnlNewPwd.FindControl("Label7"), Label)
        l1.Text = GetLocalResourceObject("Label7Resource1.Text").ToString
        l1.ToolTip = GetLocalResourceObject("Label7Resource1.ToolTip").ToString
        l1 = CType(upnlNewPwd.FindControl("lblSQs"), Label)
        l1.Text = GetLocalResourceObject("lblSQsResource1.Text").ToString
        l1.ToolTip = GetLocalResourceObject("lblSQsResource1.ToolTip").ToString
    End Sub

    '
    ' server side validation of Repeat new password value (valPwdMatch)
    '
    Protected Sub ValPwd_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valPwdMatch.ServerValidate
        ' The check passes only when the validated value equals the first password box. On
        ' failure, focus goes back to tbPassword.
        args.IsValid = args.Value = tbPassword.Text
        Log4.Debug("At ValPwd_ServerValidate with args.IsValid=" & args.IsValid.ToString)
        If Not args.IsValid Then
            Gbl.upnlSetFocusAndPosition(upnlNewPwd, tbPassword.ClientID, btnUpdatePwd.ClientID)
        End If
    End Sub
    '
    ' Handle the old style UnLock Account and Change Password via Call-Center
    '
    Private Async Sub btnUpdatePwd_Click(sender As Object, e As EventArgs) Handles btnUpdatePwd.Click
        ' All four flags are reset so PreRenderComplete acts only on this click's outcome.
        csError = Nothing : csUnlockFlag = False : csPwdStatus = False : csPwdRetry = False
        Log4.Debug("Start btnUpdatePwd_Click with UID=" & UID.ToString)
        ' The password validators also run on the server: no password they refuse goes to the service.
        If Not Page.IsValid Then Return
        Await ConverseWithCentServAsync()
        ' Clearing the box keeps the entered password from being written back into the response.
        tbPassword.Text = ""

    End Sub

    Private Async Sub btnUnlock_Click(sender As Object, e As EventArgs) Handles btnUnlock.Click
        ' csUnlockFlag True sends PreRenderComplete down the unlock branch, giving an
        ' UnlockAccountOK record and the AccountUnlocked page.
        csError = Nothing : csUnlockFlag = True : csPwdStatus = False : csPwdRetry = False
        Await ConverseWithCentServAsync()
    End Sub

    ''' <summary>
    ''' One exchange with the central service for either button; asyncWebsiteTimeoutMillisecs ends it
    ''' by closing the connection through cbCancellationToken. A failure is already shown by
    ''' tskWsConverseWithCentServAsync and leaves csPwdStatus False, so the page renders again.
    ''' </summary>
    Private Async Function ConverseWithCentServAsync() As Task
        Using asc As New AsyncClient(), cts As New CancellationTokenSource(asyncWebsiteTimeoutMillisecs)
            Using cts.Token.Register(Sub() cbCancellationToken(asc))
                Try
                    Await tskWsConverseWithCentServAsync(asc, cts.Token)
                Catch ex As Exception
                    Log4.Error("NewPwd exchange with the central service failed", ex)
                End Try
            End Using
        End Using
    End Function

    Private Sub NewPassword_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Dim ipaddress, TargetUrl As String

        Log4.Debug(String.Format("NewPassword_PreRenderComplete with csUnlock={0} csPwdStatus={1} csPwdRetry={2} CSError={3}",
                                 csUnlockFlag.ToString, csPwdStatus.ToString, csPwdRetry.ToString, csError))
        ' Redirect happens only when a status was set and no error text exists; otherwise the page
        ' renders again so the user sees the error panels.
        If csPwdStatus AndAlso String.IsNullOrWhiteSpace(csError) Then
            ipaddress = Gbl.GetIPAddr(Request)
            If csUnlockFlag Then
                Gbl.RecordUserActivity(UID, DB.eActivity.UnlockAccountOK, 0, ipaddress)
                TargetUrl = Gbl.MakeURLSecure("AccountUnlocked.aspx", Request.Url)
            Else
                Gbl.RecordUserActivity(UID, DB.eActivity.SetPasswordOK, 0, ipaddress)
                TargetUrl = Gbl.MakeURLSecure("PasswordUpdated.aspx", Request.Url)
            End If
            ' Passing False avoids the ThreadAbortException of Redirect(url, True).
            ' CompleteRequest then skips the remaining pipeline events, although the page still
            ' finishes rendering.
            Response.Redirect(TargetUrl, False)
            Log4.Debug("Did Redirect to " & TargetUrl & " so now CompleteRequest")
            HttpContext.Current.ApplicationInstance.CompleteRequest()

        End If
    End Sub

    ''' <summary>
    ''' One session with the central server: connect, the establish exchange, then one encrypted and
    ''' MACed password message and its verified reply. The result is left in csPwdStatus, csPwdRetry
    ''' and csError; failures show lblError and throw.
    ''' </summary>
    Private Async Function tskWsConverseWithCentServAsync(ByVal asc As AsyncClient, ct As CancellationToken) As Task
        Dim methodName As String = TraceHelper.GetMemberName(NameOf(tskWsConverseWithCentServAsync))
        Try
            If csBusy Then
                mLog4.Log4.Debug($"{methodName}: Just returning because busy") : Return
            End If
            ' csPwdStatus is cleared first so that only a reply that passes the MAC check can set
            ' it.
            csBusy = True : csPwdStatus = False
            mLog4.Log4.Debug($"{methodName}: about to Await asc.AsyncCSConnect()")

            Await asc.AsyncCSConnect() ' will do init and then connect

            Dim errReturn = asc.sbResults.ToString()
            mLog4.Log4.Debug($"{methodName}: did Await asc.AsyncCSConnect() result: {errReturn}")

            ' A connect failure leaves text in sbResults; it goes to csError without a throw.
            If Not String.IsNullOrWhiteSpace(errReturn) Then
                csError = errReturn ' message already logged
                lblError.Text = GetLocalResourceObject("lblErrorText4").ToString()
                pnlError.Style.Item("display") = "block"
                Return
            End If

            ' first exchange EstabReq EstabResp
            ' check state first
            ' set initial state for this message type
            If asc.CurrentState <> 0 Then
                ' The establish request is only sent from state 0.
                Dim errmsg4 = "A protocol error has occurred - code 1"
                Dim ex6 As New ApplicationException(errmsg4)
                mLog4.Log4.Fatal(ex6)
                lblError.Text = GetLocalResourceObject("lblErrorText3").ToString()
                pnlError.Style.Item("display") = "block"

                Dim msgalert As String = $"alert('{lblError.Text}');"
                ScriptManager.RegisterStartupScript(Me, [GetType](), "Info", msgalert, True)
                ' This throw is caught by the outer Catch below, which sets lblError to
                ' lblErrorText4 and throws a new ApplicationException.
                Throw ex6 ' caught and displayed/Response.Redirect in calling routine
            End If
            asc.CurrentState = AsyncClient.CommandCodes.WsEstab
            Dim establish As AsyncClient.SessionFlags = AsyncClient.SessionFlags.FLAG_BASIC_SECURITY

            Dim estabMsgLen As Integer = ComposeEstablishSessionMsg(asc, establish) ' NOTE asc is passed ByRef so is updated

            asc.MessageCode = asc.CurrentState
            mLog4.Log4.Debug($"{methodName}: doing await asc.SendAsync")
            Await asc.SendAsync(estabMsgLen, ct)

            mLog4.Log4.Debug($"{methodName}: completed await asc.SendAsync")
            asc.HeaderReceived = False : asc.BytesReceived = 0 ' prepare to get back EstabResp
            asc.BytesExpected = AsyncClient.PacketHeader.HeaderLength ' header only
            ' Reads the 20-byte reply header first: Bytes2Go = 20 - 0 = 20.
            asc.Bytes2Go = CInt(asc.BytesExpected - asc.BytesReceived)
            mLog4.Log4.Debug($"{methodName}: doing await asc.ReceiveAsync for Estab")
            asc.ErrorText = String.Empty
            Await asc.ReceiveAsync(ct).ConfigureAwait(True)

            Dim isConnected As Boolean = asc.tcpc.Client.Connected
            mLog4.Log4.Debug($"{methodName}: completed await asc.ReceiveAsync for Estab - connected={isConnected}")

            If Not isConnected Then
                Dim errmsg3 = "Lost network connection. Code 1"
                Dim ex5 As New ApplicationException(errmsg3)
                mLog4.Log4.Error(ex5)
                lblError.Text = GetLocalResourceObject("lblErrorText4").ToString()
                pnlError.Style.Item("display") = "block"
                Dim msgalert As String = $"alert('{lblError.Text}');"
                ScriptManager.RegisterStartupScript(Me, [GetType](), "Info", msgalert, True)
                Throw ex5 ' caught and displayed/Response.Redirect in calling routine
            End If

            Dim encIV As Byte() = New Byte(15) {}

            Dim encdat As Byte() = Nothing
            Dim cipherBytes As Byte() = Nothing
            ' 32 bytes is an AES-256 key; HMkey holds Wkey followed by 32 bytes of asc.Key.
            Dim Wkey As Byte() = New Byte(31) {}
            Dim HMkey As Byte() = New Byte(63) {}

            ' pwd is encrypted and sent
            ' cannot change pwd simply by resending old one as current pwd so alg always complains
            ' send random if never set, otherwise last unlocked pwd (or default if just unlocked)

            Dim temp64 As Byte() = New Byte(52) {}

            ' temp64 is split up: bytes 0-3 and 4-7 go to the record, 8-23 become the IV, and 24
            ' onward is the unlock password.
            AsyncClient.GetNonZeroBytes(temp64, 0, temp64.Length)
            Array.Copy(temp64, 8, encIV, 0, 16)

            ' Random.Next excludes its upper bound, and 24 + pwdLen must stay within the 53 bytes
            ' of temp64. The user-password branch replaces this array.
            Dim pwdLen As Integer = Gbl.rand.Next(pwdMinBytes, pwdMaxBytes) ' random length for password field
            ' not sure why it should need to be random length - can be fixed length since still pad to alg multiple
            Dim PlainBytes(pwdLen - 1) As Byte

            If csUnlockFlag Then
                Array.Copy(temp64, 24, PlainBytes, 0, pwdLen)
            Else
                PlainBytes = System.Text.Encoding.UTF8.GetBytes(tbPassword.Text.Trim()) ' with the BOM filtered out
            End If

            Dim PlainLen As Integer = PlainBytes.Length ' for 16 byte password this will be 16

            Dim msglen As Integer
            ' iobuf is shared with asc and holds both send and reply. It must fit 89 + PlainLen
            ' bytes plus padding.
            Dim iobuf As Byte() = asc.iobuf ' use static buffer rather than allocating new one

            ' DO encryption and Send
            Dim HMbytes As Byte() = Nothing

            Try ' around the using of sha256, encr

                Crypto.GetWebsiteKey(Wkey, asc.Key, AsyncClient.BFKey.Crypto, AsyncClient.BFKey.Crypto_Length)
                ' Record at offset 72: unlock flag (1 byte), random (73-76), UID (77-80), random
                ' (81-84), PlainLen (85-88), password from 89; 17 + PlainLen bytes in all.
                Array.Copy(BitConverter.GetBytes(csUnlockFlag), 0, iobuf, AsyncClient.WebsiteBData.ioUnlock_Flag, 1)
                Array.Copy(temp64, 0, iobuf, AsyncClient.WebsiteBData.ioSalt1, 4)
                Array.Copy(BitConverter.GetBytes(UID), 0, iobuf, AsyncClient.WebsiteBData.ioUserID, 4)
                Array.Copy(temp64, 4, iobuf, AsyncClient.WebsiteBData.ioSalt2, 4)
                Array.Copy(BitConverter.GetBytes(PlainLen), 0, iobuf, AsyncClient.WebsiteBData.ioPassword_Length, 4)
                Array.Copy(PlainBytes, 0, iobuf, AsyncClient.WebsiteBData.ioPassword_BData, PlainLen) ' copies over Reserved area as well

                Array.Copy(Wkey, HMkey, Wkey.Length)
                Array.Copy(asc.Key, AsyncClient.BFKey.Crypto, HMkey, Wkey.Length, 32)

                Using sha256 As New HMACSHA256(HMkey) ' hash function

                    Dim hmaclen As Integer = PlainLen + AsyncClient.WebsiteBData.ioMACdataHdrLen ' msglen we pass is length of records to encrypt + 1 + 16
                    ' The 32-byte MAC fills 40-71, just before the record, so MAC plus record is
                    ' PlainLen + 49 bytes. For example, PlainLen 16 gives 65 bytes to encrypt.
                    HMbytes = sha256.ComputeHash(iobuf, AsyncClient.WebsiteBData.ioMACdataStart, hmaclen)
                    Array.Copy(HMbytes, 0, iobuf, AsyncClient.WebsiteBData.ioMAC, AsyncClient.WebsiteBData.MAC_Length) ' Hash goes at beginning of his part - overwrites first char of password

                    Dim aesProv As AesCryptoServiceProvider = Nothing
                    Try

                        ' DirectCast throws InvalidCastException if Aes.Create returns any other
                        ' Aes class.
                        aesProv = DirectCast(Aes.Create(), AesCryptoServiceProvider)

                        Dim sizes = aesProv.LegalKeySizes
                        Dim keymax = sizes(0).MaxSize ' size in bits
                        ' The largest legal AES key size is 256 bits, matching the 32-byte Wkey.
                        aesProv.KeySize = keymax

                        keymax \= 8 ' convert to bytes
                        aesProv.Key = Wkey

                        aesProv.IV = encIV

                        Crypto.doencryption(aesProv, False, iobuf, AsyncClient.MsgBodyWebsite.EncryptedDataBData, PlainLen + AsyncClient.WebsiteBData.Message_Header_Length, encdat)

                        Dim cipherLen As Integer = encdat.Length

                        msglen = cipherLen + AsyncClient.MsgBodyWebsite.EncryptedDataBData

                        asc.MessageSize = CUInt(msglen) : asc.MessageCode = AsyncClient.CommandCodes.Website
                        asc.CurrentState = asc.MessageCode

                        ' Header: total length at 0-3 and message code at 12-15. The IV goes at
                        ' 20-35, the cipher length at 36-39 and the ciphertext from 40, e.g.
                        ' cipherLen 80 gives msglen 120.
                        Array.Copy(BitConverter.GetBytes(msglen), 0, iobuf, AsyncClient.PacketHeader.Size, 4)
                        Array.Copy(BitConverter.GetBytes(AsyncClient.CommandCodes.Website), 0, iobuf, AsyncClient.PacketHeader.Command, 4)
                        Array.Copy(encIV, 0, iobuf, AsyncClient.MsgBodyWebsite.IV, AsyncClient.MsgBodyWebsite.IV_Length)
                        Array.Copy(BitConverter.GetBytes(cipherLen), 0, iobuf, AsyncClient.MsgBodyWebsite.EncyptedData_Length, 4)
                        Array.Copy(encdat, 0, iobuf, AsyncClient.MsgBodyWebsite.EncryptedDataBData, cipherLen)

                        mLog4.Log4.Debug($"{methodName}: doing await asc.SendAsync len={asc.MessageSize}")
                        Await asc.SendAsync(CInt(asc.MessageSize), ct).ConfigureAwait(True)

                        mLog4.Log4.Debug($"{methodName}: await done for asc.SendAsync len={asc.MessageSize}")
                        asc.HeaderReceived = False : asc.BytesReceived = 0 ' prepare to get back Status
                        asc.BytesExpected = AsyncClient.PacketHeader.HeaderLength ' header only
                        asc.Bytes2Go = CInt(asc.BytesExpected - asc.BytesReceived)
                        mLog4.Log4.Debug($"{methodName}: doing await asc.ReceiveAsync for Website MessageCode={asc.MessageCode.ToString("x")} CurrentState={asc.CurrentState.ToString("x")}")
                        Await asc.ReceiveAsync(ct).ConfigureAwait(True)

                        isConnected = asc.tcpc.Client.Connected
                        mLog4.Log4.Debug($"{methodName}: completed await asc.ReceiveAsync for Website - connected={isConnected} BytesReceived={asc.BytesReceived}")

                        Array.Copy(iobuf, AsyncClient.MsgBodyWebsite.IV, encIV, 0, AsyncClient.MsgBodyWebsite.IV_Length) ' returned IV is put into 2nd 16 bytes
                        aesProv.IV = encIV ' don't need to copy since body begins 2 blocks after preamble

                        ' get count of bytes in body - will be response + padding - ENCRYPTED
                        Dim cipherLen2 As Integer = CInt(asc.MessageSize - AsyncClient.MsgBodyWebsite.EncryptedDataBData)
                        ' cipherLen2 uses asc.MessageSize as it stands after ReceiveAsync.
                        Crypto.doencryption(aesProv, True, iobuf, AsyncClient.MsgBodyWebsite.EncryptedDataBData, cipherLen2, cipherBytes)

                        ' copy response overtop of current output
                        Dim outlen As Integer = cipherBytes.Length

                        Array.Copy(cipherBytes, 0, iobuf, AsyncClient.MsgBodyWebsite.EncryptedDataBData, outlen)
                        ' The decrypted reply has the same shape as the request: MAC at 40-71,
                        ' then the record from 72, which the MAC covers.
                        HMbytes = sha256.ComputeHash(iobuf, AsyncClient.WebsiteBDataResponse.ioMACdataStart, outlen - AsyncClient.WebsiteBDataResponse.MAC_Length)

                        Dim pass As Boolean = True
                        ' No reply field is read until all 32 MAC bytes match.
                        For ix As Integer = 0 To HMbytes.Length - 1
                            Dim jx As Integer = ix + AsyncClient.WebsiteBDataResponse.ioMAC
                            If HMbytes(ix) <> iobuf(jx) Then pass = False : Exit For
                        Next

                        If Not pass Then
                            Dim ex17 As New ApplicationException("Crypto Error 12") : mLog4.Log4.Fatal(ex17) : Throw ex17
                        End If

                        msglen = outlen + AsyncClient.MsgBodyWebsite.EncryptedDataBData

                        Dim errText As String = String.Empty
                        ' Reply record: status at 72, retry at 77, error text length at 82-85 and
                        ' UTF-8 error text from 86. Any non-zero byte reads as True.
                        Dim respStat As Boolean = BitConverter.ToBoolean(iobuf, AsyncClient.WebsiteBDataResponse.ioStatus)
                        Dim Retry As Boolean = BitConverter.ToBoolean(iobuf, AsyncClient.WebsiteBDataResponse.ioRetry)
                        Dim errLen As UInteger = BitConverter.ToUInt32(iobuf, AsyncClient.WebsiteBDataResponse.ioError_Length)

                        mLog4.Log4.Debug($"{methodName}: received Website Response - sts={respStat} rtry={Retry} errlen={errLen.ToString}")

                        ' trust these values now
                        If (CLng(errLen) > msglen) OrElse (CLng(errLen) < 0) Then
                            ' errLen is unsigned, so only an error length larger than the whole
                            ' message is rejected before GetString reads it.
                            Dim ex11 As New ApplicationException("Crypto Error 13") : mLog4.Log4.Fatal(ex11) : Throw ex11
                        End If

                        ' bug trap
                        If respStat AndAlso Retry Then ' generate log message for testing
                            ' These checks only log; a true status still counts as success.
                            mLog4.Log4.Fatal("Website response inconsistency sts and rtry both true")
                        End If

                        If respStat AndAlso errLen > 0 Then
                            mLog4.Log4.Fatal("Website response inconsistency sts true but errlen non-zero")
                        End If

                        If errLen > 0 Then
                            errText = System.Text.Encoding.UTF8.GetString(iobuf, AsyncClient.WebsiteBDataResponse.ioErrorUTF8Text, CInt(errLen))
                            mLog4.Log4.Error($"{methodName}: received Website Response - errtxt={errText}")
                        End If

                        ' On success csPwdRetry and csError are left as they were; on failure
                        ' csError is empty when no error text came back.
                        If respStat Then ' no error only retry or error text
                            mLog4.Log4.Debug($"{methodName}: Setting pwdUpdateStatus True")
                            csPwdStatus = True
                        Else
                            csPwdRetry = Retry ' got from message not set above
                            csError = errText
                            ' The service's reason (e.g. a password the directory refuses) is shown with the form.
                            lblNewPwdError.Text = errText
                            pnlNewPwdError.Style.Item("display") = "block"
                            mLog4.Log4.Debug($"{methodName}: Set Me.CSError")
                        End If

                    Catch ex9 As Exception
                        ' Every failure in this block, including Crypto Error 12, is rethrown with
                        ' the message Crypto Error 13.
                        Dim ex15 As New ApplicationException("Crypto Error 13", ex9)
                        mLog4.Log4.Fatal(ex15)
                        Throw ex15 ' this is thrown from deep in the stack and only the uppermost level CatchHandler call will actually throw the exception
                        ' no lower level CatchHandlers so the uppermost one must also have a Finally clause to do the needed cleanup
                    Finally
                        ' Clear releases the provider's key and IV.
                        aesProv.Clear() : aesProv = Nothing
                    End Try

                End Using

            Catch ex4 As Exception
                mLog4.Log4.Fatal($"{methodName} encryption error", ex4)
                Throw ex4
            Finally
                ' Key, MAC and plaintext buffers are zeroed on every exit from the crypto block.
                If cipherBytes IsNot Nothing Then
                    Array.Clear(cipherBytes, 0, cipherBytes.Length) : cipherBytes = Nothing
                End If
                If encdat IsNot Nothing Then
                    Array.Clear(encdat, 0, encdat.Length) : encdat = Nothing
                End If
                If Wkey IsNot Nothing Then
                    Array.Clear(Wkey, 0, Wkey.Length) : Wkey = Nothing
                End If
                If HMkey IsNot Nothing Then
                    Array.Clear(HMkey, 0, HMkey.Length) : HMkey = Nothing
                End If
                If HMbytes IsNot Nothing Then
                    Array.Clear(HMbytes, 0, HMbytes.Length) : HMbytes = Nothing
                End If
                If PlainBytes IsNot Nothing Then
                    Array.Clear(PlainBytes, 0, PlainBytes.Length) : PlainBytes = Nothing
                End If
            End Try

        Catch ex3 As Exception
            ' Every failure ends here as "Lost network connection 3", and the earlier exception's
            ' full text replaces csError.
            csError = $"{methodName}: encountered exception: {ex3.ToString}" : mLog4.Log4.Fatal(csError) : Dim ex2 As New ApplicationException("Lost network connection 3")
            mLog4.Log4.Fatal(ex2)
            lblError.Text = GetLocalResourceObject("lblErrorText4").ToString()
            pnlError.Style.Item("display") = "block"

            Dim msgalert As String = $"alert('{lblError.Text}');"
            ScriptManager.RegisterStartupScript(Me, [GetType](), "Info", msgalert, True)
            Throw ex2 ' caught and displayed/Response.Redirect in calling routine
        Finally
            ' csBusy is cleared on every exit, including the early Returns.
            csBusy = False
        End Try
    End Function

    Friend Shared Function ComposeEstablishSessionMsg(ByRef asc As AsyncClient, ByVal flags As AsyncClient.SessionFlags) As Integer
        ComposeHeader(asc, AsyncClient.CommandCodes.WsEstab, AsyncClient.PacketLength)
        ' The establish body follows the 20-byte header: bytes 20-27 a zero 64-bit value, 28-31
        ' the value 2, and 32-35 the session flags.
        Array.Copy(BitConverter.GetBytes(CULng(0)), 0, asc.iobuf, AsyncClient.MsgBodyEstabSession.Padding_1, 8)
        Array.Copy(BitConverter.GetBytes(AsyncClient.NetworkMessageVersion), 0, asc.iobuf, AsyncClient.MsgBodyEstabSession.Version, 4)
        Array.Copy(BitConverter.GetBytes(CUInt(flags)), 0, asc.iobuf, AsyncClient.MsgBodyEstabSession.Flags, 4)
        ' This return value matches the length written at offset 0 by ComposeHeader, so keep the
        ' two in step.
        Return AsyncClient.PacketLength
    End Function
    Private Shared Sub ComposeHeader(ByRef asc As AsyncClient, ByVal cmdcd As UInt32, ByVal len As Integer)
        ' BitConverter writes in host byte order, which is little-endian on x86/x64 servers.
        ' Header layout: bytes 0-3 message length, 4-7 a fixed marker, 8-11 zero, 12-15 command
        ' code, 16-19 zero.
        System.Array.Copy(BitConverter.GetBytes(len), 0, asc.iobuf, 0, 4)
        Array.Copy(BitConverter.GetBytes(AsyncClient.PacketHeader.Magic_Value), 0, asc.iobuf, 4, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 8, 4)
        Array.Copy(BitConverter.GetBytes(cmdcd), 0, asc.iobuf, 12, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 16, 4)
    End Sub
    '
    ' PreRender(): put any final display values into the page (not the session) where they are needed, before the page is displayed
    '
    Private Sub NewPassword_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Log4.Debug("At NewPassword_PreRender" & vbCrLf)

    End Sub

    ''' <summary>
    ''' Closing the client connection ends any pending socket call on it.
    ''' </summary>
    Private Sub cbCancellationToken(asc As AsyncClient)
        asc.CloseClientConnection("Operation timed out")
    End Sub

End Class
