' Licence rules: checksum, validity and expiry. Every licence made here has ended already
' (like the trial licence the site makes when none is set), so none of them passes the term check.
Public Class LicenseTests

    ''' <summary>
    ''' Fills every field, with the creation, term and maintenance dates all in the past relative to
    ''' today, and seals the result with its own checksum.
    ''' </summary>
    Private Shared Function EndedLicense() As License
        Dim lic As New License With {
            .Format = 2, .Type = "Base", .IssuedBy = "Issuer", .Product = "Product",
            .LicensedTo = "Test Site", .Options = "Trial", .Users = 5,
            .Created = Date.Today.AddYears(-2), .Termination = Date.Today.AddYears(-1),
            .MaintTerm = Date.Today.AddYears(-1),
            .Values = New List(Of LicenseValue) From {New LicenseValue("#INSTALLATION_ID", "{ID}", 1)}}
        ' The checksum is taken last, so any field changed afterwards needs it recomputed, as the
        ' tests below do.
        lic.Checksum = lic.CalculateChecksum()
        Return lic
    End Function

    <Fact>
    Public Sub Checksum_CoversTheTextButNotItsCase()
        Dim lic As License = EndedLicense()
        ' Only the case of LicensedTo changes, so the checksum still matches.
        lic.LicensedTo = "TEST SITE"
        Assert.Equal(lic.Checksum, lic.CalculateChecksum())
        lic.Values(0).Value = "{OTHER}"
        Assert.NotEqual(lic.Checksum, lic.CalculateChecksum())
    End Sub

    <Fact>
    Public Sub IsValid_AcceptsOnlyAMatchingChecksumAndSaneFields()
        Assert.Equal("", EndedLicense().IsValid())

        Dim lic As License = EndedLicense()
        ' Users changes without a new checksum, so IsValid reports the checksum.
        lic.Users = 50
        Assert.Equal("Checksum is not valid", lic.IsValid())

        lic.Users = -1
        ' With the checksum resealed, the negative user count is what IsValid reports.
        lic.Checksum = lic.CalculateChecksum()
        Assert.Equal("Users is not valid", lic.IsValid())

        lic = EndedLicense()
        lic.Created = Date.Today.AddDays(1)
        lic.Checksum = lic.CalculateChecksum()
        Assert.Equal("Created-date is not valid", lic.IsValid())
    End Sub

    <Fact>
    Public Sub IsExpired_AfterTheTerminationDay()
        Assert.StartsWith("License terminated on ", EndedLicense().IsExpired())
    End Sub

    <Fact>
    Public Sub LicenseValueFromString_RejectsBadText()
        ' Text split by ChrW(1) into two parts and text split into three are both refused.
        Assert.Throws(Of ArgumentException)(Function() LicenseValue.FromString("#NAME" & ChrW(1) & "value"))
        Assert.Throws(Of ArgumentException)(Function() LicenseValue.FromString("#NAME" & ChrW(1) & "value" & ChrW(1) & "x"))
    End Sub

End Class
