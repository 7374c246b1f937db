' Stand-in for the central service: the other program that sets passwords and unlocks accounts in the directory and
' sends the alert e-mails for the site. It is not rebuilt; this plain console program answers the site's client
' (AsyncClient, NewPassword.tskWsConverseWithCentServAsync, QueueCSEmail.tskEMConverseWithCentServAsync) and no more.
' One TCP connection per operation on 127.0.0.1:<Config row CentralServerPort>: a WsEstab message, answered with 50
' key bytes, then one Website message (set the password or clear the lock in the directory stand-in's accounts file)
' or one WsEmail message (the mail goes to the SMTP server of the Config rows EmailSmtpHost/EmailSmtpPort), each
' answered with its encrypted reply record. Keys, AES and MAC as the client makes them, with SSPR's own Crypto.
' Settings (environment): SSPR_DB_PORT, SSPR_DB_NAME, SSPR_DB_USER, SSPR_DB_PASSWORD (as scripts/db-start.sh) and
' SSPR_DIRECTORY_FILE (the accounts file of stubs/AccountManagement). One line per request goes to stdout.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports MimeKit

Module Program

    Private Const HeaderLength As Integer = AsyncClient.PacketHeader.HeaderLength
    ''' <summary>the client sends this magic; its own replies must carry ReplyMagic</summary>
    Private Const ClientMagic As UInteger = AsyncClient.PacketHeader.Magic_Value
    Private Const ReplyMagic As UInteger = &H2A4D456BUI
    Private Const KeyBytesLength As Integer = AsyncClient.BFKey.Crypto_Length

    Private ConnString As String
    Private DirectoryFile As String
    Private SmtpHost, SmtpFrom As String
    Private SmtpPort As Integer
    Private ReadOnly DirectoryLock As New Object

    Sub Main()
        Dim env = Function(name As String, dflt As String) If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable(name)), dflt, Environment.GetEnvironmentVariable(name))
        ConnString = String.Format("metadata=res://*/Database1.csdl|res://*/Database1.ssdl|res://*/Database1.msl;provider=MySql.Data.MySqlClient;provider connection string=""server=127.0.0.1;port={0};database={1};user id={2};password={3};Use Procedure Bodies=false;""",
                                   env("SSPR_DB_PORT", "3307"), env("SSPR_DB_NAME", "sspr"), env("SSPR_DB_USER", "sspr"), env("SSPR_DB_PASSWORD", "sspr-dev"))
        DirectoryFile = env("SSPR_DIRECTORY_FILE", "")
        If Not File.Exists(DirectoryFile) Then
            Console.Error.WriteLine("CentralService: SSPR_DIRECTORY_FILE does not name the accounts file: " & DirectoryFile)
            Environment.Exit(1)
        End If

        Dim port As Integer
        Using db As New Database1Entities(ConnString)
            Dim cfgs As List(Of Config) = db.Configs.ToList
            port = CInt(ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.CentralServerPort, cfgs))
            SmtpHost = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.EmailSmtpHost, cfgs)
            SmtpPort = CInt(ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.EmailSmtpPort, cfgs))
            SmtpFrom = ConfigIDs.CfgCvtStr(ConfigIDs.ConfigID.EmailSmtpFrom, cfgs)
        End Using

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log(String.Format("listening on 127.0.0.1:{0}, accounts {1}, SMTP {2}:{3}", port, DirectoryFile, SmtpHost, SmtpPort))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Log(text As String)
        Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text)
    End Sub

    ''' <summary>one operation: WsEstab, then one Website or WsEmail message</summary>
    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = 30000
                Dim msg As Byte() = ReadMessage(stream)
                If msg Is Nothing OrElse BitConverter.ToUInt32(msg, 12) <> AsyncClient.CommandCodes.WsEstab Then
                    Log("connection closed: no WsEstab message")
                    Return
                End If

                ' WsEstab reply: status 1, version 2, FLAG_BASIC_SECURITY, no error text, 50 key bytes (94 bytes)
                Dim keyBytes(KeyBytesLength - 1) As Byte
                RandomBytes(keyBytes, 0, KeyBytesLength)
                Dim estab(AsyncClient.MsgBodyEstabSessionResponse.CryptoBytes + KeyBytesLength - 1) As Byte
                PutHeader(estab, AsyncClient.CommandCodes.WsEstab)
                PutInt(estab, AsyncClient.MsgBodyEstabSessionResponse.Status, AsyncClient.CommandStatus.Success)
                PutInt(estab, AsyncClient.MsgBodyEstabSessionResponse.Version, AsyncClient.NetworkMessageVersion)
                PutInt(estab, AsyncClient.MsgBodyEstabSessionResponse.Flags, AsyncClient.SessionFlags.FLAG_BASIC_SECURITY)
                PutInt(estab, AsyncClient.MsgBodyEstabSessionResponse.Crypto_Length, KeyBytesLength)
                Array.Copy(keyBytes, 0, estab, AsyncClient.MsgBodyEstabSessionResponse.CryptoBytes, KeyBytesLength)
                stream.Write(estab, 0, estab.Length)

                ' keys as the client derives them from its Key(6..55): AES key K, HMAC key K | first 32 key bytes
                Dim k(31) As Byte
                Crypto.GetWebsiteKey(k, keyBytes, 0, KeyBytesLength)
                Dim hk(63) As Byte
                Array.Copy(k, hk, 32)
                Array.Copy(keyBytes, 0, hk, 32, 32)

                msg = ReadMessage(stream)
                If msg Is Nothing Then
                    Log("connection closed after WsEstab")
                    Return
                End If
                Dim reply As Byte()
                Select Case BitConverter.ToUInt32(msg, 12)
                    Case AsyncClient.CommandCodes.Website
                        reply = DoWebsite(msg, k, hk)
                    Case AsyncClient.CommandCodes.WsEmail
                        reply = DoWsEmail(msg, k, hk)
                    Case Else
                        Log("connection closed: unknown command " & BitConverter.ToUInt32(msg, 12).ToString("x"))
                        Return
                End Select
                stream.Write(reply, 0, reply.Length)
            End Using
        Catch ex As Exception
            Log("connection failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>one whole message (header and body), or Nothing when the peer closed or sent no valid header</summary>
    Private Function ReadMessage(stream As NetworkStream) As Byte()
        Dim hdr(HeaderLength - 1) As Byte
        If Not ReadAll(stream, hdr, 0, HeaderLength) Then Return Nothing
        Dim size As Integer = BitConverter.ToInt32(hdr, 0)
        Dim magic As UInteger = BitConverter.ToUInt32(hdr, 4)
        ' the data messages reuse the client's buffer, so they carry the magic of the WsEstab reply
        If size < HeaderLength OrElse size > AsyncClient.PacketLength OrElse (magic <> ClientMagic AndAlso magic <> ReplyMagic) Then Return Nothing
        Dim msg(size - 1) As Byte
        Array.Copy(hdr, msg, HeaderLength)
        If Not ReadAll(stream, msg, HeaderLength, size - HeaderLength) Then Return Nothing
        Return msg
    End Function

    Private Function ReadAll(stream As NetworkStream, buf As Byte(), offset As Integer, count As Integer) As Boolean
        Do While count > 0
            Dim n As Integer = stream.Read(buf, offset, count)
            If n = 0 Then Return False
            offset += n : count -= n
        Loop
        Return True
    End Function

    Private Sub RandomBytes(buf As Byte(), offset As Integer, count As Integer)
        Dim b(count - 1) As Byte
        Using rng As New RNGCryptoServiceProvider
            rng.GetNonZeroBytes(b)
        End Using
        Array.Copy(b, 0, buf, offset, count)
    End Sub

    Private Sub PutInt(buf As Byte(), offset As Integer, value As UInteger)
        Array.Copy(BitConverter.GetBytes(value), 0, buf, offset, 4)
    End Sub

    ''' <summary>header: total length, reply magic, 0, command code, 0</summary>
    Private Sub PutHeader(buf As Byte(), code As UInteger)
        PutInt(buf, AsyncClient.PacketHeader.Size, CUInt(buf.Length))
        PutInt(buf, AsyncClient.PacketHeader.Magic, ReplyMagic)
        PutInt(buf, AsyncClient.PacketHeader.Command, code)
    End Sub

    Private Function NewAes(k As Byte(), iv As Byte()) As AesCryptoServiceProvider
        Return New AesCryptoServiceProvider With {.KeySize = 256, .Key = k, .IV = iv}
    End Function

    ''' <summary>
    ''' decrypts a Website/WsEmail message into plain = MAC(32) | record and checks the MAC over the record;
    ''' returns the error text, or Nothing when the message is good
    ''' </summary>
    Private Function OpenMessage(msg As Byte(), k As Byte(), hk As Byte(), ByRef plain As Byte()) As String
        Dim dataStart As Integer = AsyncClient.MsgBodyWebsite.EncryptedDataBData
        If msg.Length <= dataStart Then Return "Message too short"
        Dim iv(15) As Byte
        Array.Copy(msg, AsyncClient.MsgBodyWebsite.IV, iv, 0, 16)
        Try
            Using aes As AesCryptoServiceProvider = NewAes(k, iv)
                Crypto.doencryption(aes, True, msg, dataStart, msg.Length - dataStart, plain)
            End Using
        Catch ex As CryptographicException
            Return "Crypto error: the message cannot be decrypted"
        End Try
        If plain.Length < 32 Then Return "Message too short"
        Using hmac As New HMACSHA256(hk)
            Dim mac As Byte() = hmac.ComputeHash(plain, 32, plain.Length - 32)
            For i As Integer = 0 To 31
                If mac(i) <> plain(i) Then Return "Crypto error: MAC check failed"
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>MAC over plain(32..), into plain(0..31), then encrypted with a fresh IV into a message with code</summary>
    Private Function SealMessage(code As UInteger, plain As Byte(), k As Byte(), hk As Byte()) As Byte()
        Using hmac As New HMACSHA256(hk)
            Array.Copy(hmac.ComputeHash(plain, 32, plain.Length - 32), 0, plain, 0, 32)
        End Using
        Dim iv(15) As Byte
        RandomBytes(iv, 0, 16)
        Dim cipher As Byte() = Nothing
        Using aes As AesCryptoServiceProvider = NewAes(k, iv)
            Crypto.doencryption(aes, False, plain, 0, plain.Length, cipher)
        End Using
        Dim dataStart As Integer = AsyncClient.MsgBodyWebsite.EncryptedDataBData
        Dim msg(dataStart + cipher.Length - 1) As Byte
        PutHeader(msg, code)
        Array.Copy(iv, 0, msg, AsyncClient.MsgBodyWebsite.IV, 16)
        PutInt(msg, AsyncClient.MsgBodyWebsite.EncyptedData_Length, CUInt(cipher.Length))
        Array.Copy(cipher, 0, msg, dataStart, cipher.Length)
        Return msg
    End Function

    ''' <summary>Website: set the password (unlock flag 0) or clear the lock (flag 1) of the user with that ID</summary>
    Private Function DoWebsite(msg As Byte(), k As Byte(), hk As Byte()) As Byte()
        Dim p As Byte() = Nothing
        Dim what As String = "Website"
        Dim retry As Boolean = False
        Dim err As String = OpenMessage(msg, k, hk, p)
        If err Is Nothing AndAlso p.Length < AsyncClient.WebsiteBData.Password_BData Then err = "Website message too short"
        If err Is Nothing Then
            Dim unlock As Boolean = p(AsyncClient.WebsiteBData.Unlock_Flag) <> 0
            Dim uid As Integer = BitConverter.ToInt32(p, AsyncClient.WebsiteBData.UserID)
            Dim pwdLen As Integer = BitConverter.ToInt32(p, AsyncClient.WebsiteBData.Password_Length)
            what = String.Format("Website {0} UserID={1}", If(unlock, "unlock", "set password"), uid)
            If pwdLen < 0 OrElse pwdLen > p.Length - AsyncClient.WebsiteBData.Password_BData Then
                err = "Password length exceeds the message"
            Else
                Dim pwd As String = Encoding.UTF8.GetString(p, AsyncClient.WebsiteBData.Password_BData, pwdLen)
                Try
                    err = SetAccount(uid, unlock, pwd, what)
                Catch ex As Exception
                    err = "Directory error: " & ex.Message : retry = True
                End Try
            End If
        End If
        Log(what & If(err Is Nothing, ": OK", ": refused: " & err))

        Dim text As Byte() = Encoding.UTF8.GetBytes(If(err, String.Empty))
        Dim r(AsyncClient.WebsiteBDataResponse.Message_Header_Length + text.Length - 1) As Byte
        RandomBytes(r, AsyncClient.WebsiteBDataResponse.Salt1, 4)
        RandomBytes(r, AsyncClient.WebsiteBDataResponse.Salt2, 4)
        r(AsyncClient.WebsiteBDataResponse.Status) = If(err Is Nothing, 1, 0)
        r(AsyncClient.WebsiteBDataResponse.Retry) = If(retry, 1, 0)
        PutInt(r, AsyncClient.WebsiteBDataResponse.Error_Length, CUInt(text.Length))
        Array.Copy(text, 0, r, AsyncClient.WebsiteBDataResponse.ErrorUTF8Text, text.Length)
        Return SealMessage(AsyncClient.CommandCodes.Website, r, k, hk)
    End Function

    ''' <summary>
    ''' finds Users.ID in the database and its account (by user name) in the accounts file, then sets the password
    ''' or clears the locked flag there; returns the error text or Nothing
    ''' </summary>
    Private Function SetAccount(uid As Integer, unlock As Boolean, pwd As String, ByRef what As String) As String
        Dim uName As String
        Using db As New Database1Entities(ConnString)
            Dim u As User = db.Users.FirstOrDefault(Function(x) x.ID = uid)
            If u Is Nothing Then Return "Unknown user ID " & uid.ToString
            Dim d As Domain = db.Domains.FirstOrDefault(Function(x) x.ID = u.DomainID)
            uName = u.UserName
            what &= String.Format(" {0}\{1}", If(d Is Nothing, "?", d.DomainName), uName)
        End Using
        ' the accounts file holds one account a line: name, password, e-mail, locked, disabled (tab-separated)
        If Not unlock AndAlso pwd.IndexOfAny({ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return "The password holds a tab or a line break"
        End If
        SyncLock DirectoryLock
            Dim lines As String() = File.ReadAllLines(DirectoryFile)
            For i As Integer = 0 To lines.Length - 1
                If lines(i).StartsWith("#") Then Continue For
                Dim f As String() = lines(i).Split(ControlChars.Tab)
                If f.Length >= 5 AndAlso String.Equals(f(0), uName, StringComparison.OrdinalIgnoreCase) Then
                    If unlock Then f(3) = "0" Else f(1) = pwd
                    lines(i) = String.Join(ControlChars.Tab, f)
                    File.WriteAllLines(DirectoryFile, lines)
                    Return Nothing
                End If
            Next
        End SyncLock
        Return "No account " & uName & " in the directory"
    End Function

    ''' <summary>WsEmail: send the mail; the reply carries an Email.SentAlertResult</summary>
    Private Function DoWsEmail(msg As Byte(), k As Byte(), hk As Byte()) As Byte()
        Dim p As Byte() = Nothing
        Dim what As String = "WsEmail"
        Dim result As Email.SentAlertResult = Email.SentAlertResult.Send_Error
        Dim err As String = OpenMessage(msg, k, hk, p)
        If err Is Nothing AndAlso p.Length < AsyncClient.WsEmailBData.eml_BData Then err = "WsEmail message too short"
        If err Is Nothing Then
            ' To, Subject, Body, Cc, Bcc back to back in UTF-16LE, lengths in bytes
            Dim lens As Integer() = {BitConverter.ToUInt16(p, AsyncClient.WsEmailBData.emlTo_Length_idx),
                                     BitConverter.ToUInt16(p, AsyncClient.WsEmailBData.subj_Length_idx),
                                     BitConverter.ToUInt16(p, AsyncClient.WsEmailBData.msg_Length_idx),
                                     BitConverter.ToUInt16(p, AsyncClient.WsEmailBData.emlCc_Length_idx),
                                     BitConverter.ToUInt16(p, AsyncClient.WsEmailBData.emlBcc_Length_idx)}
            If AsyncClient.WsEmailBData.eml_BData + lens.Sum() > p.Length Then
                err = "Field lengths exceed the message"
            Else
                Dim f(4) As String
                Dim off As Integer = AsyncClient.WsEmailBData.eml_BData
                For i As Integer = 0 To 4
                    f(i) = Encoding.Unicode.GetString(p, off, lens(i)) : off += lens(i)
                Next
                what = String.Format("WsEmail To={0} Subject={1}", f(0), f(1))
                If String.IsNullOrWhiteSpace(f(0)) Then
                    result = Email.SentAlertResult.No_Destination : err = "No To address"
                Else
                    err = SendMail(f(0), f(1), f(2), f(3), f(4))
                    If err Is Nothing Then result = Email.SentAlertResult.Success
                End If
            End If
        End If
        Log(what & ": " & result.ToString & If(err Is Nothing, "", ": " & err))

        Dim text As Byte() = Encoding.UTF8.GetBytes(If(err, String.Empty))
        Dim r(AsyncClient.WsEmailBDataResponse.Message_Header_Length + text.Length - 1) As Byte
        RandomBytes(r, AsyncClient.WsEmailBDataResponse.Salt1, 4)
        RandomBytes(r, AsyncClient.WsEmailBDataResponse.Salt2, 4)
        PutInt(r, AsyncClient.WsEmailBDataResponse.Status, CUInt(result))
        PutInt(r, AsyncClient.WsEmailBDataResponse.Error_Length, CUInt(text.Length))
        Array.Copy(text, 0, r, AsyncClient.WsEmailBDataResponse.ErrorUTF8Text, text.Length)
        Return SealMessage(AsyncClient.CommandCodes.WsEmail, r, k, hk)
    End Function

    ''' <summary>plain-text mail through MailKit; returns the error text or Nothing</summary>
    Private Function SendMail(mTo As String, mSub As String, mBod As String, mCc As String, mBcc As String) As String
        Dim seps As Char() = {","c, ";"c}
        Try
            Dim m As New MimeMessage
            m.From.Add(MailboxAddress.Parse(SmtpFrom))
            For Each a As String In mTo.Split(seps, StringSplitOptions.RemoveEmptyEntries)
                m.To.Add(MailboxAddress.Parse(a.Trim))
            Next
            For Each a As String In mCc.Split(seps, StringSplitOptions.RemoveEmptyEntries)
                m.Cc.Add(MailboxAddress.Parse(a.Trim))
            Next
            For Each a As String In mBcc.Split(seps, StringSplitOptions.RemoveEmptyEntries)
                m.Bcc.Add(MailboxAddress.Parse(a.Trim))
            Next
            m.Subject = mSub
            m.Body = New TextPart(MimeKit.Text.TextFormat.Plain) With {.Text = mBod}
            Using smtp As New MailKit.Net.Smtp.SmtpClient
                smtp.Connect(SmtpHost, SmtpPort, MailKit.Security.SecureSocketOptions.None)
                smtp.Send(m)
                smtp.Disconnect(True)
            End Using
            Return Nothing
        Catch ex As Exception
            Return "Send error: " & ex.Message
        End Try
    End Function

End Module
