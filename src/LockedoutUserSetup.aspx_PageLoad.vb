' Runs when the page loads to set up the lockout-user-setup view. It turns off browser caching,
' records this page in the session state, queues a startup alert, loads a message-of-the-day file
' into the panel and iframe, and loads the standard header and footer images. It then fills two
' labels from the identity name on the grandparent master page. If enabled, it also adds an expiry
' time read from the session.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI

Partial Public Class LockedoutUserSetup
    Inherits Page

    Protected Async Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Disable cache
        Gbl.NoBrowserCaching(Request, Response)

        Dim PageCanSee As Integer
        Integer.TryParse(CStr(Session("SessionState")), PageCanSee)

        ' The previous value is read into PageCanSee before it is overwritten here.
        Session("SessionState") = Gbl.SessionStates.LockoutUserSetup

        Dim resxVal As String = GetLocalResourceObject("WPLockedoutUserSetupAlert").ToString
        Dim strScriptVar As String = String.Format("alert('{0}');", resxVal)

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Info", strScriptVar, True)

        'Retrieve dynamic messages to display
        Dim secPosFn As String = "Message_Lockout-User-Setup_secured.html"

        Dim secPosFnPath As String = AppConfig.MotdLUS

        If Not String.IsNullOrWhiteSpace(secPosFnPath) Then
            ' Only the extension comes from the setting, so a setting ending ".md" gives
            ' "Message_Lockout-User-Setup_secured.md". A blank setting keeps ".html".
            secPosFn = Path.ChangeExtension(secPosFn, Path.GetExtension(secPosFnPath))
        End If

        Await Gbl.GetMotdAsync(Server.MapPath("~/" & secPosFn), pnlMotd,
                                    AppConfig.MotdLUSMd5,
                                    AppConfig.MotdLUSHeight,
                                    AppConfig.MotdLUSScroll,
                                    ifrmMotd, secPosFn, Request)


        Await Gbl.GetStdHdrFtrImgs(DirectCast(Master.Master, MasterPage), Server, Request)

        Dim label As New StringBuilder
        ' The cast chain expects this page's master to be MasterLink2Both, nested in a MasterPage
        ' that exposes IdName. Any other layout throws InvalidCastException.
        Dim wmpMst As MasterLink2Both = DirectCast(Master, MasterLink2Both)
        Dim idPgMst As MasterPage = DirectCast(wmpMst.Master, MasterPage)

        'Set the message
        If Not String.IsNullOrWhiteSpace(idPgMst.IdName) Then
            resxVal = GetLocalResourceObject("WPLockedoutUserSetupFormat").ToString
            label.Append(String.Format(resxVal, idPgMst.IdName))
        End If

        If AppConfig.LkoutSetupUserShowUntil Then
            Dim tempTime As Object = Nothing

            tempTime = Session("LSSTim")

            If tempTime IsNot Nothing Then
                ' CDate throws if the stored value isn't convertible to Date.
                Dim tempDate As Date = CDate(tempTime)
                resxVal = GetLocalResourceObject("WPLockedoutUserSetupExpires").ToString
                label.Append(String.Format(resxVal, tempDate.ToString))
            Else
                ' The label still shows the name text without an expiry.
                mLog4.Log4.Error("Nonexistent LSSTim encountered in " & Request.Path)
            End If
        End If
        lblMessage.Text = label.ToString

        'Set the Dom\Security label for every user type
        If Not String.IsNullOrWhiteSpace(idPgMst.IdName) Then
            resxVal = GetLocalResourceObject("WPLockedoutUserSetupWarning").ToString
            lblDomSecurity.Text = String.Format(resxVal, idPgMst.IdName)
            lblDomSecurity.Visible = True
        Else
            ' A blank IdName hides the warning.
            lblDomSecurity.Visible = False
        End If

    End Sub

End Class
