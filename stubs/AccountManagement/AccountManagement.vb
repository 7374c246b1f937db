' Stand-in for the directory (System.DirectoryServices.AccountManagement is not in Mono). It is a sign-in service and
' is not rebuilt: only the members SSPR's Gbl calls, over a plain accounts file whose path is the environment variable
' SSPR_DIRECTORY_FILE (set by scripts/start.sh), else the appSettings key "DirectoryAccountsFile". One account a line, tab-separated:
' name, password, e-mail, locked (0/1), disabled (0/1); lines starting with # are comments.
Imports System.Configuration
Imports System.IO

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
        ApplicationDirectory = 2
    End Enum

    <Flags>
    Public Enum ContextOptions
        Negotiate = 1
        SimpleBind = 2
        SecureSocketLayer = 4
        Signing = 8
        Sealing = 16
        ServerBind = 32
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
        UserPrincipalName = 2
    End Enum

    Public Class PrincipalServerDownException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PrincipalContext
        Implements IDisposable

        Friend ReadOnly Accounts As New List(Of String())

        Public Sub New(contextType As ContextType)
            Dim path As String = Environment.GetEnvironmentVariable("SSPR_DIRECTORY_FILE")
            If String.IsNullOrWhiteSpace(path) Then path = ConfigurationManager.AppSettings("DirectoryAccountsFile")
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                Throw New PrincipalServerDownException("The directory accounts file cannot be read: " & path)
            End If
            For Each ln As String In File.ReadAllLines(path)
                If ln.Trim().Length = 0 OrElse ln.StartsWith("#") Then Continue For
                Dim f As String() = ln.Split(ControlChars.Tab)
                If f.Length >= 5 Then Accounts.Add(f)
            Next
        End Sub

        ''' <summary>
        ''' The name, container, options and credentials are ignored, and the account file is read
        ''' instead; the library class uses them to bind to the named directory server.
        ''' </summary>
        Public Sub New(contextType As ContextType, name As String, container As String, options As ContextOptions, userName As String, password As String)
            Me.New(contextType)
        End Sub

        Friend Function Find(name As String) As String()
            Return Accounts.FirstOrDefault(Function(a) String.Equals(a(0), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function ValidateCredentials(userName As String, password As String) As Boolean
            Dim a As String() = Find(userName)
            Return a IsNot Nothing AndAlso a(1) = password AndAlso a(3) <> "1" AndAlso a(4) <> "1"
        End Function

        ''' <summary>
        ''' The options are ignored here; the library uses them for the bind that checks the
        ''' credentials.
        ''' </summary>
        Public Function ValidateCredentials(userName As String, password As String, options As ContextOptions) As Boolean
            Return ValidateCredentials(userName, password)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Accounts.Clear()
        End Sub
    End Class

    Public Class UserPrincipal
        Implements IDisposable

        Public Property SamAccountName As String
        Public Property UserPrincipalName As String
        Public Property EmailAddress As String

        ''' <summary>
        ''' The identity type is ignored, and every lookup matches the name column in any letter
        ''' case; the library matches on the identity type it is given.
        ''' </summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Dim a As String() = context.Find(identityValue)
            If a Is Nothing Then Return Nothing
            Return New UserPrincipal With {.SamAccountName = a(0), .UserPrincipalName = a(0),
                .EmailAddress = If(a(2).Length = 0, Nothing, a(2))}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
