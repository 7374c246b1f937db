' Builds and sends plain-text email through a MailKit SMTP client, and merges separator-delimited
' address strings into de-duplicated comma lists. SendMail turns comma-separated To, Cc and Bcc
' strings into a MimeMessage, connects with the caller's host, port and credentials, and reports
' failure as returned text rather than by throwing. AddEmails2List, EmailList2String and
' EmailStringsConcat work as a pipeline: split and merge addresses case-insensitively, then join
' the non-blank ones with commas. QueueUserAlertEmail only forwards its arguments to
' SendAlertEmailv3 in a different order.
Imports System.Net.Mail
Imports System.Threading
Imports System.Configuration
Imports MailKit
Imports MimeKit
Imports System.Collections.Concurrent
Imports log4net

Partial Public Class Email
  ''' <summary>
  ''' Holds comma and semicolon; AddEmails2List splits on AppConfig.EmailSepChrs instead, and
  ''' SendMail splits on commas only.
  ''' </summary>
  Protected Friend Shared EmailSepChrs As Char() = New Char() {","c, ";"c}
  Private Shared EMShuttingDown As Boolean
  Private Shared MMs As BlockingCollection(Of MimeMessage) = New BlockingCollection(Of MimeMessage)()

  Private Shared Sub MsgSent(sender As Object, e As MailKit.MessageSentEventArgs)
    Log4.Info(String.Format("MsgSent: To={1}{0}Subject={2}{0}Response={3}", vbCrLf, e.Message.To.ToString, e.Message.Subject, e.Response.ToString))
  End Sub
  ''' <summary>
  ''' Returns an empty string on success, or a message. A blank To returns before any connection is
  ''' made. Addresses are parsed before the Try, so a malformed address leaves as an exception from
  ''' MailboxAddress.Parse and not as returned text.
  ''' </summary>
  Public Shared Function SendMail(mTo As String, mSub As String, mBod As String, mCc As String, mBcc As String,
                                            eFrm As String, eHst As String, ePrt As Int32, eUnm As String, ePwd As String) As String
    Dim r As String = String.Empty
    If String.IsNullOrWhiteSpace(mTo) Then
      r = "SendMail found To address empty - check Maintenance program configuration"
      Return r
    End If
    Dim EM1 As New MimeMessage
    Dim tos As String() = mTo.Split(","c)
    For Each t As String In tos
      EM1.To.Add(MailboxAddress.Parse(t))
    Next
    If Not String.IsNullOrWhiteSpace(mBcc) Then
      Dim bccs As String() = mBcc.Split(","c)
      For Each bc As String In bccs
        EM1.Bcc.Add(MailboxAddress.Parse(bc))
      Next
    End If
    If Not String.IsNullOrWhiteSpace(mCc) Then
      Dim ccs As String() = mCc.Split(","c)
      For Each cc As String In ccs
        EM1.Cc.Add(MailboxAddress.Parse(cc))
      Next
    End If

    EM1.Subject = mSub
    Dim body1 = New TextPart(MimeKit.Text.TextFormat.Plain)
    body1.SetText(System.Text.Encoding.UTF8, mBod)
    EM1.Body = body1
    EM1.From.Add(MailboxAddress.Parse(eFrm))
    Using client = New MailKit.Net.Smtp.SmtpClient
      ' Logs each message the server accepts, together with its response.
      AddHandler client.MessageSent, AddressOf MsgSent
      Try
        ' A default token never signals, so none of the calls below can be cancelled.
        Dim tk = New CancellationToken()
        client.Connect(eHst, ePrt, AppConfig.EmailSmtpSendOptions, tk)
        ' Removing XOAUTH2 keeps Authenticate from choosing OAuth when it is given a plain user
        ' name and password.
        client.AuthenticationMechanisms.Remove("XOAUTH2")
        ' With no user name the message is sent without authentication.
        If Not String.IsNullOrWhiteSpace(eUnm) Then client.Authenticate(eUnm, ePwd, tk)
        ' Clearing the BINARYMIME and CHUNKING flags keeps the client from sending with those
        ' extensions, even when the server advertises them.
        client.Capabilities = client.Capabilities And Not (MailKit.Net.Smtp.SmtpCapabilities.BinaryMime Or MailKit.Net.Smtp.SmtpCapabilities.Chunking)
        client.Send(EM1, tk, Nothing)
        client.Disconnect(True, tk)
      Catch ex As Exception
        r = "Exception in SendMail: " & ex.ToString
      End Try
    End Using
    Return r
  End Function
  Public Enum SentAlertResult
    Success
    No_Destination
    Send_Error
  End Enum
  <System.Diagnostics.DebuggerStepThrough()>
  Public Shared Function QueueUserAlertEmail(emTo As String, emCc As String, emBcc As String, subj As String, dName As String, uName As String, msgBody As String, log4msgIdStr As String, ct1 As CancellationToken, ct2 As CancellationToken) As Task(Of Email.SentAlertResult)
    Return SendAlertEmailv3(subj, dName, uName, msgBody, emTo, emCc, emBcc, ct1, ct2)
  End Function
  Protected Friend Shared Function EmailStringsConcat(ParamArray emls() As String) As String
    Dim emlList As New List(Of String)
    For Each eml As String In emls
      AddEmails2List(emlList, eml)
    Next
    Return EmailList2String(emlList)
  End Function
  Protected Friend Shared Function EmailList2String(ByRef eml As List(Of String)) As String
    Dim sb1 As New System.Text.StringBuilder(200)
    Dim first As Boolean = True
    For Each s As String In eml
      ' Skips blank entries, such as the empty string that AddEmails2List stores for a
      ' whitespace-only segment, so the result has no stray commas.
      If Not String.IsNullOrWhiteSpace(s) Then
        If Not first Then sb1.Append(",")
        sb1.Append(s)
        first = False
      End If
    Next
    Return sb1.ToString
  End Function
  Protected Friend Shared Sub AddEmails2List(ByRef emlst As List(Of String), emstr As String)
    If emstr Is Nothing Then Return
    Dim ems As String() = emstr.Split(AppConfig.EmailSepChrs, StringSplitOptions.RemoveEmptyEntries)
    For Each e As String In ems
      e = e.Trim
      Dim idx As Int32 = 0
      Dim replace As Boolean = False
      For Each eml As String In emlst
        If (String.Compare(e, eml, True) = 0) Then
          emlst(idx) = e
          replace = True
          Exit For
        End If
        idx += 1
      Next
      If Not replace Then emlst.Add(e)
    Next
  End Sub
End Class
