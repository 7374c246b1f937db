' Keeps a per-session count of failed attempts for the reset page and fills three labels from
' local resources. The count lives in the session under "RFLTims" as a string of timestamps,
' converted to and from a list by the Gbl helpers. Reading the count reloads the list and writes
' its string back. Setting the count either clears the key on zero or appends the current time,
' accepting only a value exactly one above the stored count.
Option Strict Off
Option Explicit On
Option Infer On

Imports System.Threading
Imports System.Web.UI.WebControls

Partial Public Class ResetPassword
    Inherits System.Web.UI.Page

    Private _lastSessFailedLoginCountVal As Integer 'Just for logging

    Private Property SessFailedLoginCount() As Integer
        Get
            Dim CountInSess = Gbl.GetSessFailedTimes("RFLTims", Session)
            Dim Count As Integer = CountInSess.Count
            Dim s = Gbl.Times2String(CountInSess)
            ' Writing the string back on every read keeps the session value equal to the list that
            ' was just counted.
            Session("RFLTims") = s
            Log4.Debug("Default.asp Get set RFLTims to: " & Count.ToString & vbCrLf & s)
            _lastSessFailedLoginCountVal = Count
            Return Count
        End Get
        Set(value As Integer)
            ' Zero is the only way to reset the count, and it removes the key instead of storing
            ' an empty list.
            If value = 0 Then
                Log4.Debug("Default.aspx removing RFLTims")
                Session.Remove("RFLTims")
                _lastSessFailedLoginCountVal = 0
            Else
                Dim CountInSess = Gbl.GetSessFailedTimes("RFLTims", Session)
                Dim cs As Integer = CountInSess.Count
                ' Only a step of one is accepted: with 2 stored times, setting 3 appends Date.Now,
                ' while setting 5 or any negative value throws ArgumentException.
                If value <> cs + 1 Then Throw New ArgumentException(String.Format("Bad value for RFLTims old: {0} new: {1} - check code", cs, value))
                CountInSess.Add(Date.Now)
                Dim s = Gbl.Times2String(CountInSess)
                Session("RFLTims") = s
                _lastSessFailedLoginCountVal = CountInSess.Count
                Log4.Debug("Default.aspx set updated RFLTims to: " & CountInSess.Count.ToString & vbCrLf & s)
            End If
        End Set
    End Property

    Private Sub SetupLocalResources()

        ' Each named label must exist inside UpdatePanel1 and each resource key must exist;
        ' otherwise the cast yields Nothing and the following assignment throws.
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
