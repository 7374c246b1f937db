' Builds the locked-out user setup page. On the first GET it clears any pending server error and
' fills the master page's form placeholder with shared notices and a page counter. Postbacks only
' write debug log entries.
Imports System.IO.Path

Public Class LockedoutUserSetup
    Inherits System.Web.UI.Page

    <DebuggerStepThrough()>
    Protected Async Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
#Region "Dim Variables"
        ' dim variables
        Const RoutineName As String = "Default.Page_Load"
#End Region     'routine specific dim vars

#Region "Debug Logging - BEGIN"
        LogDebug(RoutineName, "ENTERED.", True)
        LogDebug(RoutineName, "isPostBack=" & IsPostBack.ToString)
        LogDebug(RoutineName, "Session.IsNewSession=" & Session.IsNewSession)
#End Region

        ' Skipped on postback, so the placeholder content is added only on the initial request.
        If Not IsPostBack Then
            'Clear any application/page errors
            Server.ClearError()

            With AspMpPg1
                SsprLib.ShowMOTD(.cphForm)
                SsprLib.ShowLicText(.cphForm)
                SsprLib.ShowTOU(.cphForm)
                SsprLib.ShowVerif(.cphForm)
                SsprLib.ShowPageCounter(.cphForm)
            End With
        End If

    End Sub

End Class
