''' <summary>
''' Holds one stored setting: its name, raw byte value, type label, description, display order and
''' timestamps.
''' </summary>
Public Class Config
    Public Property ID() As Integer
    Public Property Setting() As String
    Public Property BValue() As Byte()
    Public Property DType() As String
    Public Property Description() As String
    Public Property DisplayOrder() As Integer
    Public Property ModifyTime() As DateTime
    Public Property CreateTime() As DateTime

End Class
