''' <summary>
''' Record tying an alternate name to a domain through DomainID, with ordering, a disabled flag and
''' timestamps.
''' </summary>
Public Class DomainAlias
    Public Property ID As Integer
    Public Property Disabled As Boolean
    Public Property DisplayOrder As Integer

    Public Property [Alias] As String
    Public Property DomainID As Integer

    Public Property CreateTime As Date
    Public Property ModifyTime As Date

End Class
