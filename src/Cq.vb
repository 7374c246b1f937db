''' <summary>
''' Pairs a question's ID with its text only.
''' </summary>
Public Class CQ
    Public Property ID() As Integer
    Public Property Question() As String
End Class
