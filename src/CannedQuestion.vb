''' <summary>
''' Holds one canned question with its disabled state, display order and use count, each with its
''' own modification time, plus creation and optional deletion times.
''' </summary>
Public Class CannedQuestion
    Public Property ID() As Integer
    Public Property Question() As String
    Public Property Disabled() As Boolean
    Public Property DisplayOrder() As Integer
    Public Property UsedCount() As Integer

    Public Property ModQuest() As DateTime
    Public Property ModDisab() As DateTime
    Public Property ModDispOrd() As DateTime
    Public Property ModUsed() As DateTime

    Public Property CreateTime() As DateTime
    Public Property DeleteTime() As Nullable(Of DateTime)

End Class
