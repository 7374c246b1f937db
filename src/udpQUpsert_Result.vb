''' <summary>
''' Names use a lower-case "ret" prefix, unlike the other result classes.
''' </summary>
Public Class udpQUpsert_Result
    Public Property retQID As Integer? 'ID of the Upserted Question
    Public Property retNewFlag As Integer?
    Public Property retStsValue1 As Integer?
    Public Property retRowsAffected As Integer?
End Class
