Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' A browser on the site that scripts/start.sh runs (https://127.0.0.1, port SSPR_HTTPS_PORT, else 8443): it keeps its
''' cookies (session, anti-XSRF and forms cookies), follows redirects and posts a page's form back with its hidden fields.
''' </summary>
Friend Class SiteClient
    Implements IDisposable

    Public ReadOnly Cookies As New CookieContainer()
    Public ReadOnly Root As Uri
    Private ReadOnly http As HttpClient

    ''' <summary>The address the last request ended on after its redirects, its status and its page</summary>
    Public Property Url As Uri
    Public Property Status As HttpStatusCode
    Public Property Html As String = String.Empty
    ''' <summary>The addresses the last request was redirected from, in order</summary>
    Public ReadOnly Redirects As New List(Of Uri)

    Sub New()
        Dim port As String = Environment.GetEnvironmentVariable("SSPR_HTTPS_PORT")
        If String.IsNullOrEmpty(port) Then port = "8443"
        Root = New Uri("https://127.0.0.1:" & port & "/")
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim handler As New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False}
        ' The certificate of scripts/start.sh is self-signed: it is taken for 127.0.0.1 alone.
        handler.ServerCertificateCustomValidationCallback =
            Function(msg, cert, chain, errs) errs = SslPolicyErrors.None OrElse msg.RequestUri.Host = "127.0.0.1"
        http = New HttpClient(handler)
    End Sub

    ''' <summary>Opens path (relative to the site root) and returns the page it ends on</summary>
    Function GetAsync(path As String) As Task(Of String)
        Return SendAsync(New HttpRequestMessage(HttpMethod.Get, New Uri(Root, path)))
    End Function

    ''' <summary>
    ''' Posts the current page's form back to its action as a browser does when button is clicked: every hidden input
    ''' (__VIEWSTATE, __EVENTVALIDATION, __VIEWSTATEGENERATOR...), the fields and the button, each named by its control ID
    ''' (tbUserName) or full name.
    ''' </summary>
    Function PostAsync(button As String, Optional fields As IDictionary(Of String, String) = Nothing) As Task(Of String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>")
            form(Attr(m.Value, "name")) = HttpUtility.HtmlDecode(Attr(m.Value, "value"))
        Next
        If fields IsNot Nothing Then
            For Each f In fields
                form(FieldName(f.Key)) = f.Value
            Next
        End If
        Dim btn As Match = Regex.Match(Html, "<input[^>]*name=""([^""]*\$)?" & Regex.Escape(button) & """[^>]*>")
        form(FieldName(button)) = HttpUtility.HtmlDecode(Attr(btn.Value, "value"))
        Dim action As String = HttpUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*\saction=""([^""]*)""").Groups(1).Value)
        Return SendAsync(New HttpRequestMessage(HttpMethod.Post, New Uri(Url, action)) With {.Content = New FormUrlEncodedContent(form)})
    End Function

    ''' <summary>The cookie of that name the browser holds for the site, or Nothing</summary>
    Function Cookie(name As String) As Cookie
        Return Cookies.GetCookies(Root)(name)
    End Function

    Private Async Function SendAsync(req As HttpRequestMessage) As Task(Of String)
        Redirects.Clear()
        Dim resp As HttpResponseMessage = Await http.SendAsync(req)
        Do While CInt(resp.StatusCode) \ 100 = 3 AndAlso resp.Headers.Location IsNot Nothing AndAlso Redirects.Count < 10
            Redirects.Add(req.RequestUri)
            req = New HttpRequestMessage(HttpMethod.Get, New Uri(req.RequestUri, resp.Headers.Location))
            resp = Await http.SendAsync(req)
        Loop
        Url = req.RequestUri
        Status = resp.StatusCode
        Html = Await resp.Content.ReadAsStringAsync()
        Return Html
    End Function

    ''' <summary>The full name of the form field whose control ID or name is id</summary>
    Private Function FieldName(id As String) As String
        Dim m As Match = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(id) & ")""")
        Return If(m.Success, m.Groups(1).Value, id)
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Return Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        http.Dispose()
    End Sub
End Class
