Imports System.Threading.Tasks

Partial Public Class Email

    ''' <summary>
    ''' Send an alert email; if no To address is supplied, the Cc address is used, else the Bcc address
    ''' </summary>
    ''' <param name="sSubj">Subject of the message</param>
    ''' <param name="sDom">Domain of the account</param>
    ''' <param name="sADAcct">Account name</param>
    ''' <param name="sADAttr">Active Directory attribute name, used in log messages</param>
    ''' <param name="sMsg">Message text</param>
    ''' <param name="sMailTo">To address(es)</param>
    ''' <param name="sCcAddr">Cc address(es)</param>
    ''' <param name="sBccAddr">Bcc address(es)</param>
    ''' <returns>Result of queueing the message</returns>
    Public Overloads Shared Async Function SendAlertEmailv3(sSubj As String, sDom As String, sADAcct As String, sADAttr As String, sMsg As String, sMailTo As String, sCcAddr As String, sBccAddr As String, ct1 As Threading.CancellationToken, ct2 As Threading.CancellationToken) As Task(Of Email.SentAlertResult)
        ' This value is returned unchanged when To, Cc and Bcc are all blank, so nothing is queued
        ' or logged.
        Dim esrRslt As SentAlertResult = SentAlertResult.No_Destination     ' Assume we have no Destination until proven otherwise

        Try
            ' If the supplied sMailTo is empty or NULL, then try the Cc address.  Then try the Bcc address
            If String.IsNullOrWhiteSpace(sMailTo) Then
                If String.IsNullOrWhiteSpace(sCcAddr) Then
                    If String.IsNullOrWhiteSpace(sBccAddr) Then Return esrRslt
                    ' The promoted address is cleared from its old field so it is not sent twice.
                    sMailTo = sBccAddr : sBccAddr = String.Empty
                Else
                    sMailTo = sCcAddr : sCcAddr = String.Empty
                End If
            End If
            ' Now send Mail
            esrRslt = Await SendAlertEmailv3(sSubj, sDom, sADAcct, sMsg, sMailTo, sCcAddr, sBccAddr, ct1, ct2)
            ' A non-success result is logged and returned, not thrown.
            If esrRslt <> SentAlertResult.Success Then mLog4.Log4.Fatal(String.Format("Error sending {4}{0}{0}Result: {1} for User {2} on Domain {3}",
                                                                               vbCrLf, esrRslt.ToString, sADAcct, sDom, sADAttr))
        Catch ex As Exception
            mLog4.Log4.Fatal(String.Format("Unexpected error sending {2} for user ""{0}"" on domain ""{1}""", sADAcct, sDom, sADAttr), ex)
            ' Any exception becomes Send_Error, so callers only need to check the result.
            esrRslt = SentAlertResult.Send_Error
        End Try
        Return esrRslt

    End Function     ' SendAlertEmailv3

    ''' <summary>
    ''' Queue an alert email to the supplied address(es)
    ''' </summary>
    ''' <param name="sSubj">Subject of the message</param>
    ''' <param name="sDom">Domain of the account</param>
    ''' <param name="sADAcct">Account name</param>
    ''' <param name="sMsg">Message text</param>
    ''' <param name="sMailTo">To address(es)</param>
    ''' <param name="sCcAddr">Cc address(es)</param>
    ''' <param name="sBccAddr">Bcc address(es)</param>
    ''' <returns>Result of queueing the message</returns>
    Public Overloads Shared Async Function SendAlertEmailv3(sSubj As String, sDom As String, sADAcct As String, sMsg As String, sMailTo As String, sCcAddr As String, sBccAddr As String, ct1 As Threading.CancellationToken, ct2 As Threading.CancellationToken) As Task(Of Email.SentAlertResult)
        Dim esrRslt As SentAlertResult = SentAlertResult.No_Destination

        ' Begin with To addresses
        Dim lstAddrs As New List(Of String)
        AddEmails2List(lstAddrs, sMailTo)
        ' This overload has no Cc or Bcc fallback: a blank To returns No_Destination even when Cc
        ' or Bcc is set.
        If String.IsNullOrWhiteSpace(sMailTo) Then Return esrRslt

        ' Account head
        Dim intIdx As Integer
        ' The index runs 0 to 3: 0 is neither, 1 account only, 2 domain only, 3 both. Only Nothing
        ' counts as missing; an empty string counts as present.
        If sDom IsNot Nothing Then intIdx = 2
        If sADAcct IsNot Nothing Then intIdx += 1
        Dim sAcctHead As String = String.Format(Gbl.SSPR_Mail_Accnt_Alert(intIdx), vbCrLf, sADAcct, sDom)
        ' The body becomes the server-local time, a colon, two line breaks, the account head and
        ' then the original text.
        sMsg = String.Format("At {1}:{0}{0}{2}{3}", vbCrLf, DateTime.Now.ToString, sAcctHead, sMsg)
        Dim sLogMsg As String = String.Format("Queueing email to {0} subject {1}", sMailTo, sSubj)

        Try
            Dim oQEmail As New QueueCSEmail()
            Await oQEmail.QueueCSMail(sMailTo, sSubj, sMsg, sCcAddr, sBccAddr, ct1, ct2)
            ' Success is logged only after queueing completes; on failure the same text is logged
            ' as Fatal.
            mLog4.Log4.Debug(sLogMsg)
            esrRslt = SentAlertResult.Success
        Catch ex As Exception
            mLog4.Log4.Fatal(sLogMsg, ex)
            esrRslt = SentAlertResult.Send_Error
        End Try
        Return esrRslt

    End Function     ' SendAlertEmailv3

End Class
