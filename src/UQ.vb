''' <summary>
''' Plain property bag holding an integer ID, text, a hint, another integer and two byte arrays.
''' </summary>
Public Class UQ

#Region "Properties"

    Public Property QID As Integer

    Public Property QText As String

    Public Property QAnsMd5 As Byte()

    Public Property QHint As String

    Public Property QCQID As Integer

    Public Property Bdata As Byte()

#End Region

End Class
