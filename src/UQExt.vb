Imports System.Security.Cryptography

''' <summary>
''' Question view with only ID, text, hint and tooltip; it has none of the answer or binary fields
''' that UQ carries.
''' </summary>
Public Class UQExt

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the question ID.
    ''' </summary>
    ''' <value>The QID</value>
    Public Property QID As Integer

    ''' <summary>
    ''' Gets or sets the question text.
    ''' </summary>
    ''' <value>The QText</value>
    Public Property QText As String

    ''' <summary>
    ''' Gets or sets the hint.
    ''' </summary>
    ''' <value>The QHint</value>
    Public Property QHint As String

    ''' <summary>
    ''' Gets tool tip.
    ''' </summary>
    ''' <value>The QTip</value>
    Public Property QTip As String

#End Region

End Class
