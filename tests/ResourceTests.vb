' The site's texts and images come from resources beside and inside SSPR.dll.
Public Class ResourceTests

    <Fact>
    Public Sub Resources_LoadAndFormat()
        Assert.False(String.IsNullOrEmpty(Gbl.Version))
        Assert.Contains("10.0.0.1", String.Format(Global.SSPR.Resources._Global.Gbl024f, vbCrLf, "10.0.0.1"))
        Dim gif As Byte() = Convert.FromBase64String(Global.SSPR.My.Resources.Gbl018s)
        Assert.Equal("GIF89a", Text.Encoding.ASCII.GetString(gif, 0, 6))
    End Sub

End Class
