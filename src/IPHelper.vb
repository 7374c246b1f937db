Imports System.Net
Imports System.Net.Sockets

Public Class IPHelper

    ''' <summary>
    ''' Returns an IPv4 address
    ''' </summary>
    Public Shared Function GetIPAddress(HttpVia As String, HttpXForwardedFor As String, RemoteAddr As String) As String

        Dim rv As String = "127.0.0.1"
        Dim ipRaw As String = String.Empty

        ' Any non-Nothing Via value, even an empty one, makes the forwarded header the source.
        If Not (HttpVia Is Nothing) Then
            ipRaw = HttpXForwardedFor
        Else
            ipRaw = RemoteAddr
        End If

        If IsIPV4(ipRaw) AndAlso Not String.Equals(ipRaw.Trim(), "127.0.0.1") Then
            Return ipRaw
        End If

        ' DNS failures are swallowed here, so the loopback default is returned instead.
        Try
            Dim StrHostName As String
            StrHostName = System.Net.Dns.GetHostName()

            For Each hostAddress As IPAddress In Dns.GetHostAddresses(StrHostName)
                If IsIPV4(hostAddress) Then
                    Return hostAddress.ToString()
                End If
            Next
        Catch
        End Try

        Return rv
    End Function

    Private Shared Function IsIPV4(input As String) As Boolean

        Dim rv As Boolean = False

        Dim calc As IPAddress = Nothing

        If IPAddress.TryParse(input, calc) Then
            rv = IPHelper.IsIPV4(calc)
        End If

        Return rv
    End Function

    Private Shared Function IsIPV4(address As IPAddress) As Boolean
        Dim rv As Boolean = False

        Select Case address.AddressFamily
            Case AddressFamily.InterNetwork
                rv = True
            Case AddressFamily.InterNetworkV6
                ' Keep on going
        End Select

        Return rv
    End Function

End Class
