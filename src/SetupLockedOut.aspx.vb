' Page load for the locked-out session setup notice, with the same steps as the session reset
' page. It uses session state LockoutSessSetup, the MotdLSS settings, the LkoutSetupSessShowUntil
' switch and the expiry time stored in session under LSSTim. The resulting text goes into
' lblMessage, and the security label is always hidden.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Locked-out setup notice page.
''' </summary>
Partial Public Class SetupLockedOut
    Inherits Page

    Protected Async Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        'Disable cache
        Gbl.NoBrowserCaching(Request, Response)

        Dim PageCanSee As Integer
        Integer.TryParse(CStr(Session("SessionState")), PageCanSee)

        Session("SessionState") = Gbl.SessionStates.LockoutSessSetup

        Dim resxVal As String = GetLocalResourceObject("WPLockedoutSessSetupAlert").ToString
        Dim strScriptVar As String = String.Format("alert('{0}');", resxVal)

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", strScriptVar, True)

        'Retrieve dynamic messages to display
        Dim secPosFn As String = "Message_Lockout-Session-Setup_secured.html"

        Dim secPosFnPath As String = AppConfig.MotdLSS

        If Not String.IsNullOrWhiteSpace(secPosFnPath) Then
            secPosFn = Path.ChangeExtension(secPosFn, Path.GetExtension(secPosFnPath))
        End If

        Await Gbl.GetMotdAsync(Server.MapPath("~/" & secPosFn), pnlMotd,
                                    AppConfig.MotdLSSMd5,
                                    AppConfig.MotdLSSHeight,
                                    AppConfig.MotdLSSScroll,
                                    ifrmMotd, secPosFn, Request)

        Await Gbl.GetStdHdrFtrImgs(DirectCast(Master.Master, MasterPage), Server, Request)

        Dim label As New StringBuilder
        If AppConfig.LkoutSetupSessShowUntil Then
            'Set the message
            Dim tempTime As Object = Nothing

            ' Only LSSTim is read here; LSRTim, used by the reset pages, plays no part.
            tempTime = Session("LSSTim")

            If tempTime IsNot Nothing Then
                Dim tempDate As Date = CDate(tempTime)
                resxVal = GetLocalResourceObject("WPLockedoutSessSetupExpires").ToString
                label.Append(resxVal)
                ' Resource text and the date's default string are concatenated, so any spacing
                ' between them must be in the resource value.
                label.Append(tempDate.ToString)
            Else
                ' When no time is stored, an error is logged and lblMessage is set to an empty
                ' string.
                mLog4.Log4.Error("Invalid SFLTims encountered in " & Request.Path)
            End If
        End If
        lblMessage.Text = label.ToString

        lblDomSecurity.Visible = False

    End Sub

End Class
