' Holds the connection state and wire layout for a client that exchanges fixed 5148-byte packets
' over TCP, optionally through an SslStream. Nested enums give the byte offsets of a 20-byte
' packet header and of each message body. The encrypted-body layouts are given relative to their
' own start and, as the io-prefixed members, absolute within the packet. Before a packet goes out,
' EncryptBuf stamps a sequence number and length into Key and fills the header IV with random
' bytes. CloseClientConnection and Dispose both tear down the socket, and each step logs through
' ReportProgress.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Principal
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Partial Public Class AsyncClient
    Implements IDisposable
    ''' <summary>
    ''' iobuf is allocated at this size, and the session-establish layout pads its body to fill
    ''' exactly this many bytes.
    ''' </summary>
    Public Const PacketLength As Integer = 5148

#Region "Protocol Constants"
    Public Const NetworkMessageVersion As Integer = 2

    ''' <summary>
    ''' Command values sit in groups: the three old codes are 0, 1 and 2, session and account
    ''' commands start at &amp;H10000, and website commands start at &amp;H20000.
    ''' </summary>
    Public Enum CommandCodes
        Old_0
        Old_1
        Old_2

        Establish_Session = &H10000
        Establish_Account_Identity = &H10001
        Get_Next_Question = &H10002
        User_Response_To_Question = &H10003
        Reset_Account_Password = &H10004
        Unlock_Account = &H10005

        Website = &H20000
        WsEmail = &H20001
        WsEstab = &H20002

    End Enum

    Public Enum LegacyMessage
        Message_Length = PacketLength
    End Enum

    ''' <summary>
    ''' Header fields are four bytes each, at offsets 0, 4, 8, 12 and 16, so the header ends at 20;
    ''' the 8-byte IV follows at 20 and body data starts at 28.
    ''' </summary>
    Public Enum PacketHeader
        Size = 0
        Magic = 4
        Encryption_Type = 8
        Command = 12
        Checksum = 16
        HeaderLength = 20

        BFIV = 20
        BFIV_Length = 8

        BFData = BFIV + BFIV_Length


        ' currently the last thing defined in the header
        Magic_Value = &H2A4D4553
    End Enum

    ''' <summary>
    ''' Layout of Key: sequence number in bytes 0-1, packet length in 2-5, then 50 crypto bytes.
    ''' That gives Size 56, the length of Key.
    ''' </summary>
    Public Enum BFKey
        SeqNum = 0
        SeqNum_Length = 2
        PakLen = SeqNum + SeqNum_Length
        PakLen_Length = 4
        Crypto = PakLen + PakLen_Length
        Crypto_Length = 50
        Size = Crypto + Crypto_Length
    End Enum

    ''' <summary>
    ''' Offsets here count from the start of the decrypted body: MAC 0, flag 32, Salt1 33, UserID
    ''' 37, Salt2 41, password length 45, password bytes 49.
    ''' </summary>
    Public Enum WebsiteBData
        MAC = 0
        MAC_Length = 32

        Unlock_Flag = MAC + MAC_Length
        Unlock_Flag_Length = 1

        Salt1 = Unlock_Flag + Unlock_Flag_Length
        Salt1_Length = 4

        UserID = Salt1 + Salt1_Length
        UserID_Length = 4

        Salt2 = UserID + UserID_Length
        Salt2_Length = 4

        Password_Length = Salt2 + Salt2_Length
        Password_Length_Length = 4
        Password_BData = Password_Length + Password_Length_Length

        Message_Header_Length = Password_BData

        'Legacy definitions
        ioMAC = MsgBodyWebsite.Message_Header_Length
        ''' <summary>
        ''' The io members add the 40-byte website body header (20 header + 16 IV + 4 length), so
        ''' ioMAC is 40 and ioUnlock_Flag is 72 within the whole packet.
        ''' </summary>
        ioUnlock_Flag = ioMAC + MAC_Length
        ioSalt1 = ioUnlock_Flag + Unlock_Flag_Length
        ioUserID = ioSalt1 + Salt1_Length
        ioSalt2 = ioUserID + UserID_Length
        ioPassword_Length = ioSalt2 + Salt2_Length
        ioPassword_BData = ioPassword_Length + Password_Length_Length

        ioMACdataStart = ioUnlock_Flag
        ''' <summary>
        ''' This is the span from the unlock flag up to the password bytes, 89 - 72 = 17 bytes,
        ''' which covers the fixed fields that follow the MAC.
        ''' </summary>
        ioMACdataHdrLen = ioPassword_BData - ioMACdataStart

    End Enum

    ''' <summary>
    ''' Reply body offsets are MAC 0, Status 32, Salt1 33, Retry 37, Salt2 38, error length 42 and
    ''' error text 46.
    ''' </summary>
    Public Enum WebsiteBDataResponse
        MAC = 0
        MAC_Length = 32

        Status = MAC + MAC_Length
        Status_Length = 1
        Salt1 = Status + Status_Length
        Salt1_Length = 4
        Retry = Salt1 + Salt1_Length
        Retry_Length = 1
        Salt2 = Retry + Retry_Length
        Salt2_Length = 4
        Error_Length = Salt2 + Salt2_Length
        Error_Length_Length = 4
        ErrorUTF8Text = Error_Length + Error_Length_Length
        Message_Header_Length = ErrorUTF8Text

        'Legacy definitions
        ioMAC = MsgBodyWebsite.Message_Header_Length
        ioStatus = ioMAC + MAC_Length
        ioSalt1 = ioStatus + Status_Length
        ioRetry = ioSalt1 + Salt1_Length
        ioSalt2 = ioRetry + Retry_Length
        ioError_Length = ioSalt2 + Salt2_Length
        ioErrorUTF8Text = ioError_Length + Error_Length_Length
        ioMessage_Header_Length = ioErrorUTF8Text

        ioMACdataStart = ioStatus
        ''' <summary>
        ''' Absolute offsets run from ioStatus 72 to ioErrorUTF8Text 86, giving 14 bytes of fixed
        ''' fields after the MAC.
        ''' </summary>
        ioMACdataHdrLen = ioMessage_Header_Length - ioMACdataStart
    End Enum

    ''' <summary>
    ''' Each of the five email length fields is 2 bytes, and the fixed part ends at eml_BData 50,
    ''' after which the variable data follows.
    ''' </summary>
    Public Enum WsEmailBData
        MAC = 0
        MAC_Length = 32
        Salt1 = MAC + MAC_Length
        Salt1_Length = 4

        emlTo_Length_idx = Salt1 + Salt1_Length
        emlTo_Length_Length = 2
        subj_Length_idx = emlTo_Length_idx + emlTo_Length_Length
        subj_Length_Length = 2
        Salt2 = subj_Length_idx + subj_Length_Length
        Salt2_Length = 4
        msg_Length_idx = Salt2 + Salt2_Length
        msg_Length_Length = 2
        emlCc_Length_idx = msg_Length_idx + msg_Length_Length
        emlCc_Length_Length = 2
        emlBcc_Length_idx = emlCc_Length_idx + emlCc_Length_Length
        emlBcc_Length_Length = 2

        eml_BData = emlBcc_Length_idx + emlBcc_Length_Length

        Message_Header_Length = eml_BData

        'Legacy definitions
        ioMAC = MsgBodyWsEmail.Message_Header_Length
        ioSalt1 = ioMAC + MAC_Length
        ioemlTo_Len = ioSalt1 + Salt1_Length
        iosubj_Len = ioemlTo_Len + emlTo_Length_Length
        ioSalt2 = iosubj_Len + subj_Length_Length
        iomsg_Len = ioSalt2 + Salt2_Length
        ioemlCc_Len = iomsg_Len + msg_Length_Length
        ioemlBcc_Len = ioemlCc_Len + emlCc_Length_Length
        ioeml_BData = ioemlBcc_Len + emlBcc_Length_Length

        ioMACdataStart = ioSalt1
        ''' <summary>
        ''' With the 40-byte WsEmail body header, ioSalt1 is 72 and ioeml_BData is 90, so this span
        ''' is 18 bytes.
        ''' </summary>
        ioMACdataHdrLen = ioeml_BData - ioMACdataStart
    End Enum

    ''' <summary>
    ''' Unlike the website reply, Status here is 4 bytes wide, and error text begins at 48.
    ''' </summary>
    Public Enum WsEmailBDataResponse
        MAC = 0
        MAC_Length = 32
        Salt1 = MAC + MAC_Length
        Salt1_Length = 4
        Status = Salt1 + Salt1_Length
        Status_Length = 4
        Salt2 = Status + Status_Length
        Salt2_Length = 4
        Error_Length = Salt2 + Salt2_Length
        Error_Length_Length = 4
        ErrorUTF8Text = Error_Length + Error_Length_Length

        Message_Header_Length = ErrorUTF8Text

        'Legacy definitions
        ioMAC = MsgBodyWsEmail.Message_Header_Length
        ioSalt1 = ioMAC + MAC_Length
        ioStatus = ioSalt1 + Salt1_Length
        ioSalt2 = ioStatus + Status_Length
        ioError_Length = ioSalt2 + Salt2_Length
        ioErrorUTF8Text = ioError_Length + Error_Length_Length

        ioMessage_Header_Length = ioErrorUTF8Text

        ioMACdataStart = ioSalt1
        ''' <summary>
        ''' ioSalt1 is 72 and ioErrorUTF8Text is 88, so the fixed fields after the MAC span 16
        ''' bytes.
        ''' </summary>
        ioMACdataHdrLen = ioMessage_Header_Length - ioMACdataStart
    End Enum

    ''' <summary>
    ''' The body follows the 20-byte header with 8 padding bytes, Version at 28 and Flags at 32,
    ''' then 5112 padding bytes from 36, so the request always fills PacketLength.
    ''' </summary>
    Public Enum MsgBodyEstabSession
        Padding_1 = PacketHeader.HeaderLength
        Padding_1_Length = 8
        Version = Padding_1 + Padding_1_Length
        Version_Length = 4
        Flags = Version + Version_Length
        Flags_Length = 4
        Padding_2 = Flags + Flags_Length
        Padding_2_Length = PacketLength - Padding_2
        Message_Length = PacketLength
    End Enum

    ''' <summary>
    ''' Fields run Status 24, Version 28, Flags 32, error length 36 and crypto length 40, and the
    ''' fixed part ends at 44.
    ''' </summary>
    Public Enum MsgBodyEstabSessionResponse
        Padding_Status = PacketHeader.HeaderLength
        Padding_Status_Length = 4
        Status = Padding_Status + Padding_Status_Length
        Status_Length = 4
        Version = Status + Status_Length
        Version_Length = 4
        Flags = Version + Version_Length
        Flags_Length = 4
        Error_Length = Flags + Flags_Length
        Error_Length_Length = 4
        Crypto_Length = Error_Length + Error_Length_Length
        Crypto_Length_Length = 4

        Message_Header_Length = Crypto_Length + Crypto_Length_Length

        ''' <summary>
        ''' ErrorUTF8Text and CryptoBytes share offset 44, so both variable regions begin at the
        ''' same place in the buffer.
        ''' </summary>
        ErrorUTF8Text = Message_Header_Length
        CryptoBytes = Message_Header_Length
    End Enum

    ''' <summary>
    ''' The 16-byte IV sits right after the header at 20, the 4-byte encrypted length at 36, and
    ''' encrypted data from 40.
    ''' </summary>
    Public Enum MsgBodyWebsite
        IV = PacketHeader.HeaderLength
        IV_Length = 16
        EncyptedData_Length = IV + IV_Length
        EncryptedData_Length_Length = 4
        EncryptedDataBData = EncyptedData_Length + EncryptedData_Length_Length

        Message_Header_Length = EncryptedDataBData

    End Enum

    ''' <summary>
    ''' These offsets match MsgBodyWebsite, so ioMAC is 40 in the email request and reply layouts as
    ''' well.
    ''' </summary>
    Public Enum MsgBodyWsEmail
        IV = PacketHeader.HeaderLength
        IV_Length = 16
        EncyptedData_Length = IV + IV_Length
        EncryptedData_Length_Length = 4
        EncryptedDataBData = EncyptedData_Length + EncryptedData_Length_Length

        Message_Header_Length = EncryptedDataBData

    End Enum

    ''' <summary>
    ''' FLAGS_MAX is 3, meaning both defined bits are set.
    ''' </summary>
    <Flags()>
    Public Enum SessionFlags As UInteger
        FLAG_NONE = 0
        FLAG_BASIC_SECURITY = 1
        FLAG_TLS = 2

        FLAGS_MAX = FLAG_TLS + FLAG_BASIC_SECURITY

    End Enum

    ''' <summary>
    ''' Byte offsets of the header fields checked on receive; Size is read at 0.
    ''' </summary>
    Public Enum PacketHeaderLayout
        ''' <summary>
        ''' These offsets coincide with PacketHeader's Magic, Encryption_Type, Command and Checksum.
        ''' </summary>
        SenderCheck = 4
        Padding = 8
        MessageCode = 12
        Reserved = 16
    End Enum

    ''' <summary>
    ''' Status of a WsEstab reply: 0 is failure, any other value success.
    ''' </summary>
    Public Enum CommandStatus As UInteger
        Failure = 0
        Success = 1
    End Enum

    ''' <summary>
    ''' The first three values equal the SessionFlags bits, so values below 4 mean the same in both
    ''' enums; 4 is the next free bit.
    ''' </summary>
    <Flags()>
    Public Enum CommandFlags As UInteger
        None = SessionFlags.FLAG_NONE
        FLAG_BASIC_SECURITY = SessionFlags.FLAG_BASIC_SECURITY
        FLAG_TLS = SessionFlags.FLAG_TLS
        FLAG_AES_256_BREAKOUT = 4
    End Enum

#End Region


    ''' <summary>
    ''' The client is created for IPv4 only; CloseClientConnection and Dispose both close it.
    ''' </summary>
    Protected Friend tcpc As New TcpClient(AddressFamily.InterNetwork)
    Public IDString As String
    ''' <summary>
    ''' Indexes run from 0 to 5147, one full packet; EncryptBuf writes the IV into it at offset 20.
    ''' </summary>
    Public iobuf(PacketLength - 1) As Byte
    Public question As String
    Public BytesExpected As UInteger = PacketHeader.HeaderLength ' Default is the header length until header is received
    Public BytesReceived As UInteger = 0
    Public Bytes2Go As Integer = PacketHeader.HeaderLength
    Public HeaderReceived As Boolean = False
    Public CurrentState As UInteger = 0
    Public MessageSize As UInteger
    Public MessageCode As UInteger
    ''' <summary>
    ''' New clients start with basic security and no TLS bit.
    ''' </summary>
    Public SessFlags As SessionFlags = SessionFlags.FLAG_BASIC_SECURITY
    Public UsingSSL As Boolean
    Public SSLStream As SslStream
    Public Switching2SSL As Boolean
    Public ErrorText As String

    ''' <summary>
    ''' These 56 bytes are laid out by BFKey; EncryptBuf overwrites bytes 0-5 on each call and
    ''' leaves the 50 crypto bytes untouched.
    ''' </summary>
    Protected Friend Key(BFKey.Size - 1) As Byte
    ''' <summary>
    ''' This counter is read by EncryptBuf for the sequence number, then advanced with
    ''' Interlocked.Increment.
    ''' </summary>
    Private SeqNumInteger As Integer = 0
    Private Property RemoteEndPoint As IPEndPoint
    Private Property localPort As Integer

    ''' <summary>
    ''' In the TLS certificate callback, the certificate is accepted only when there are no policy
    ''' errors; any error, such as a name mismatch, is logged at Fatal and the handshake is refused.
    ''' </summary>
    Private Function cbCertVal(sender As Object, cert As X509Certificate, chain As X509Chain, PEs As SslPolicyErrors) As Boolean

        If (PEs = SslPolicyErrors.None) Then Return True ' Certificate is good

        ReportProgress(String.Format("Certificate error: {0}", PEs.ToString), mLog4.L4Level.Fatal)

        Return False
    End Function

    ''' <summary>
    ''' Logs the reason, then shuts down both directions and closes; the two steps sit in separate
    ''' Try blocks so a failed Shutdown still lets the socket and client close.
    ''' </summary>
    Protected Friend Sub CloseClientConnection(txt As String)
        ReportProgress("Closing connection for " & IDString & vbCrLf & "Reason: " & txt, mLog4.L4Level.Info)

        Try
            With tcpc.Client
                If .Connected Then .Shutdown(SocketShutdown.Both)
            End With
        Catch ex As Exception
            ReportProgress("Exception 1 in CloseClientConnection: " + ex.ToString, mLog4.L4Level.Fatal)
        End Try

        Try
            ' Close(5) waits up to five seconds for queued data to be sent before releasing the
            ' socket.
            tcpc.Client.Close(5)
            tcpc.Close()
        Catch ex As Exception
            ReportProgress("Exception 2 in CloseClientConnection: " + ex.ToString, mLog4.L4Level.Fatal)
        End Try
    End Sub

    ''' <summary>
    ''' Each entry starts with the local time and managed thread ID, and the message follows on a
    ''' new line.
    ''' </summary>
    Private Sub ReportProgress(ByVal str As String, ByVal lvl As L4Level)
        Dim strng As String = String.Format(" >>> {1} th={2}{0}{3}", ControlChars.CrLf, DateTime.Now.ToString, System.Threading.Thread.CurrentThread.ManagedThreadId.ToString, str)

        ' A level other than these five writes nothing.
        Select Case lvl
            Case L4Level.Debug
                Log4.Debug(strng)
            Case L4Level.Info
                Log4.Info(strng)
            Case L4Level.Warn
                Log4.Warn(strng)
            Case L4Level.Error
                Log4.Error(strng)
            Case L4Level.Fatal
                Log4.Fatal(strng)
        End Select

    End Sub

    ''' <summary>
    ''' Prepares a packet of ilen body bytes by writing the current 16-bit sequence number and ilen
    ''' into Key bytes 0-1 and 2-5 in the machine's byte order. It then puts 8 random nonzero bytes
    ''' at iobuf 20-27 as the IV and returns ilen plus the 28 bytes of header and IV, so ilen 100
    ''' gives 128.
    ''' </summary>
    Protected Friend Function EncryptBuf(ByVal ilen As UInteger) As UInteger
        Dim leng, olen As UInteger

        leng = ilen
        ' The packet's sequence number is the counter's low 16 bits, so it wraps after 65535.
        Dim SeqNum As UShort = CUShort(SeqNumInteger And &HFFFF)
        Array.Copy(BitConverter.GetBytes(SeqNum), 0, Key, 0, BFKey.SeqNum_Length)
        Interlocked.Increment(SeqNumInteger)
        Array.Copy(BitConverter.GetBytes(leng), 0, Key, BFKey.SeqNum_Length, BFKey.PakLen_Length)

        GetNonZeroBytes(iobuf, PacketHeader.BFIV, PacketHeader.BFIV_Length)

        leng = ilen : olen = leng + PacketHeader.BFData
        Dim str As String = String.Format("Encrypt seq={3} len={1} result len={2}", ControlChars.CrLf, ilen, olen, SeqNum.ToString)
        ReportProgress(str, L4Level.Debug)
        Return olen
    End Function

    ''' <summary>
    ''' Draws len nonzero random bytes into a scratch array and copies them into byts from strt;
    ''' byts must hold strt + len bytes or Array.Copy throws, and a len of 0 copies nothing.
    ''' </summary>
    Protected Friend Shared Sub GetNonZeroBytes(ByRef byts() As Byte, ByVal strt As Integer, ByVal len As Integer)
        Dim b(len - 1) As Byte
        Using p As New System.Security.Cryptography.RNGCryptoServiceProvider
            p.GetNonZeroBytes(b)
        End Using
        Array.Copy(b, 0, byts, strt, len)
    End Sub


#Region "IDisposable Support"
    Protected Friend sbResults As New StringBuilder(400)
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Releases the socket, the SslStream and the TcpClient once; the flag is set even when called
    ''' with disposing False, so a later Dispose(True) does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ReportProgress("AsyncClient doing Dispose", L4Level.Debug)

                Dim sock As Socket = tcpc.Client
                If sock IsNot Nothing Then
                    ' Shutdown is only tried on a connected socket, since shutting down an
                    ' unconnected one throws.
                    If sock.Connected Then sock.Shutdown(SocketShutdown.Both)
                    sock.Close(5)
                End If

                If Not (SSLStream Is Nothing) Then
                    SSLStream.Close()
                End If

                tcpc.Close()

                ' After Dispose the packet buffer is gone, so the instance can't be reused.
                iobuf = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region


End Class
