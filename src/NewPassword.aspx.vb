Imports log4net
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


    Protected Async Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' This runs on every load, postbacks included, so UID is set before any handler or the UR
        ' property reads it.
        UID = Helper.GetValidatedSessionUID(Request, Session)   ' make sure session is still alive

        If Not IsPostBack Then
            ' Localized text is applied only on the first load. On postback the control properties
            ' come back from view state.
            SetupLocalResources()

            Log4.Debug("NewPwd First load")
        End If
    End Sub

    Private Sub SetupLocalResources()
        Dim l1 As Label, btn1 As Button, cmpVal1 As CompareValidator
        Dim cstVal1 As CustomValidator, reqVal1 As RequiredFieldValidator

        ' This takes the first Label under upUnlock, so placing another label earlier in that
        ' template would change which one gets this text.
        l1 = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", upUnlock), Label)
        l1.Text = GetLocalResourceObject("lblUaResource1.Text").ToString
        l1 = CType(Gbl.FindFirstControlRecursive("System.Web.UI.WebControls.Label", udpAddOwn), Label)
        l1.Text = GetLocalResourceObject("lblUpResource1.Text").ToString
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
        Dim tb As TextBox

        ' The check passes only when the validated value equals the first password box. On
        ' failure, focus goes back to tbPassword.
        args.IsValid = args.Value = tbPassword.Text
        Log4.Debug("At ValPwd_ServerValidate with args.IsValid=" & args.IsValid.ToString)
        If Not args.IsValid Then
            tb = tbPassword
            Gbl.upnlSetFocusAndPosition(upnlNewPwd, tb.ClientID, btnUpdatePwd.ClientID)
        End If
    End Sub
    '
    ' Handle the old style UnLock Account and Change Password via Call-Center
    '
    Private Async Sub btnUpdatePwd_Click(sender As Object, e As EventArgs) Handles btnUpdatePwd.Click
        Dim pwd As String

        ' All four flags are reset so PreRenderComplete acts only on this click's outcome.
        csError = Nothing : csUnlockFlag = False : csPwdStatus = False : csPwdRetry = False
        Log4.Debug("Start btnUpdatePwd_Click with UID=" & UID.ToString)
        pwd = tbPassword.Text
        ' Clearing the box keeps the entered password from being written back into the response.
        tbPassword.Text = ""

    End Sub

    Private Async Sub btnUnlock_Click(sender As Object, e As EventArgs) Handles btnUnlock.Click
        ' csUnlockFlag True sends PreRenderComplete down the unlock branch, giving an
        ' UnlockAccountOK record and the AccountUnlocked page.
        csError = Nothing : csUnlockFlag = True : csPwdStatus = False : csPwdRetry = False
    End Sub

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

    Private Async Function tskWsConverseWithCentServAsync(ByVal asc As AsyncClient, ct As CancellationToken) As Task
        Dim rcsb As StringBuilder = Nothing

        Dim ReadBuffer(255) As Byte
        Dim sMsg1 As String, sMsg2 As String
        Dim TimeoutSeconds As Integer
        Dim reqLen, resLen As Integer
        Dim u1, u2, u3, u4 As UInt32
        Dim nr As Integer
        Dim seForm As Integer
        Dim szse As Integer = 0

        asc.bytesReceived = 0

        Log4.Debug("Connect to CentralServices at " & asc.ClientServer.Socket.RemoteEndPoint.ToString)

        ' With a 1000 ms receive timeout, a silent server makes the Receive below throw a
        ' SocketException after about one second instead of blocking.
        asc.ClientServer.Socket.ReceiveTimeout = 1000

        Dim EstablishSessionFlags As AsyncClient.SessionFlags = AsyncClient.SessionFlags.NONE
        Dim establish As New AsyncClient.ClientServer.MessageHeader.EstablishSession.Request(False)
        ComposeEstablishSessionMsg(asc, EstablishSessionFlags)
        asc.ClientServer.Socket.Send(asc.iobuf, asc.wLen, SocketFlags.None)
        Log4.Debug("Establish header sent")

        ' bytesReceived is the count from this single Receive call, which can be fewer bytes than
        ' iobuf holds.
        asc.bytesReceived = asc.ClientServer.Socket.Receive(asc.iobuf, asc.iobuf.Length, SocketFlags.None)
        Log4.Debug("Establish response received")

        asc.HeaderReceive()
        ' A timeout of 0 means no timeout on any later Receive.
        asc.ClientServer.Socket.ReceiveTimeout = 0
        asc.ClientServer.Socket.Shutdown(SocketShutdown.Receive)

        Log4.Debug("At tsk.DoContinue = " & asc.ev.Header.Command.DoContinue.ToString)

    End Function

    Friend Shared Function ComposeEstablishSessionMsg(ByRef asc As AsyncClient, ByVal flags As AsyncClient.SessionFlags) As Integer
        ComposeHeader(asc, 131074UI, 5148)
        ' The establish body follows the 20-byte header: bytes 20-27 a zero 64-bit value, 28-31
        ' the value 2, and 32-35 the session flags.
        Array.Copy(BitConverter.GetBytes(CULng(0)), 0, asc.iobuf, 20, 8)
        Array.Copy(BitConverter.GetBytes(2), 0, asc.iobuf, 28, 4)
        Array.Copy(BitConverter.GetBytes(CUInt(flags)), 0, asc.iobuf, 32, 4)
        ' This return value matches the length written at offset 0 by ComposeHeader, so keep the
        ' two in step.
        Return 5148
    End Function
    Private Shared Sub ComposeHeader(ByRef asc As AsyncClient, ByVal cmdcd As UInt32, ByVal len As Integer)
        Dim msg As String = TraceHelper.GetMemberName("ComposeHeader")

        ' BitConverter writes in host byte order, which is little-endian on x86/x64 servers.
        ' Header layout: bytes 0-3 message length, 4-7 a fixed marker, 8-11 zero, 12-15 command
        ' code, 16-19 zero.
        System.Array.Copy(BitConverter.GetBytes(len), 0, asc.iobuf, 0, 4)
        Array.Copy(BitConverter.GetBytes(&H2A4D4553), 0, asc.iobuf, 4, 4)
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
