' Page load for the license-exceeded notice, in the same order as the other notice pages. It sends
' no-cache headers, sets the session state to LicenseExceeded and loads message content through
' Gbl.GetMotdAsync with the MotdLExc settings. It then applies the outer master's header, footer
' and images.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Web
Imports System.Web.UI

Partial Public Class LicenseExceeded
    Inherits Page

    Protected Async Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim quickReset As Boolean = (IsPostBack AndAlso
                                     String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase))

        'Disable cache
        Gbl.NoBrowserCaching(Request, Response)

        Dim PageCanSee As Integer
        ' Captures the previous session state before it is replaced below; a missing or
        ' non-numeric value leaves 0.
        Integer.TryParse(CStr(Session("SessionState")), PageCanSee)

        Session("SessionState") = Gbl.SessionStates.LicenseExceeded

        'Retrieve dynamic messages to display
        Dim secPosFn As String = "Message_License-Exceeded_secured.html"

        Dim secPosFnPath As String = AppConfig.MotdLExc

        If Not String.IsNullOrWhiteSpace(secPosFnPath) Then
            secPosFn = Path.ChangeExtension(secPosFn, Path.GetExtension(secPosFnPath))
        End If

        Await Gbl.GetMotdAsync(Server.MapPath("~/" & secPosFn), pnlMotd,
                                    AppConfig.MotdLExcMd5,
                                    AppConfig.MotdLExcHeight,
                                    AppConfig.MotdLExcScroll,
                                    ifrmMotd, secPosFn, Request)


        Await Gbl.GetStdHdrFtrImgs(DirectCast(Master.Master, MasterPage), Server, Request)

    End Sub

End Class
