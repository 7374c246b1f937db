Public Class QueueCSEmail

    ''' <summary>
    ''' 30000 ms is 30 seconds.
    ''' </summary>
    Private Const asyncWsEmailTimeoutMillisecs As Integer = 30000 ' 30000 used
    ''' <summary>
    ''' Starts empty rather than Nothing, so it can be appended to or compared without a null check.
    ''' </summary>
    Private csError As String = String.Empty
    Private csResult As Email.SentAlertResult
    Private csBusy As Boolean

    Private _mTo As String
    Private _mSub As String
    Private _mBod As String
    Private _mCc As String
    Private _mBcc As String

    Public Sub New()

    End Sub

    Public Async Function QueueCSMail(ByVal mTo As String,
                                      ByVal mSub As String,
                                      ByVal mBod As String,
                                      ByVal mCc As String,
                                      ByVal mBcc As String,
                                      ByVal timedOutToken As Threading.Cancellationtoken,
                                      ByVal clientDisconnectedToken As Threading.Cancellationtoken) As Task

        ' This check must stay before the next line, which reads Current without testing it.
        ' Outside a request, or for an anonymous user, nothing is queued.
        If Web.HttpContext.Current Is Nothing Then Exit Function
        If Not Web.HttpContext.Current.User.Identity.IsAuthenticated Then Exit Function


    End Function

    Private Sub cbCancellationToken(ByVal asc As AsyncClient)

        ' The reason text tells the client that the connection ended because of a timeout.
        asc.CloseClientConnection("Operation timed out")

    End Sub

    Private Async Function tskEMConverseWithCentServAsync(ByVal asc As AsyncClient,
                                                          ByVal ct As Threading.CancellationToken) As Task


    End Function

    Private Function ComposeEstablishSessionMsg(ByRef asc As AsyncClient,
                                                ByVal flags As AsyncClient.SessionFlags) As Integer

        ' The length written into the header must match the value returned below.
        ComposeHeader(asc, &H20002, &H141C)
        ' BitConverter writes in host byte order. The message runs to byte 36, so a shorter iobuf
        ' makes Array.Copy throw.
        Array.Copy(BitConverter.GetBytes(0UL), 0, asc.iobuf, 20, 8)
        Array.Copy(BitConverter.GetBytes(2), 0, asc.iobuf, 28, 4)
        Array.Copy(BitConverter.GetBytes(flags), 0, asc.iobuf, 32, 4)
        Return &H141C
    End Function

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
        ' The header takes 20 bytes: five 4-byte fields at offsets 0, 4, 8, 12 and 16. Version and
        ' reserved are always zero.
        Array.Copy(BitConverter.GetBytes(&H2A4D4553), 0, asc.iobuf, 4, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 8, 4)
        Array.Copy(BitConverter.GetBytes(cmdcd), 0, asc.iobuf, 12, 4)
        Array.Copy(BitConverter.GetBytes(0), 0, asc.iobuf, 16, 4)
    End Sub

End Class
