' Holds plain data records nested inside DB: UserRec, which carries a user's identity, domain,
' email addresses and two lockout dates, and an activity code enum. UserRec also exposes two
' public lists, UQ items and session ID strings, which callers fill after construction. Most
' setters skip the assignment when the new value equals the current one, while Disabled and both
' lockout setters assign unconditionally. The full constructor sends the identity, name and email
' values through the property setters but writes the lockout dates directly to their backing
' fields.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class DB

    Public Class UserRec

        Public Property UserID As Integer
            Get
                Return _userID
            End Get

            Set(value As Integer)
                ' The equality check only avoids rewriting the same value; the setter has no other
                ' side effect, so a skipped set changes nothing.
                If _userID = value Then Return

                _userID = value
            End Set
        End Property : Private _userID As Integer

        Public Property domId() As Integer
            Get
                Return _domID
            End Get
            Set(value As Integer)
                If _domID = value Then Return
                _domID = value
            End Set
        End Property : Private _domID As Integer


        Public Property Disabled() As Boolean
            Get
                Return _Disabled
            End Get
            Set(value As Boolean)
                _Disabled = value
            End Set
        End Property : Private _Disabled As Boolean

        Public Property EmailMain As String
            Get
                ' Every read of EmailMain writes a Debug log line, including reads made during
                ' logging or binding.
                mLog4.Log4.Debug("UserRec EmailMain Get returning: " & _emailMain)
                Return _emailMain
            End Get
            Set(ByVal value As String)
                ' Logging happens before the equality check, so even an unchanged set writes an
                ' entry; the pipe characters show leading or trailing spaces in both values.
                mLog4.Log4.Debug("EmailMain Prop Set from: |" & _emailMain & "| to: |" & value & "|")
                ' VB string equality treats Nothing and an empty string as equal, so setting
                ' Nothing over the initial empty value returns early and the field stays empty.
                If value = _emailMain Then Return
                _emailMain = value
            End Set
        End Property : Private _emailMain As String = String.Empty

        Public Property EmailAddl As String
            Get
                Return _emailAddl
            End Get
            Set(ByVal value As String)
                If value = _emailAddl Then Return
                _emailAddl = value
            End Set
        End Property : Private _emailAddl As String = String.Empty

        Public Property Name As String
            Get
                Return _UName
            End Get
            Set(ByVal value As String)
                If _UName = value Then Return
                _UName = value
            End Set
        End Property : Private _UName As String = String.Empty

        Public Property Domain As String
            Get
                Return _DName
            End Get
            Set(ByVal value As String)
                If _DName = value Then Return
                _DName = value
            End Set
        End Property : Private _DName As String = String.Empty

        Public Property LockoutTimeReset As Date
            Get
                Return _lockoutTimeReset
            End Get
            Set(value As Date)
                _lockoutTimeReset = value
            End Set
        End Property : Private _lockoutTimeReset As Date

        Public Property LockoutTimeSetup As Date
            Get
                Return _lockoutTimeSetup
            End Get
            Set(value As Date)
                _lockoutTimeSetup = value
            End Set
        End Property : Private _lockoutTimeSetup As Date

        ''' <summary>
        ''' Both lists start empty under either constructor, so callers can add items without
        ''' checking for Nothing.
        ''' </summary>
        Public UQs As New List(Of UQ)
        Public SessIDs As New List(Of String)

        ''' <summary>
        ''' Leaves the integers at zero, Disabled False, the strings empty and both dates at
        ''' Date.MinValue.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(UID As Integer, DID As Integer, DName As String, UName As String, EMailMain As String, EmailAddl As String, LockoutTimeReset As Date, LockoutTimeSetup As Date)
            Me.UserID = UID
            Me.domId = DID
            Me.Domain = DName
            Me.Name = UName
            ' Goes through the logging setter, so building a record writes a Debug entry for the
            ' email.
            Me.EmailMain = EMailMain
            Me.EmailAddl = EmailAddl
            ' Assigning the fields directly gives the same result as the setters, which only
            ' assign.
            Me._lockoutTimeReset = LockoutTimeReset
            Me._lockoutTimeSetup = LockoutTimeSetup
        End Sub

    End Class

    ''' <summary>
    ''' Activity codes for RecordUserActivity after the central service has done its work, numbered
    ''' apart from the ActCode values.
    ''' </summary>
    Public Enum eActivity As Integer
        UnlockAccountOK = 300
        SetPasswordOK = 301
    End Enum

End Class
