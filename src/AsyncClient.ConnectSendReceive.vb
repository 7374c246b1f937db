' Connects a TcpClient to the configured central server, then sends from and receives into the
' shared buffer iobuf. AsyncCSConnect tries each IPv4 address the DNS lookup returns and records
' the endpoints, writing its outcome text to sbResults. SendAsync writes the first DataLen bytes
' of iobuf. ReceiveAsync fills iobuf using the counters BytesReceived, Bytes2Go and BytesExpected,
' checks the header, then checks the body against CurrentState. Protocol errors close the
' connection through CloseClientConnection and the method returns normally. Exceptions from the
' stream are logged and rethrown to the caller.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Imports SSPR.mLog4

Partial Public Class AsyncClient
    Implements IDisposable

    ''' <summary>
    ''' Callers await it and see the outcome only through sbResults, RemoteEndPoint and the
    ''' connection fields.
    ''' </summary>
    <Obsolete("Not thread safe")>
    Public Async Function AsyncCSConnect() As Task

        ' The caller's member name tags every log line and result message from this attempt.
        Dim MemberName As String = TraceHelper.GetMemberName

        ' Clearing first makes sbResults describe only this attempt; the "Error: " or "Info: "
        ' prefix is inserted at position 0 once the outcome is known.
        sbResults.Clear()

        Dim AddrList() As System.Net.IPAddress
        Dim IPAddr As System.Net.IPAddress

        Dim IHE As System.Net.IPHostEntry

        Try

            ' The lookup is synchronous, so the awaiting caller blocks here until DNS answers or
            ' throws.
            IHE = Dns.GetHostEntry(AppConfig.CentralServer) 'NOTE: this is the .net 1.1 method of getting a hostname to avoid any potential issues with localhost lookup
            AddrList = IHE.AddressList

            ' Only IPv4 addresses are tried, in list order. A failing address only appends its
            ' exception to sbResults, and the loop moves on to the next one. The first address
            ' that connects ends the loop.
            For Each IPAddr In AddrList
                If IPAddr.AddressFamily = AddressFamily.InterNetwork Then
                    Try
                        Await Me.tcpc.ConnectAsync(IPAddr, AppConfig.CentralServerPort)
                        If Me.tcpc.Connected Then Exit For         'exits loop upon successful connect and allows LocalEndpt to be established
                    Catch ex As Exception
                        Dim ErrMsg As String = String.Format("Exception in {2} connecting to port={0} on addr={1}", AppConfig.CentralServerPort, IPAddr.ToString, MemberName)
                        sbResults.AppendLine(ErrMsg)
                        sbResults.AppendLine(ex.ToString)
                        mLog4.Log4.Fatal(ErrMsg, ex)
                    End Try
                End If
            Next

            ' Reached when the list is empty, holds no IPv4 address, or every connect failed. Exit
            ' Function skips the outcome check and final log below, so the result is "Error: "
            ' followed by any per-address exceptions.
            If Not Me.tcpc.Connected Then
                Dim ErrMsg As String = String.Format("{0}: unable to connect to ServerName={1} port={2}", MemberName, AppConfig.CentralServer, AppConfig.CentralServerPort)
                mLog4.Log4.Fatal(ErrMsg)
                sbResults.Insert(0, "Error: ")      'result begins with "Error: " if unsuccessful because otherwise StatusType Enum defaults initialized to a value of 0
                Exit Function
            End If

            Dim cSock As Socket = Me.tcpc.Client
            Dim CurStream As NetworkStream = Me.tcpc.GetStream

            ' RemoteEndPoint is what the check after the Try block tests to decide between success
            ' and failure.
            RemoteEndPoint = cSock.RemoteEndPoint
            Dim localEndPt As IPEndPoint = cSock.LocalEndPoint
            Me.localPort = localEndPt.Port
            ReportProgress(String.Format("{2}: Socket connected to {0} on port={1}", localEndPt.Address.ToString, Me.localPort.ToString, MemberName), L4Level.Info)
            ' IDString takes the form "address:port" of the local end and identifies this
            ' connection in ReceiveAsync's log lines.
            Me.IDString = String.Format("{0}:{1}", localEndPt.Address, localEndPt.Port)

        Catch ex As Exception
            ' DNS failures and other errors are recorded in sbResults rather than propagated, so
            ' the awaiting caller never sees an exception from this method.
            sbResults.AppendLine(String.Format("Exception in {0} on connecting socket for ServerName={1} port={2}", MemberName, AppConfig.CentralServer, AppConfig.CentralServerPort))
            sbResults.AppendLine(ex.ToString)
        End Try

        If IsNothing(RemoteEndPoint) Then
            Log4.Fatal(String.Format("{0}: finished address loop with localEndPoint=Nothing", MemberName))
            sbResults.Insert(0, "Error: ")      'result begins with "Error: " if unsuccessful because otherwise StatusType Enum defaults initialized to a value of 0
        Else
            Log4.Debug(String.Format("{0}: finished address loop with a localEndPoint", MemberName))
            ' For example, if the first address fails and the second connects, sbResults holds the
            ' first failure and gets "Info: ". A clean success leaves sbResults empty.
            If sbResults.Length <> 0 Then sbResults.Insert(0, "Info: ")      'result begins with "Info: " instead of Error: if there is a message
        End If

        Log4.Debug(String.Format("{0}: returning={1}", MemberName, sbResults.ToString))

    End Function

