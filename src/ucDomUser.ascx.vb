' Shows the signed-in user and domain in a label on each load. The values come from the session
' through Gbl.GetUserFromSession, and the domain ID is matched in the active domain list. The
' control becomes visible only for a non-blank user name, and any exception leaves it hidden.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ucDomUser
    Inherits System.Web.UI.UserControl

    '''<summary>
    '''lblDomUser control.
    '''</summary>
    Protected WithEvents lblDomUser As Global.System.Web.UI.WebControls.Label

    Public Property UserName As String
    Public Property DomId As Integer
    Public Property DomName As String
    Public Property UID As Integer
    Public Property UR As DB.UserRec

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        mLog4.Log4.Info("Reached ucDomUser Page_Load for " + Request.Path)
        UserName = String.Empty
        DomName = String.Empty
        ' Start hidden with empty names, so a missing session or a failure below shows nothing.
        Me.Visible = False

        'get their username from Session
        Try
            Dim sess As System.Web.SessionState.HttpSessionState = Session
            If (sess IsNot Nothing) Then
                ' Backing fields are passed so the call can fill the properties by reference.
                Gbl.GetUserFromSession(sess, Me._UserName, Me._UID, Me._DomId, Me._UR)
            End If

            'convert from DomId to DomName
            If (Not String.IsNullOrWhiteSpace(Me._UserName)) Then
                ' Single throws when no active domain, or more than one, has this ID; the Catch
                ' logs it and the control stays hidden.
                Dim dom = AppConfig.DomListActive.Single(Function(tv) tv.ID = Me._DomId)
                Me._DomName = dom.DomainName
                'figure out who 'TheirName' is and tell them
                Dim msg = Me.GetLocalResourceObject("lblDomUserResource1.Text").ToString()
                ' The resource text takes the user name as {0} and the domain name as {1}.
                Me.lblDomUser.Text = String.Format(msg, Me._UserName, Me._DomName)
                Me.Visible = True
            End If
        Catch ex As Exception
            mLog4.Log4.Fatal("Error in ucDomUser Page_Load getting Session or UID", ex)
        End Try

    End Sub
End Class
