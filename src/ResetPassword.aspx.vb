Option Strict Off
Option Explicit On
Option Infer On

Imports System.Threading
Imports System.Web.UI.WebControls

Partial Public Class ResetPassword
    Inherits System.Web.UI.Page

    Private _lastSessFailedLoginCountVal As Integer 'Just for logging

    ''' <summary>
    ''' Failed attempts live in Session("RFLTims") as a string of timestamps, and the count is the
    ''' number of times Gbl.GetSessFailedTimes returns. Each read writes that list back, so the
    ''' stored string matches the count just returned.
    ''' </summary>
    Private Property SessFailedLoginCount() As Integer
        Get
            Dim CountInSess = Gbl.GetSessFailedTimes("RFLTims", Session)
            Dim Count As Integer = CountInSess.Count
            Dim s = Gbl.Times2String(CountInSess)
            Session("RFLTims") = s
            Log4.Debug("Default.asp Get set RFLTims to: " & Count.ToString & vbCrLf & s)
            _lastSessFailedLoginCountVal = Count
            Return Count
        End Get
        Set(value As Integer)
            ' Zero removes the key rather than storing an empty list.
            If value = 0 Then
                Log4.Debug("Default.aspx removing RFLTims")
                Session.Remove("RFLTims")
                _lastSessFailedLoginCountVal = 0
            Else
                Dim CountInSess = Gbl.GetSessFailedTimes("RFLTims", Session)
                Dim cs As Integer = CountInSess.Count
                ' Only one failure may be added per set. With 2 stored, setting 3 appends
                ' Date.Now, while setting 2 or 4 throws.
                If value <> cs + 1 Then Throw New ArgumentException(String.Format("Bad value for RFLTims old: {0} new: {1} - check code", cs, value))
                CountInSess.Add(Date.Now)
                Dim s = Gbl.Times2String(CountInSess)
                Session("RFLTims") = s
                _lastSessFailedLoginCountVal = CountInSess.Count
                Log4.Debug("Default.aspx set updated RFLTims to: " & CountInSess.Count.ToString & vbCrLf & s)
            End If
        End Set
    End Property

    ''' <summary>
    ''' ASP.NET accepts Async Sub page handlers only when the page is marked Async.
    ''' </summary>
    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Log4.DebugLo("Reset Password Page.Load")

        If Not Page.IsPostBack Then
            Log4.Debug("Default.aspx Page_Load fresh connect")
            ' A fresh, non-postback load clears any failures recorded in this session.
            SessFailedLoginCount = 0

            Log4.Debug("Default.aspx Page_Load before fill rblDomains")
            ' Filled only on the first load. On postback the items come back from view state.
            Await Gbl.FillDomainListsNewAsync(rblDomains, Session)
            SetupLocalResources()
        Else
            Select Case CStr(Request.Params.Get("__EVENTTARGET"))
                Case = ResetButton.ClientID
                    Log4.Debug("=====ResetButton postback from :" & sender.ClientId & vbCrLf & "Cmd Name: " & sender.CommandName)
                    'do nothing
                Case Else
                    Log4.Debug("=====OtherButton postback from :" & sender.ClientId)
            End Select
        End If
        ' Runs on every load. The click handler runs after Load and can still replace this text.
        litFailureText.Text = Gbl.sRFLcf 'reset from session

    End Sub

    Protected Async Sub ResetButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetButton.Click

        Dim DID As Integer = Gbl.getSelectedDomID(rblDomains) 'Get selected radio button ID
        Log4.Info(String.Format("Reset Password button click for user {0} with domain {1}", tbUserName.Text, DID))

        Dim cts As New CancellationTokenSource()
        ' The user name is lowercased but not trimmed. The token is never cancelled in this
        ' method.
        Dim task = DoUserStuffAsync(tbUserName.Text.ToLower, DID, cts.Token)
        Log4.Debug("Reset button after DoUserStuffAsync")
        Await task
        Log4.Debug("Reset button after DoUserStuffAsync await")
        If task.Exception IsNot Nothing Then Log4.Debug("Reset button task.Exception: " & task.Exception.ToString)

    End Sub

    ''' <summary>
    ''' A control ID or resource key that does not match the markup or the page's local resources
    ''' makes FindControl or GetLocalResourceObject return Nothing, and the next line throws.
    ''' </summary>
    Private Sub SetupLocalResources()
        Dim pnlControl As Panel = CType(UpdatePanel1.FindControl(""), Panel)

        Dim lblControl = CType(UpdatePanel1.FindControl("ssllblWelcome1"), Label)
        lblControl.Text = GetLocalResourceObject("ssllblWelcome1Resource1.Text").ToString

        lblControl = CType(UpdatePanel1.FindControl("ssllblHttps"), Label)
        lblControl.Text = GetLocalResourceObject("ssllblHttpsResource1.Text").ToString
        lblControl.ToolTip = GetLocalResourceObject("ssllblHttpsResource1.ToolTip").ToString

        lblControl = CType(UpdatePanel1.FindControl("ssllblCert"), Label)
        lblControl.Text = GetLocalResourceObject("ssllblCertResource1.Text").ToString
        lblControl.ToolTip = GetLocalResourceObject("ssllblCertResource1.ToolTip").ToString

    End Sub

End Class