#Region "SendAsync"

    ''' <summary> Sends data. </summary>
    ''' <param name="DataLen"> Length of the data. </param>
    Public Async Function SendAsync(ByVal DataLen As Integer, ByVal CancelToken As CancellationToken) As Task

        ' Only the caller name is used, to tag the log message when the send is skipped.
        Dim TI As TraceHelper.TraceInfo = TraceHelper.GetTraceInfo

        Dim cSock As Socket = Me.tcpc.Client
        ' A disconnected socket makes the send a silent no-op rather than an error, so callers
        ' cannot tell it apart from success by the returned task.
        If Not cSock.Connected Then
            ReportProgress(String.Format("{0}: Send ignored because no longer connected", TI.CallerName), L4Level.Info)
            Exit Function
        End If

        Try

            ReportProgress("Awaiting WriteAsync with len: " & DataLen.ToString & " code: " & MessageCode.ToString("x"), L4Level.Debug)

            Dim MyStream As NetworkStream = Me.tcpc.GetStream
            ' The bytes sent are iobuf(0) through iobuf(DataLen - 1), so the caller must have
            ' filled iobuf first. A DataLen larger than iobuf makes WriteAsync throw, which is
            ' then logged and rethrown.
            Await MyStream.WriteAsync(Me.iobuf, 0, DataLen, CancelToken)

            ReportProgress("Finished WriteAsync with len: " & DataLen.ToString & " code: " & MessageCode.ToString("x"), L4Level.Debug)

        Catch ex As Exception
            ' The exception is logged and then rethrown, so the caller's await fails as well.
            ReportProgress("Exception in Send:" & ControlChars.NewLine & ex.ToString, L4Level.Fatal)
            Throw ex
        End Try

    End Function

#End Region

