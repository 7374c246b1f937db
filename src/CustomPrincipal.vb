' Builds a GenericPrincipal without real roles that also carries the user's domain ID, user ID,
' validated email and bare username. The constructor stores the IDs, keeps the email only if
' validateEmail accepts it, and takes the username from the identity name split on the configured
' domain separators.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Security.Principal

Public Class CustomPrincipal
    Inherits GenericPrincipal

    Private _domainID, _ADEmail, _userName As String
    Private _UID As Integer
    ''' <summary>
    ''' Every instance shares this single role, an empty string.
    ''' </summary>
    Private Shared _roles() As String = New String() {String.Empty}

    Public ReadOnly Property ADEmail() As String
        Get
            Return _ADEmail
        End Get
    End Property
    Public ReadOnly Property DomainName() As String
        Get
            ' Single throws unless exactly one active domain has this ID.
            Return AppConfig.DomListActive.Single(Function(DL) DL.ID = _domainID).DomainName
        End Get
    End Property
    Public ReadOnly Property Username() As String
        Get
            Return _userName
        End Get
    End Property

    Public ReadOnly Property DomainID() As Integer
        Get
            Return _domainID
        End Get
    End Property
    Public ReadOnly Property UID() As Integer
        Get
            Return _UID
        End Get
    End Property

    Public Sub New(ByVal id As IIdentity, domId As Integer, UID As Integer, ByVal email As String)
        MyBase.New(id, _roles)
        _domainID = domId
        _UID = UID

        If validateEmail(email) Then
            _ADEmail = email
        Else
            ' A rejected email leaves ADEmail as Nothing, and construction still goes on.
            Log4.Warn(String.Format("Identity {2} Primary-email {1} didn't validate and was rejected{0}Please correct the users membership data", vbCrLf, email, id.Name))
        End If

        'If using the username
        Dim uanddom() As String = id.Name.Split(AppConfig.DomSepChrs)

        If uanddom.Length < 2 Then Throw New ArgumentException(String.Format("ID of {0} is not in the required domain{1}username format", id.Name, AppConfig.DomSepChrs(0).ToString))
        _userName = uanddom(1)
    End Sub
End Class
