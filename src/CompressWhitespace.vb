Imports System.Text.RegularExpressions

Public Class CompressWhitespace

    ''' <summary>
    ''' Every run of white space in str becomes one space.
    ''' </summary>
    Public Shared Function CompressAllWhite(str As String) As String
        Return Regex.Replace(str, "\s+", " ")
    End Function

End Class
