Public Class LicenseValue
    ' LicenseValue.ToString() produces a string using this.
    Private Shared Sep As Char() = {ChrW(1)}

    ' This class is produced by LicenseValue.FromString().

    Public Property Order As Integer

    <ComponentModel.DataAnnotations.Required>
    Public Property Name As String

    <ComponentModel.DataAnnotations.Required>
    Public Property Value As String

    Public Overrides Function ToString() As String
        Return Name + ChrW(1) + Value + ChrW(1) + Order.ToString()
    End Function

    ' This parses Jalremex's internal string format for values so it can
    ' be reconstituted more elegantly.
    Public Shared Function FromString(str As String) As LicenseValue
        Dim i As Integer
        Dim splits As String() = str.Split(Sep)

        If splits.Count() <> 3 Then
            Throw New ArgumentException("Invalid LicenseValue string encountered in LicenseValue.FromString")
        End If

        If Not Integer.TryParse(splits(2), i) Then
            Throw New ArgumentException("Invalid LicenseValue order value encountered in LicenseValue.FromString")
        End If

        Return New LicenseValue(splits(0), splits(1), i)
    End Function


    Public Sub New(k As String, v As String, o As Integer)
        Name = k
        Value = v
        Order = o
    End Sub

    Public Sub New()
    End Sub
End Class
