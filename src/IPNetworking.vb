' Returns an IPv4 address for the current web request's client by DNS-resolving its host address.
' If that yields none, it uses the first IPv4 address of the server's own host name, and it
' returns an empty string when neither gives one.
Imports System.Net

Public Class IPNetworking

    ''' <summary>
    ''' Return the IP address of the current browser session client
    ''' </summary>
    Public Shared Function GetIP4Address() As String

        Dim strIP4Address As String = String.Empty
        ' Requires an active HttpContext, and DNS exceptions are not caught, so they reach the
        ' caller.
        Dim UserIPAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress

        For Each hostaddrs As System.Net.IPAddress In Dns.GetHostAddresses(UserIPAddress)
            If String.Equals(hostaddrs.AddressFamily.ToString(), "InterNetwork", StringComparison.OrdinalIgnoreCase) Then
                strIP4Address = hostaddrs.ToString()
                Exit For
            End If
        Next

        If Not strIP4Address = String.Empty Then Return strIP4Address

        Dim stHostName As String = Dns.GetHostName()

        For Each hostAddress As IPAddress In Dns.GetHostAddresses(stHostName)
            If String.Equals(hostAddress.AddressFamily.ToString(), "InterNetwork", StringComparison.OrdinalIgnoreCase) Then
                strIP4Address = hostAddress.ToString()
                Exit For
            End If
        Next
        Return strIP4Address

    End Function


End Class