#Region "ReceiveAsync"

    ''' <summary>
    ''' Reads until the amount in BytesExpected has arrived, handling the header first and then the
    ''' body in the same loop. Each read lands at offset BytesReceived, so the message builds up
    ''' contiguously from iobuf(0). On entry the counter fields must already describe the header
    ''' read that is wanted.
    ''' </summary>
    Public Async Function ReceiveAsync(ByVal CancelToken As CancellationToken) As Task

        Try
            Do
                ReportProgress("Skt BeginReceive for bytes: " & Me.Bytes2Go.ToString, L4Level.Debug)

                Dim cSock As Socket = Me.tcpc.Client
                If Not cSock.Connected Then
                    ReportProgress("Receive ignored because socket no longer connected", L4Level.Debug)
                    Exit Try
                End If

                Dim MyStream As NetworkStream = Me.tcpc.GetStream
                ' ReadAsync may return fewer bytes than Bytes2Go, which is why the counters are
                ' updated and the loop repeats.
                Dim BytesRead As Int32 = Await MyStream.ReadAsync(Me.iobuf, CInt(Me.BytesReceived), Me.Bytes2Go, CancelToken)

                ReportProgress("ReadAsync on " & Me.IDString & " bytes read: " & BytesRead.ToString, L4Level.Debug)

                ' Zero bytes from a requested read means the peer closed its side, so the
                ' connection is closed here.
                If BytesRead = 0 Then
                    Me.CloseClientConnection("Read no bytes")   'not prepared to continue using the socket if no bytes received after asked for some
                    Exit Try
                End If

                Me.BytesReceived += BytesRead
                ' For example, with BytesExpected 20 and 12 bytes received so far, Bytes2Go
                ' becomes 8 and the loop reads again.
                Me.Bytes2Go = CInt(Me.BytesExpected - Me.BytesReceived)

                If Me.Bytes2Go > 0 Then
                    Continue Do    'reads more bytes before handling the message
                End If

                Dim ErrorText As String

                ' Header fields are read at PacketHeaderLayout offsets from the start of iobuf,
                ' and the message size sits at offset 0.
                If Not Me.HeaderReceived Then        'check header since all commands will have a header

                    'always check header for size and set up message then retain for use below
                    Me.MessageSize = BitConverter.ToUInt32(Me.iobuf, 0)
                    Dim SenderCheck As UInt32 = BitConverter.ToUInt32(Me.iobuf, PacketHeaderLayout.SenderCheck)
                    Dim Padding As UInt32 = BitConverter.ToUInt32(Me.iobuf, PacketHeaderLayout.Padding)
                    Me.MessageCode = BitConverter.ToUInt32(Me.iobuf, PacketHeaderLayout.MessageCode)
                    Dim Reserved As UInt32 = BitConverter.ToUInt32(Me.iobuf, PacketHeaderLayout.Reserved)

                    ' Any mismatch in the fixed check value or the zero fields rejects the packet.
                    ' A MessageSize beyond iobuf's length is also rejected, because the later body
                    ' reads into iobuf would not fit.
                    If SenderCheck <> &H2A4D456BUI OrElse Padding <> 0 OrElse Reserved <> 0 OrElse Me.MessageSize > Me.iobuf.Length Then
                        Me.CloseClientConnection("Invalid packet received")
                        Exit Try
                    End If

                    ReportProgress(String.Format("Header received for Code={1} Size={0} ", Me.MessageSize.ToString, Me.MessageCode.ToString("x")), L4Level.Info)
                    ReportProgress(String.Format("Me.MessageCode={0} Me.CurrentState={1}", Me.MessageCode.ToString("x"), Me.CurrentState.ToString("x")), L4Level.Debug)

                    ' Only the message whose code equals CurrentState is accepted; any other code
                    ' closes the connection through MyExit.
                    If Me.MessageCode <> Me.CurrentState Then
                        ErrorText = "Wrong msgcode for current state of " & Me.CurrentState.ToString("x")
                        GoTo MyExit
                    Else

                        ' MessageSize counts the header too, so the header bytes already in
                        ' BytesReceived are subtracted. For example, with 20 bytes received and
                        ' MessageSize 64, Bytes2Go becomes 44.
                        Me.BytesExpected = Me.MessageSize
                        Me.HeaderReceived = True
                        Me.Bytes2Go = CInt(Me.BytesExpected - Me.BytesReceived)

                        ' A header-only message skips the body branch and leaves through the Exit
                        ' Try below, with HeaderReceived left True.
                        If Me.Bytes2Go > 0 Then
                            ReportProgress("Need to read more: Me.Bytes2Go=" & Me.Bytes2Go.ToString, L4Level.Debug)
                            Continue Do    'will read more bytes and try again
                        Else                            'for short messages like Ack of ReadyToIdentify and ReportRequest
                            ReportProgress("All bytes should be read now", L4Level.Debug)
                        End If
                    End If

                Else                                    'Header has already been received, now handle message body
                    ReportProgress(String.Format("Body received for Code={1} Size={0} ", Me.MessageSize.ToString, Me.MessageCode.ToString("x")), L4Level.Debug)

                    If Me.MessageCode <> Me.CurrentState Then
                        ErrorText = "Wrong msgcode for current state of " & Me.CurrentState.ToString("x")
                    Else
                        Select Case Me.CurrentState
                            Case CommandCodes.WsEstab
                                ReportProgress("Case CommandCodes.WsEstab", L4Level.Debug)
                                ' Requiring the fixed fields keeps their reads inside the message.
                                ' It also keeps the subtractions in the length checks below from
                                ' going negative.
                                If Me.MessageSize < MsgBodyEstabSessionResponse.Message_Header_Length Then
                                    ErrorText = "Message too short"
                                    GoTo MyExit
                                End If
                                Dim padding_status As UInt32 = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Padding_Status)
                                If Not (padding_status = 0) Then
                                    ErrorText = "Invalid padding_status"
                                    GoTo MyExit
                                End If
                                Dim status As CommandStatus = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Status)
                                Dim version As UInt32 = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Version)
                                Dim flags As UInt32 = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Flags)
                                Dim error_length As UInt32 = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Error_Length)
                                Dim crypto_length As UInt32 = BitConverter.ToUInt32(Me.iobuf, MsgBodyEstabSessionResponse.Crypto_Length)
                                ReportProgress(String.Format("WsEstab response with padstat={0} status={1} version={2}{6}flags={3} errlen={4} cryptlen={5}", padding_status, status, version, flags, error_length, crypto_length, ControlChars.NewLine), L4Level.Debug)
                                ' The rules enforced here: error text and key bytes never appear
                                ' together, error text requires a zero status, and key bytes
                                ' require a nonzero status.
                                If error_length > 0 AndAlso crypto_length > 0 Then
                                    ErrorText = "Message inconsistency: error_length and crpyto_length both non-zero"
                                    GoTo MyExit
                                End If
                                If error_length > 0 AndAlso status <> 0 Then
                                    ErrorText = "Message inconsistency: error_length and status both non-zero"
                                    GoTo MyExit
                                End If

                                If crypto_length > 0 AndAlso status = 0 Then
                                    ErrorText = "Message inconsistency: crypto_length but status is zero"
                                    GoTo MyExit
                                End If
                                ' Each variable part must fit in the bytes after the fixed fields.
                                If error_length > Me.MessageSize - MsgBodyEstabSessionResponse.Message_Header_Length OrElse crypto_length > Me.MessageSize - MsgBodyEstabSessionResponse.Message_Header_Length Then
                                    ErrorText = "Message inconsistency: length exceeds message size"
                                    GoTo MyExit
                                End If
                                Dim index As Integer = MsgBodyEstabSessionResponse.Message_Header_Length
                                If error_length > 0 Then
                                    ' The error text must end in a NUL byte, which is left out of
                                    ' the decode. For example, an error_length of 6 decodes 5
                                    ' bytes.
                                    If Me.iobuf(index + error_length - 1) <> 0 Then
                                        ErrorText = "No NULL at end of error text"
                                        GoTo MyExit
                                    Else
                                        ErrorText = Encoding.UTF8.GetString(Me.iobuf, index, error_length - 1)
                                        ReportProgress("Error text received:" & ControlChars.NewLine & ErrorText, L4Level.Fatal)  'The Shim has encountered an error
                                        ' The text is kept in the field for callers. Flow then
                                        ' continues, and the zero status closes the connection
                                        ' below.
                                        Me.ErrorText = ErrorText
                                    End If
                                Else
                                    ' Without error text, the flags must include
                                    ' FLAG_BASIC_SECURITY and exclude both FLAG_AES_256_BREAKOUT
                                    ' and FLAG_TLS. The key length must also equal
                                    ' BFKey.Crypto_Length exactly.
                                    If (flags And CommandFlags.FLAG_BASIC_SECURITY) = CommandFlags.None Then
                                        ErrorText = "FLAG_BASIC_SECURITY not specified"
                                        GoTo MyExit
                                    ElseIf (flags And (CommandFlags.FLAG_AES_256_BREAKOUT Or CommandFlags.FLAG_TLS)) <> CommandFlags.None Then
                                        ErrorText = "FLAG_TLS not valid for website communications"
                                        GoTo MyExit
                                    ElseIf crypto_length <> BFKey.Crypto_Length Then
                                        ErrorText = "Invalid crypto length"
                                        GoTo MyExit
                                    End If
                                End If

                                If crypto_length > 0 Then 'Same on both native and website connections
                                    'need to copy session parameters to start working on hardware encryption break out session
                                    ' Only the count is logged: the bytes are the session's key material.
                                    ReportProgress("Crypto bytes received: " & crypto_length.ToString, L4Level.Debug)
                                    ' The key bytes start right after the fixed fields, at the
                                    ' same index the error text would use, and are copied into Key
                                    ' at offset BFKey.Crypto.
                                    Array.Copy(Me.iobuf, index, Me.Key, BFKey.Crypto, crypto_length)
                                End If
                                ' A zero status, which is the error-text case, ends the session
                                ' even though the message itself was well formed.
                                If status = 0 Then
                                    Me.CloseClientConnection("Status was False")
                                End If

                                ' An accepted response leaves the connection open and ends the
                                ' receive.
                                Exit Try

                            ' Website and WsEmail bodies are accepted with no parsing of their
                            ' contents.
                            Case CommandCodes.Website
                                ReportProgress("Case CommandCodes.Website", L4Level.Debug)
                                'now that connection is verified as good and session is setup, check for message
                                Exit Try
                            Case CommandCodes.WsEmail
                                ReportProgress("Case CommandCodes.WsEmail", L4Level.Debug)
                                Exit Try
                            Case Else
                                ErrorText = "Received invalid state: " & Me.CurrentState.ToString("x")
                        End Select
                    End If

                    ' Only the code mismatch and Case Else reach this line, and both have set
                    ' ErrorText.
                    GoTo MyExit
                End If

                ' Reached only after a complete header-only message.
                ReportProgress("End If 'Else HeaderReceived = False", L4Level.Debug)
                Exit Try

' This is the shared failure path: the reason is logged as fatal and the connection is closed, and
' the method returns without throwing.
MyExit:
                ReportProgress(ErrorText, L4Level.Fatal)
                Me.CloseClientConnection(ErrorText)
                Exit Try
            Loop

        Catch ex As Exception 'SocketException
            ' Socket errors and cancellation surface here. They are logged with the connection's
            ' IDString and rethrown to the caller.
            ReportProgress("Exception in ReceiveAsync on " & Me.IDString & ":" & ControlChars.NewLine & ex.ToString, L4Level.Fatal)
            Throw ex
        End Try

    End Function

#End Region

End Class
