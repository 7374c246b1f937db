''' <summary>
''' Holds a new ID with its creation and modification times.
''' </summary>
Public Class udpQInsert_Result
    Public Property newID As Integer
    Public Property newCreateTime As Date
    Public Property newModifyTime As Date
End Class
