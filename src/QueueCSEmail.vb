''' <summary>
''' Sends one email (to, subject, body, cc, bcc) through a central server over an AsyncClient
''' socket. QueueCSMail stores the fields, links the request's timeout and disconnect tokens with a
''' 30-second limit that closes the connection, runs the exchange, and throws when csResult is not
''' Success. The exchange connects, sends an establish-session message, builds the salted,
''' length-prefixed payload in asc.iobuf, MACs it with HMAC-SHA256, AES-encrypts and sends it, then
''' decrypts and MAC-checks the reply and reads its status and error text. csBusy, csResult and
''' csError are instance state shared by both methods, so one instance runs one send at a time.
''' </summary>
Public Class QueueCSEmail

    ''' <summary>
    ''' Passed to CancelAfter in QueueCSMail, so the whole exchange gets at most 30 seconds unless a
    ''' request token fires earlier.
    ''' </summary>
    Private Const asyncWsEmailTimeoutMillisecs As Integer = 30000 ' 30000 used
    ''' <summary>
    ''' Set to the connect failure text, the server's error text or an exception summary;
    ''' QueueCSMail uses it as the message of the exception it throws.
    ''' </summary>
    Private csError As String = String.Empty
    ''' <summary>
    ''' Reset to Send_Error at the start of each exchange and set to Success only when the decrypted
    ''' reply says so; a busy return leaves the value from the previous run.
    ''' </summary>
    Private csResult As Email.SentAlertResult
    ''' <summary>
    ''' Guards against a second exchange starting on this instance while one is in progress; cleared
    ''' in the exchange's Finally.
    ''' </summary>
    Private csBusy As Boolean

    ''' <summary>
    ''' Copies of the QueueCSMail arguments, read by the exchange and encoded as UTF-16 when the
    ''' payload is built.
    ''' </summary>
    Private _mTo As String
    Private _mSub As String
    Private _mBod As String
    Private _mCc As String
    Private _mBcc As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns quietly when there is no current HttpContext; otherwise it either completes with
    ''' csResult Success or throws, either the exchange's own exception or an ApplicationException
    ''' carrying csError.
    ''' </summary>
    Public Async Function QueueCSMail(ByVal mTo As String,
                                      ByVal mSub As String,
                                      ByVal mBod As String,
                                      ByVal mCc As String,
                                      ByVal mBcc As String,
                                      ByVal timedOutToken As Threading.CancellationToken,
                                      ByVal clientDisconnectedToken As Threading.CancellationToken) As Task

        ' Outside a request nothing is queued; alerts from anonymous pages (the user has forgotten the password) are.
        If Web.HttpContext.Current Is Nothing Then Exit Function

        _mTo = mTo : _mSub = mSub : _mBod = mBod : _mCc = mCc : _mBcc = mBcc
        ' The request's tokens and asyncWsEmailTimeoutMillisecs end the exchange by closing the
        ' connection through cbCancellationToken.
        Using asc As New AsyncClient(), cts = Threading.CancellationTokenSource.CreateLinkedTokenSource(timedOutToken, clientDisconnectedToken)
            ' Whichever comes first (request timeout, client disconnect or 30 seconds) cancels the
            ' linked token and fires the registered callback.
            cts.CancelAfter(asyncWsEmailTimeoutMillisecs)
            ' The registration is disposed before asc and cts, so the close callback cannot run
            ' after the exchange has finished and the client is disposed.
            Using cts.Token.Register(Sub() cbCancellationToken(asc))
                Await tskEMConverseWithCentServAsync(asc, cts.Token)
            End Using
        End Using
        ' Needed because a connect failure returns normally with csError set and csResult still
        ' Send_Error; this turns it into an exception for the caller.
        If csResult <> Email.SentAlertResult.Success Then Throw New ApplicationException(csError)

    End Function

    ''' <summary>
    ''' Runs on the token's callback; closing the connection is what makes a pending SendAsync or
    ''' ReceiveAsync end once the time limit or a request token fires.
    ''' </summary>
    Private Sub cbCancellationToken(ByVal asc As AsyncClient)

        asc.CloseClientConnection("Operation timed out")

    End Sub

    Private Async Function tskEMConverseWithCentServAsync(ByVal asc As AsyncClient,
                                                          ByVal ct As Threading.CancellationToken) As Task
        Dim methodName As String = TraceHelper.GetMemberName("tskEMConverseWithCentServAsync")
        ' A busy return does not wait for the running exchange, and the caller then checks
        ' whatever csResult already holds.
        If csBusy Then
            Log4.Debug(String.Format("{0}: Just returning because busy", methodName))
            Return
        End If
        Try
            csBusy = True
            ' Pessimistic default, so every early return or exception leaves the result as a
            ' failure.
            csResult = Email.SentAlertResult.Send_Error

            Log4.Debug(String.Format("{0}: about to Await asc.AsyncCSConnect()", methodName))
            Await asc.AsyncCSConnect()

            Dim Result As String = asc.sbResults.ToString()
            Log4.Debug(String.Format("{0}: did Await asc.AsyncCSConnect() result: {1}", methodName, Result))
            ' Any text AsyncClient gathered in sbResults during connect counts as failure and is
            ' returned as csError without throwing.
            If Not String.IsNullOrWhiteSpace(Result) Then
                csError = Result
                Return
            End If

            ' A freshly connected client must report state 0; anything else is treated as a
            ' protocol error.
            If Not asc.CurrentState = 0 Then
                Dim exp2 As New ApplicationException("A protocol error has occurred - code 1")
                Log4.Fatal(exp2)
                Throw exp2
            End If

            asc.CurrentState = AsyncClient.CommandCodes.WsEstab

            Dim fct As AsyncClient.SessionFlags = AsyncClient.SessionFlags.FLAG_BASIC_SECURITY
            ' Writes the establish message into asc.iobuf and returns the byte count that
            ' SendAsync sends; MessageCode is then copied from the WsEstab state.
            Dim estabMsgLen As Integer = NewPassword.ComposeEstablishSessionMsg(asc, fct)
            asc.MessageCode = asc.CurrentState

            Log4.Debug(String.Format("{0}: doing await asc.SendAsync", methodName))
            Await asc.SendAsync(estabMsgLen, ct)
            Log4.Debug(String.Format("{0}: completed await asc.SendAsync", methodName))

            ' Reset before every receive: the reply is read header first, so BytesExpected and
            ' Bytes2Go both start at the header length with nothing received.
            asc.HeaderReceived = False
            asc.BytesReceived = 0
            asc.BytesExpected = AsyncClient.PacketHeader.HeaderLength ' size of msg sovhd
            asc.Bytes2Go = CInt(asc.BytesExpected - asc.BytesReceived)

            Log4.Debug(String.Format("{0}: doing await asc.ReceiveAsync for Estab", methodName))
            asc.ErrorText = String.Empty
            Await asc.ReceiveAsync(ct).ConfigureAwait(True)

            Dim sock As Net.Sockets.Socket = asc.tcpc.Client
            Dim connected As Boolean = sock.Connected
            Log4.Debug(String.Format("{0}: completed await asc.ReceiveAsync for Estab - connected={1}", methodName, connected))
            ' A dropped socket after the establish reply stops here; the outer catch rewraps this
            ' as "Lost network connection 3".
            If Not connected Then
                Dim exp2 As New ApplicationException("Lost network connection. Code 1")
                Log4.Error(exp2)
                Throw exp2
            End If

            ' VB bounds are upper indexes: IVdata is 16 bytes, Key 32, mkey 64 and doneiv 25.
            Dim IVdata(15) As Byte
            Dim plainblock As Byte() = Nothing
            Dim encblock As Byte() = Nothing
            Dim Key(31) As Byte
            Dim mkey(63) As Byte
            Dim doneiv(24) As Byte

            ' doneiv bytes 0-3 become Salt1, bytes 4-7 Salt2 and bytes 8-23 the AES IV; index 24
            ' is not read here.
            AsyncClient.GetNonZeroBytes(doneiv, 0, doneiv.Length)
            Array.Copy(doneiv, 8, IVdata, 0, 16)

            ' Unicode means UTF-16, so each length is twice the character count, e.g. a
            ' 5-character address gives 10 bytes.
            Dim toBytes As Byte() = Text.Encoding.Unicode.GetBytes(_mTo)
            Dim subBytes As Byte() = Text.Encoding.Unicode.GetBytes(_mSub)
            Dim bodBytes As Byte() = Text.Encoding.Unicode.GetBytes(_mBod)
            Dim ccBytes As Byte() = Text.Encoding.Unicode.GetBytes(_mCc)
            Dim bccBytes As Byte() = Text.Encoding.Unicode.GetBytes(_mBcc)
            ' buf is the client's own I/O buffer, so every write below goes straight into the
            ' message SendAsync will send.
            Dim buf As Byte() = asc.iobuf
            Dim csbuf() As Byte = Nothing

            Try
                ' Fills the 32-byte AES Key from the session key material in asc.Key starting at
                ' BFKey.Crypto.
                Crypto.GetWebsiteKey(Key, asc.Key, AsyncClient.BFKey.Crypto, AsyncClient.BFKey.Crypto_Length)

                ' CUShort throws OverflowException above 65535 bytes (32767 characters), which
                ' ends in the outer catch. Offsets pack the fields back to back: to 10, subject 8,
                ' body 100 bytes give subOff 10, bodOff 18, ccOff 118.
                Dim toLen As UShort = CUShort(toBytes.Length)
                Dim subOff As Integer = toLen
                Dim subLen As UShort = CUShort(subBytes.Length)
                Dim bodOff As Integer = subOff + subLen
                Dim bodLen As UShort = CUShort(bodBytes.Length)
                Dim ccOff As Integer = bodOff + bodLen
                Dim ccLen As UShort = CUShort(ccBytes.Length)
                Dim bccOff As Integer = ccOff + ccLen
                Dim bccLen As UShort = CUShort(bccBytes.Length)
                Dim payloadLen As Integer = bccOff + bccLen

                ' Fixed header fields: the two random salts and the 2-byte length of each text
                ' field, so the receiver can split the packed text.
                Array.Copy(doneiv, 0, buf, AsyncClient.WsEmailBData.ioSalt1, 4)
                Array.Copy(BitConverter.GetBytes(toLen), 0, buf, AsyncClient.WsEmailBData.ioemlTo_Len, 2)
                Array.Copy(BitConverter.GetBytes(subLen), 0, buf, AsyncClient.WsEmailBData.iosubj_Len, 2)
                Array.Copy(doneiv, 4, buf, AsyncClient.WsEmailBData.ioSalt2, 4)
                Array.Copy(BitConverter.GetBytes(bodLen), 0, buf, AsyncClient.WsEmailBData.iomsg_Len, 2)
                Array.Copy(BitConverter.GetBytes(ccLen), 0, buf, AsyncClient.WsEmailBData.ioemlCc_Len, 2)
                Array.Copy(BitConverter.GetBytes(bccLen), 0, buf, AsyncClient.WsEmailBData.ioemlBcc_Len, 2)
                Array.Copy(toBytes, 0, buf, AsyncClient.WsEmailBData.ioeml_BData, toLen)
                Array.Copy(subBytes, 0, buf, AsyncClient.WsEmailBData.ioeml_BData + subOff, subLen)
                Array.Copy(bodBytes, 0, buf, AsyncClient.WsEmailBData.ioeml_BData + bodOff, bodLen)
                Array.Copy(ccBytes, 0, buf, AsyncClient.WsEmailBData.ioeml_BData + ccOff, ccLen)
                Array.Copy(bccBytes, 0, buf, AsyncClient.WsEmailBData.ioeml_BData + bccOff, bccLen)

                ' mkey is Key followed by the same 32 bytes of asc.Key, a 64-byte HMAC key reused
                ' later to check the reply.
                Array.Copy(Key, mkey, Key.Length)
                Array.Copy(asc.Key, AsyncClient.BFKey.Crypto, mkey, Key.Length, 32)

                Using msgAuthCode As New Security.Cryptography.HMACSHA256(mkey) ' Init a MAC for this data payload
                    ' The MAC covers the plaintext from ioMACdataStart over the packed text plus
                    ' ioMACdataHdrLen header bytes; it is computed and stored at ioMAC before
                    ' encryption, so the MAC itself is encrypted too.
                    Dim csLen As Integer = bccOff + bccLen + AsyncClient.WsEmailBData.ioMACdataHdrLen
                    Dim csuboff As Integer = AsyncClient.WsEmailBData.ioMACdataStart ' start at end of sov hdr
                    Log4.Debug(String.Format("{0} computing MAC strt={1} len={2}", methodName, csuboff, csLen))
                    csbuf = msgAuthCode.ComputeHash(buf, csuboff, csLen)
                    csuboff = AsyncClient.WsEmailBData.ioMAC
                    Log4.Debug(String.Format("{0} copying MAC to buf at strt={1}", methodName, csuboff))
                    Array.Copy(csbuf, 0, buf, AsyncClient.WsEmailBData.ioMAC, AsyncClient.WsEmailBData.MAC_Length)

                    Dim AesCSP As Security.Cryptography.AesCryptoServiceProvider = Nothing
                    Try
                        ' The key size is set to the first legal range's maximum, which matches
                        ' the 32-byte Key assigned next.
                        AesCSP = DirectCast(Security.Cryptography.Aes.Create(), Security.Cryptography.AesCryptoServiceProvider)
                        Dim s() As Security.Cryptography.KeySizes = AesCSP.LegalKeySizes

                        Dim KeyMax As Integer = s(0).MaxSize
                        AesCSP.KeySize = KeyMax
                        KeyMax = KeyMax \ 8 ' in bytes

                        AesCSP.Key = Key
                        AesCSP.IV = IVdata

                        ' The False direction handles the outbound block: payload plus
                        ' Message_Header_Length bytes from EncryptedDataBData go in, and
                        ' plainblock receives the block that is copied back and sent.
                        Crypto.doencryption(AesCSP, False, buf, AsyncClient.MsgBodyWsEmail.EncryptedDataBData, payloadLen + AsyncClient.WsEmailBData.Message_Header_Length, plainblock)
                        Dim plainblockLen As Integer = plainblock.Length
                        ' Total message size is the block length plus the offset where encrypted
                        ' data starts, e.g. a 272-byte block at offset 40 gives 312.
                        Dim msg As Integer = plainblockLen + AsyncClient.MsgBodyWsEmail.EncryptedDataBData
                        asc.MessageSize = CUInt(msg)
                        asc.MessageCode = AsyncClient.CommandCodes.WsEmail
                        asc.CurrentState = asc.MessageCode

                        ' The packet header and message body fields (size, command, IV and block
                        ' length) are written around the block; the IV travels in clear so the
                        ' receiver can decrypt.
                        Array.Copy(BitConverter.GetBytes(msg), 0, buf, AsyncClient.PacketHeader.Size, 4)
                        Array.Copy(BitConverter.GetBytes(AsyncClient.CommandCodes.WsEmail), 0, buf, AsyncClient.PacketHeader.Command, 4)
                        Array.Copy(IVdata, 0, buf, AsyncClient.MsgBodyWsEmail.IV, AsyncClient.MsgBodyWsEmail.IV_Length) ' IV Copy
                        Array.Copy(BitConverter.GetBytes(plainblockLen), 0, buf, AsyncClient.MsgBodyWsEmail.EncyptedData_Length, 4)
                        Array.Copy(plainblock, 0, buf, AsyncClient.MsgBodyWsEmail.EncryptedDataBData, plainblockLen)

                        Log4.Debug(String.Format("{0}: doing await asc.SendAsync len={1}", methodName, asc.MessageSize))
                        Await asc.SendAsync(CInt(asc.MessageSize), ct).ConfigureAwait(True)

                        Log4.Debug(String.Format("{0}: await done for asc.SendAsync len={1}", methodName, asc.MessageSize))

                        asc.HeaderReceived = False
                        asc.BytesReceived = 0
                        asc.BytesExpected = AsyncClient.PacketHeader.HeaderLength ' size of msg sovhd
                        asc.Bytes2Go = CInt(asc.BytesExpected - asc.BytesReceived)

                        Log4.Debug(String.Format("{0}: doing await asc.ReceiveAsync for WsEmail MessageCode={1} CurrentState={2}", methodName, asc.MessageCode.ToString("x"), asc.CurrentState.ToString("x")))
                        Await asc.ReceiveAsync(ct).ConfigureAwait(True)

                        connected = asc.tcpc.Client.Connected
                        Log4.Debug(String.Format("{0}: completed await asc.ReceiveAsync for WsEmail - connected={1} BytesReceived={2}", methodName, connected, asc.BytesReceived))

                        ' The reply carries its own IV at the same offset, so the AES object's IV
                        ' is replaced before decrypting.
                        Array.Copy(buf, AsyncClient.MsgBodyWsEmail.IV, IVdata, 0, AsyncClient.MsgBodyWsEmail.IV_Length)
                        Log4.Debug("IV: " & BitConverter.ToString(IVdata, 0, 16))

                        AesCSP.IV = IVdata

                        ' The encrypted length is derived from asc.MessageSize as it stands after
                        ' ReceiveAsync, minus the data offset.
                        Dim dlen As Integer = CInt(asc.MessageSize - AsyncClient.MsgBodyWsEmail.EncryptedDataBData)
                        Log4.Debug(String.Format("ilen={0} asc.MessageSize={1}", dlen.ToString(), asc.MessageSize.ToString()))
                        Crypto.doencryption(AesCSP, True, buf, AsyncClient.MsgBodyWsEmail.EncryptedDataBData, dlen, encblock)

                        Dim encblocklen As Integer = encblock.Length
                        Log4.Debug(String.Format("dclen={0}", encblocklen.ToString()))
                        ' The decrypted block overwrites the ciphertext, so the
                        ' WsEmailBDataResponse offsets read plaintext.
                        Array.Copy(encblock, 0, buf, AsyncClient.MsgBodyWsEmail.EncryptedDataBData, encblocklen)
                        ' Recomputes the reply MAC with the same HMAC key over the response region
                        ' minus the MAC bytes, then compares it byte by byte with the MAC at
                        ' ioMAC; the first mismatch is logged and stops the loop.
                        csbuf = msgAuthCode.ComputeHash(buf, AsyncClient.WsEmailBDataResponse.ioMACdataStart, encblocklen - AsyncClient.WsEmailBDataResponse.MAC_Length)
                        Dim isgood As Boolean = True

                        For i As Integer = 0 To csbuf.Length - 1
                            Dim ix As Integer = i + AsyncClient.WsEmailBDataResponse.ioMAC
                            If Not (csbuf(i) = buf(ix)) Then
                                isgood = False
                                Log4.Debug(String.Format("idx={0} idx2={3} mac={1} buf={2}", i.ToString(), csbuf(i).ToString(), buf(ix).ToString(), ix.ToString()))
                                Exit For
                            End If
                        Next
                        If Not isgood Then
                            Dim exp2 As New ApplicationException("Crypto Error 12")
                            Log4.Fatal(exp2)
                            Throw exp2
                        End If

                        ' Reply size after decryption, used only as the upper bound for the error
                        ' length.
                        msg = encblocklen + AsyncClient.MsgBodyWsEmail.EncryptedDataBData ' new message size value.

                        Dim sbresult As String = String.Empty
                        ' A 2-byte status at ioStatus is cast straight to SentAlertResult.
                        Dim stsCode As Short = BitConverter.ToInt16(buf, AsyncClient.WsEmailBDataResponse.ioStatus)
                        Dim sts As Email.SentAlertResult = CType(stsCode, Email.SentAlertResult)
                        Dim errlen As UInt32 = BitConverter.ToUInt32(buf, AsyncClient.WsEmailBDataResponse.ioError_Length)

                        Log4.Debug(String.Format("{0}: received WsEmail Response - sts={1} errlen={2}", methodName, sts.ToString(), errlen.ToString()))
                        ' An error length larger than the decrypted message is rejected before it
                        ' can drive the text read below.
                        If errlen > msg OrElse errlen < 0 Then
                            Dim exp2 As New ApplicationException("Crypto Error 13")
                            Log4.Fatal(exp2)
                            Throw exp2
                        End If
                        ' The inconsistency is only logged; a Success status still wins.
                        If sts = Email.SentAlertResult.Success AndAlso errlen > 0 Then
                            Log4.Fatal("WsEmail response inconsistency sts Success but errlen non-zero")
                        End If
                        If errlen > 0 Then
                            ' Reply error text is UTF-8, unlike the UTF-16 request fields.
                            sbresult = Text.Encoding.UTF8.GetString(buf, AsyncClient.WsEmailBDataResponse.ioErrorUTF8Text, CInt(errlen))
                            Log4.Error(String.Format("{0}: received WsEmail Response - errtxt={1}", methodName, sbresult))
                        End If

                        If sts = Email.SentAlertResult.Success Then
                            Log4.Debug(String.Format("{0}: Setting  Me.csResult Success", methodName))
                            csResult = Email.SentAlertResult.Success
                        Else
                            csResult = Email.SentAlertResult.Send_Error
                            csError = sbresult
                            Log4.Debug(String.Format("{0}: Set Me.CSError", methodName))
                        End If
                    Catch cryptEx As Exception
                        ' Every failure in the AES block, including the MAC and length checks
                        ' above, is rewrapped as "Crypto Error 13".
                        Dim exp As New ApplicationException("Crypto Error 13", cryptEx)
                        Log4.Fatal(exp)
                        Throw exp
                    Finally
                        ' Clear releases the AES key material whether the exchange succeeded or
                        ' failed.
                        AesCSP.Clear()
                        AesCSP = Nothing
                    End Try
                End Using 'msgAuthCode
            Catch encEx As Exception
                Log4.Fatal(String.Format("{0} encryption error", methodName), encEx)
                Throw encEx
            Finally
                ' Zeroes each key, block and MAC buffer on both success and failure.
                If encblock IsNot Nothing Then
                    Array.Clear(encblock, 0, encblock.Length)
                    encblock = Nothing
                End If
                If plainblock IsNot Nothing Then
                    Array.Clear(plainblock, 0, plainblock.Length)
                    plainblock = Nothing
                End If
                If Key IsNot Nothing Then
                    Array.Clear(Key, 0, Key.Length)
                    Key = Nothing
                End If
                If mkey IsNot Nothing Then
                    Array.Clear(mkey, 0, mkey.Length)
                    mkey = Nothing
                End If
                If csbuf IsNot Nothing Then
                    Array.Clear(csbuf, 0, csbuf.Length)
                    csbuf = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Every exception ends here: its full text goes to csError and the log, and callers
            ' see only "Lost network connection 3".
            csError = String.Format("{0}: encountered exception: {1}", methodName, ex.ToString)
            Log4.Fatal(csError)
            Dim exp2 As New ApplicationException("Lost network connection 3")
            Log4.Fatal(exp2)
            Throw exp2
        Finally
            ' Reset in Finally so a failed exchange does not leave the instance permanently busy.
            csBusy = False
        End Try
    End Function

    ''' <summary>
    ''' Writes an establish-session message into asc.iobuf: a header with command &amp;H20002 and
    ''' length &amp;H141C, then an 8-byte zero at offset 20, the Int32 2 at offset 28 and the flags
    ''' at 32; returns the same length.
    ''' </summary>
    Private Function ComposeEstablishSessionMsg(ByRef asc As AsyncClient,
                                                ByVal flags As AsyncClient.SessionFlags) As Integer

        ComposeHeader(asc, &H20002, &H141C)
        Array.Copy(BitConverter.GetBytes(0UL), 0, asc.iobuf, 20, 8)
        Array.Copy(BitConverter.GetBytes(2), 0, asc.iobuf, 28, 4)
        Array.Copy(BitConverter.GetBytes(flags), 0, asc.iobuf, 32, 4)
        Return &H141C
    End Function

    ''' <summary>
    ''' Writes the 20-byte MSG_HDR at the start of asc.iobuf as five 4-byte BitConverter fields:
    ''' length, magic, version 0, command and reserved 0.
    ''' </summary>
    Private Sub ComposeHeader(ByRef asc As AsyncClient,
                              ByVal cmdcd As UInteger,
                              ByVal len As Integer)

        Dim fn = TraceHelper.GetMemberName("ComposeHeader")

        ' From wire-format.h:
        '   typedef struct
        '   {
        '       int length;            /* length of contents of MSG_HDR */
        '       ULONG magic;           /* no real meaning - for sanity check */
        '       int version;           /* version of this structure */
        '       ULONG cmd;             /* indicates which command is to be executed */
        '       int reserved;          /* place holder */
        '   } MSG_HDR;

        Array.Copy(BitConverter.GetBytes(len), 0, asc.iobuf, 0, 4)
        ' Constant magic value, written unchanged into every header as the sanity field the header
        ' comment describes.
        Array.Copy(BitConverter.GetBytes(&H2A4D4553), 0, asc.iobuf, 4, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 8, 4)
        Array.Copy(BitConverter.GetBytes(cmdcd), 0, asc.iobuf, 12, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 16, 4)
    End Sub

End Class
