' Shared master page that guards postbacks with an anti-XSRF token and shows license text.
' Page_Init runs first: it takes the token from a GUID cookie or issues a new one, binds it to
' Page.ViewStateUserKey, and attaches master_Page_PreLoad to the page's PreLoad event. On a first
' GET, PreLoad stores the token and user name in view state and checks this master file's MD5
' against configuration. On a postback it compares those stored values with the cookie token and
' current user, throwing on mismatch.
Option Strict On
Option Explicit On
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web.Security.AntiXss
Imports Microsoft.VisualBasic

Public Class MasterPage
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Keys shared by the cookie and view state entries that carry the token and user name.
    ''' </summary>
    Private Const AntiXsrfTokenKey As String = "__AntiXsrfToken"
    Private Const AntiXsrfUserNameKey As String = "__AntiXsrfUserName"
    ''' <summary>
    ''' Set in Page_Init from the cookie or a fresh GUID, then compared in PreLoad, so Init must run
    ''' first.
    ''' </summary>
    Private _antiXsrfTokenValue As String
    Protected Friend Property IdName As String = String.Empty
    Protected Friend Property MPRan As Boolean

    ''' <summary>
    ''' Attached in Page_Init rather than by Handles, so it runs only after the token field is set.
    ''' </summary>
    Private Sub master_Page_PreLoad(sender As Object, e As System.EventArgs)
        IdName = If(Context.User.Identity.Name, String.Empty)

        Dim ThisPath = Request.Path
        Log4.Info("Reached master_Page_PreLoad for " & ThisPath & " with isPostBack=" & IsPostBack.ToString & " idName=" & IdName)
        ' For paths without /SecuredPages/, the stored user name is blanked. On a postback the
        ' check below then reads this blank back, so it passes only when IdName is also empty.
        If ThisPath.IndexOf("/SecuredPages/", StringComparison.OrdinalIgnoreCase) < 0 Then
            Log4.Info("Doing FormsAuthentication.SignOut and trashing AntiXsrfUserNameKey")
            FormsAuthentication.SignOut()
            ViewState(AntiXsrfUserNameKey) = String.Empty
        End If

        If Not IsPostBack Then
            ' The code below helps to protect against XSRF attacks
            Log4.Debug("Not postback so setting AntiXsrfkeys Me.IdName=" & IdName)
            ' ViewStateUserKey was set to the token in Page_Init, so a genuine postback returns
            ' the same value here.
            ViewState(AntiXsrfTokenKey) = Page.ViewStateUserKey 'this is random generated each time
            ViewState(AntiXsrfUserNameKey) = IdName 'usually =adminusername

            ' The hash is compared case-insensitively with the configured value. On mismatch the
            ' path and the "_corrupt-" tag go to RenameFile.
            Dim thisFqfn = Request.PhysicalApplicationPath & "MasterPage.master"
            Dim md5 = Crypto.Md5File(thisFqfn)
            If String.Equals(md5.Md5Str, AppConfig.LicMPMD5, StringComparison.OrdinalIgnoreCase) Then
                Log4.Debug(thisFqfn & " is valid")
            Else
                RenameFile(thisFqfn, "_corrupt-")
            End If
        Else
            ' Validate the Anti-XSRF token
            ' The code below helps to protect against XSRF attacks
            Dim xrfTok As String, unKey As String
            xrfTok = CStr(ViewState(AntiXsrfTokenKey))
            unKey = CStr(ViewState(AntiXsrfUserNameKey))

            ' Not binds tighter than Or, so this throws when either the token or the user name
            ' differs.
            If Not xrfTok = _antiXsrfTokenValue Or Not unKey = IdName Then
                Dim msg As String = "Validation of Anti-XSRF token failed." _
                    & vbCrLf & "unKey=" & unKey _
                    & vbCrLf & "Me.IdName=" & IdName
                Log4.Fatal(msg)
                Throw New InvalidOperationException(msg)
            End If

        End If

    End Sub

    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ' Used only in the log line below.
        Dim isPostBackVerif = IsPostBack AndAlso String.Equals(Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase)
        Log4.Debug("Reached MasterPage Page_Init for " & Request.Path & " with isPostBackVerif " & isPostBackVerif.ToString)

        dumpCache()


        'The code below helps to protect against XSRF attacks
        Dim requestCookie = Request.Cookies(AntiXsrfTokenKey)
        Dim requestCookieGuidValue As Guid
        ' A cookie is reused only if its value parses as a GUID. A missing or malformed cookie
        ' gets a new 32-hex-digit "N" GUID instead.
        If requestCookie IsNot Nothing AndAlso [Guid].TryParse(requestCookie.Value, requestCookieGuidValue) Then
            ' Use the Anti-XSRF token from the cookie
            _antiXsrfTokenValue = requestCookie.Value
            Page.ViewStateUserKey = _antiXsrfTokenValue
            Log4.Debug("Using request cookie and setting Page.ViewStateUserKey")
        Else
            ' Generate a new Anti-XSRF token and save to the cookie
            _antiXsrfTokenValue = Guid.NewGuid().ToString("N")
            Page.ViewStateUserKey = _antiXsrfTokenValue
            Log4.Debug("Setting new response cookie using new Page.ViewStateUserKey")

            Dim responseCookie = New HttpCookie(AntiXsrfTokenKey) With { _
                         .HttpOnly = True, _
                         .Value = _antiXsrfTokenValue _
                         }
            ' Marked Secure only when forms authentication requires SSL and this request is HTTPS.
            If FormsAuthentication.RequireSSL AndAlso Request.IsSecureConnection Then
                responseCookie.Secure = True
            End If
            Response.Cookies.Set(responseCookie)
        End If

        ' Registered here, so PreLoad sees the token chosen above.
        AddHandler Page.PreLoad, AddressOf master_Page_PreLoad


        ' The configured text is a composite format string. Item 0 receives Gbl.Version and item 1
        ' receives the licensee text with a space added after each comma, so "A,B" becomes "A, B".
        Dim packedMasterTxt As String = AppConfig.LicMPMD5c
        lblLic.Text = String.Format(packedMasterTxt, Gbl.Version, AppConfig.LicTo.Replace(",", ", "))

        'Session is the only thing that seems to recover from 2012 SERVER reboots if it blows (not instant)
        Try
            ' Session access is wrapped so that a failure is logged as fatal instead of aborting
            ' Init.
            Dim thisSession = Session
            If thisSession IsNot Nothing Then
                DumpSession(thisSession)
            Else
                Log4.Debug("No session")
            End If
        Catch ex As Exception
            Log4.Fatal("Error in MasterPage Page_Init getting Session", ex)
        End Try
    End Sub

End Class
