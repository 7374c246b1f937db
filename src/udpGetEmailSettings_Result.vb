''' <summary>
''' A name and value pair of strings, one entry per instance.
''' </summary>
Public Class udpGetEmailSettings_Result
    Public Property Name As String
    Public Property Value As String
End Class
