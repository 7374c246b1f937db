Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text


''' <summary>
''' Reads, writes and checks software licence records held in a License object, using a text layout
''' (PAK) of "#Token: value" lines. SaveLicenseAsPAK turns a License into a banner plus token lines.
''' LoadLicenseFromPAK scans such lines back into the License and then calls IsValid, which rebuilds
''' the checksum with CalculateChecksum and compares it with the stored one. All dates use the
''' invariant dd-MMM-yyyy form in upper case, with "None" for a missing optional date, and a Users
''' count of 0 means unlimited. The Format number decides which extra fields are written, read and
''' hashed.
''' </summary>
Friend Module LicenseExtensionMethods

    ''' <summary>
    ''' Writing, reading and the checksum all share these tokens, so changing any of them changes
    ''' saved PAKs and every computed checksum.
    ''' </summary>
    Private Const TOKEN_CREATED As String = "#Created:"
    Private Const TOKEN_ISSUER As String = "#Issued by:"
    ''' <summary>
    ''' CalculateChecksum always uses this spelling, and SaveLicenseAsPAK writes it below Format 2.
    ''' LoadLicenseFromPAK matches only TOKEN_LICENSED_TO.
    ''' </summary>
    Private Const TOKEN_LICENCED_TO As String = "#Licenced to:"
    Private Const TOKEN_LICENSED_TO As String = "#Licensed to:"
    Private Const TOKEN_OPTIONS As String = "#Options:"
    Private Const TOKEN_PRODUCT As String = "#Product:"
    Private Const TOKEN_TERMINATION As String = "#Termination:"
    Private Const TOKEN_TYPE As String = "#Type:"
    Private Const TOKEN_VALUE As String = "#Value:"
    Private Const TOKEN_CHECKSUM As String = "#Checksum:"
    Private Const TOKEN_FORMAT As String = "#Format:"
    Private Const TOKEN_MAINTENANCE As String = "#Maintenance expiry:"
    Private Const TOKEN_USERS As String = "#Users:"

    <Extension>
    Public Function ToVMSDate([date] As DateTime?) As String
        ' Nothing becomes "None", which ParseLicenseOptionalDate reads back as Nothing. The
        ' invariant culture keeps English month abbreviations under any current culture, and
        ' ToUpper turns a fifth of March into "05-MAR-" followed by the four-digit year.
        If [date] Is Nothing Then
            Return "None"
        End If

        Return [date].Value.ToString("dd-MMM-yyyy", DateTimeFormatInfo.InvariantInfo).ToUpper()

    End Function

    ''' <summary>
    ''' Overload for non-nullable dates such as Created. It gives the same text as the extension,
    ''' without the "None" case.
    ''' </summary>
    Private Function ToVMSDate([date] As DateTime) As String
        Return [date].ToString("dd-MMM-yyyy", DateTimeFormatInfo.InvariantInfo).ToUpper
    End Function

    <Extension>
    Public Function UsersToText(license As License) As String

        ' A stored 0 means unlimited, and LoadLicenseFromPAK maps the text "Unlimited" back to 0,
        ' so the value survives a save and load.
        If license.Users = 0 Then
            Return "Unlimited"
        End If

        Return license.Users.ToString

    End Function

    <Extension>
    Public Function CalculateChecksum(lic As License) As String
        ' The checksum input joins tokens and values with single spaces in a fixed order, so any
        ' change to order, spacing or tokens changes the checksum of every existing licence.
        ' Checksum itself is left out of the input.
        Dim strbx As New StringBuilder

        ' From Format 2 the text starts with, for example, "#Format: 2 " before the licensee part.
        If lic.Format >= 2 Then
            strbx.Append(TOKEN_FORMAT)
            strbx.Append(" "c)
            strbx.Append(lic.Format.ToString)
            strbx.Append(" "c)
        End If


        strbx.Append(TOKEN_LICENCED_TO)
        strbx.Append(" "c)
        strbx.Append(lic.LicensedTo)

        strbx.Append(" "c)
        strbx.Append(TOKEN_ISSUER)
        strbx.Append(" "c)
        strbx.Append(lic.IssuedBy)

        strbx.Append(" "c)
        strbx.Append(TOKEN_OPTIONS)
        strbx.Append(" "c)
        strbx.Append(lic.Options)

        strbx.Append(" "c)
        strbx.Append(TOKEN_PRODUCT)
        strbx.Append(" "c)
        strbx.Append(lic.Product)

        strbx.Append(" "c)
        strbx.Append(TOKEN_TERMINATION)
        strbx.Append(" "c)
        strbx.Append(ToVMSDate(lic.Termination))

        strbx.Append(" "c)
        strbx.Append(TOKEN_CREATED)
        strbx.Append(" "c)
        strbx.Append(ToVMSDate(lic.Created))

        strbx.Append(" "c)
        strbx.Append(TOKEN_TYPE)
        strbx.Append(" "c)
        strbx.Append(lic.Type)

        If lic.Format >= 2 Then
            ' The maintenance token follows the Type value with no space before it, and this block
            ' ends with a trailing space. At Format 2, for example, the text reads "...#Type:
            ' X#Maintenance expiry: NONE #Users: 5 " once upper-cased.
            strbx.Append(TOKEN_MAINTENANCE)
            strbx.Append(" "c)
            strbx.Append(ToVMSDate(lic.MaintTerm))

            strbx.Append(" "c)
            strbx.Append(TOKEN_USERS)
            strbx.Append(" "c)
            strbx.Append(lic.UsersToText)
            strbx.Append(" "c)
        End If

        ' Values are hashed in their Order, not in list order. Each name is left-aligned in 20
        ' columns, so "#SERIAL_NUMBER" (14 characters) gets 6 padding spaces plus the separating
        ' space.
        For Each licval As LicenseValue In lic.Values.OrderBy(Function(lv) lv.Order)
            strbx.Append(" "c)
            strbx.Append(String.Format("{0,-20} {1}", licval.Name, licval.Value))
        Next

        ' Upper-casing the whole text first means differences in letter case in any field do not
        ' change the checksum.
        Return Crypto.ComputeJalremexMD5(strbx.ToString.ToUpper)
    End Function

    ''' <summary>
    ''' Parses a raw string with LicenseValue.FromString and appends it in the same padded
    ''' name/value layout as the checksum loop. Blank or whitespace input appends nothing.
    ''' </summary>
    Private Sub addVal(sb As StringBuilder, str As String)
        If Not String.IsNullOrWhiteSpace(str) Then
            Dim lv As LicenseValue = LicenseValue.FromString(str)
            sb.Append(" "c)
            sb.Append(String.Format("{0,-20} {1}", lv.Name, lv.Value))
        End If
    End Sub


    <Extension>
    Public Function IsExpired(license As License) As String
        ' Returns a message rather than a flag, and an empty string means not expired. A missing
        ' Termination, or one of today or later, counts as running. The message uses the nullable
        ' date's default ToString, not the VMS format.
        If IsNothing(license.Termination) OrElse license.Termination >= Date.Today Then
            Return String.Empty
        Else
            Return "License terminated on " & license.Termination.ToString
        End If
    End Function

    <Extension>
    Public Function IsValid(lic As License) As String
        ' Checks run in order and the first failure's message is returned, so a tampered field
        ' shows up as a checksum error before any range check. Termination is not checked here;
        ' IsExpired does that.
        Dim strChecksum As String = lic.CalculateChecksum
        If lic.Checksum <> strChecksum Then
            Return "Checksum is not valid"
        End If

        If lic.Users < 0 Then
            Return "Users is not valid"
        End If


        If lic.Created > Date.Today Then
            Return "Created-date is not valid"
        End If

        Return String.Empty
    End Function

    <Extension>
    Public Function GetInstallationID(license As License) As String
        ' The name must match exactly and with the same case. The result is the first matching
        ' value, or an empty string when there is none.
        Dim ienumId As IEnumerable(Of String) = From lv In license.Values Where lv.Name = "#INSTALLATION_ID" Select lv.Value
        Return ienumId.DefaultIfEmpty("").FirstOrDefault
    End Function

    <Extension>
    Public Function GetSerialNumber(license As License) As String
        Dim ienumId As IEnumerable(Of String) = From lv In license.Values Where lv.Name = "#SERIAL_NUMBER" Select lv.Value
        ' Same lookup as GetInstallationID, for the "#SERIAL_NUMBER" name.
        Return ienumId.DefaultIfEmpty("").FirstOrDefault
    End Function


    <Extension>
    Public Function SaveLicenseAsPAK(license As License) As String()
        Dim ls As New List(Of String)
        Dim strFormat As String

        Dim strPossession1 As String = String.Format("    part of a {0} software license. Possession, use, duplication  ", license.IssuedBy)
        Dim strPossession2 As String = String.Format("    unlawful unless pursuant to a valid software license from {0}.", license.IssuedBy)
        Dim strTokens As String = String.Format("    {0} Product Authorization Key (PAK)", license.IssuedBy)

        ' The longest token, "#Maintenance expiry:", is 20 characters, so width 23 leaves at least
        ' three spaces before each value. Format 0 never writes that token and uses width 20.
        If license.Format < 1 Then
            strFormat = "    {0,-20}{1}"
        Else
            strFormat = "    {0,-23}{1}"
        End If

        Dim strLicType As String = String.Format(strFormat, TOKEN_TYPE, license.Type)
        Dim strLicProduct As String = String.Format(strFormat, TOKEN_PRODUCT, license.Product)
        Dim strIssuer As String = String.Format(strFormat, TOKEN_ISSUER, license.IssuedBy)
        Dim strCreated As String = String.Format(strFormat, TOKEN_CREATED, ToVMSDate(license.Created))
        Dim strTermination As String = String.Format(strFormat, TOKEN_TERMINATION, license.Termination.ToVMSDate)
        Dim strLicTo As String = String.Format(strFormat, TOKEN_LICENCED_TO, license.LicensedTo)
        Dim strOptions As String = String.Format(strFormat, TOKEN_OPTIONS, license.Options)
        Dim strChecksum As String = String.Format(strFormat, TOKEN_CHECKSUM, license.Checksum)
        Dim strFormatNr As String = String.Format(strFormat, TOKEN_FORMAT, license.Format)
        Dim strMaintTerm As String = String.Format(strFormat, TOKEN_MAINTENANCE, license.MaintTerm.ToVMSDate)
        Dim strUsers As String = String.Format(strFormat, TOKEN_USERS, license.UsersToText)

        ' From Format 2 the licensee line uses the "Licensed" spelling, the only one
        ' LoadLicenseFromPAK matches.
        If license.Format >= 2 Then
            strLicTo = String.Format(strFormat, TOKEN_LICENSED_TO, license.LicensedTo)
        End If

        ls.Add("++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++")
        ls.Add("                                                                        ")
        ls.Add(strTokens)
        ls.Add("                                                                        ")
        ls.Add("                                                                        ")
        ls.Add("    This document is non-transferable. It is supplied to the customer as")
        ls.Add(strPossession1)
        ls.Add("    or dissemination of the contents of this document is improper and   ")
        ls.Add(strPossession2)
        ls.Add("                                                                        ")
        ls.Add("    The Licensee shall maintain the contents of this document as        ")
        ls.Add("    confidential, and shall not transfer, disclose or otherwise make it ")
        ls.Add("    available to any third party.                                       ")
        ls.Add("                                                                        ")
        ls.Add("    Any copies of this Software PAK must be limited to internal use by  ")
        ls.Add("    the Licensee only.                                                  ")
        ls.Add("                                                                        ")
        ls.Add("++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++")
        ls.Add("")
        ls.Add("")


        ' The Format line is written only above 1, while the maintenance and users lines are
        ' written from Format 1. A Format 1 PAK therefore has those two lines but no Format line.
        If license.Format > 1 Then
            ls.Add(strFormatNr)
            ls.Add("")
        End If


        ls.Add(strLicType)
        ls.Add("")
        ls.Add(strLicProduct)
        ls.Add("")
        ls.Add(strIssuer)
        ls.Add("")
        ls.Add(strCreated)
        ls.Add("")
        ls.Add(strTermination)
        ls.Add("")
        If license.Format >= 1 Then
            ls.Add(strMaintTerm)
            ls.Add("")
            ls.Add(strUsers)
            ls.Add("")
        End If
        ls.Add(strLicTo)
        ls.Add("")
        ls.Add(strOptions)
        ls.Add("")

        ' Deferred query: it is run once by the loop and again by Any. Each item becomes a
        ' "#Value:" line holding "name value", which LoadLicenseFromPAK later splits at the first
        ' space.
        Dim ienumVals = From lv In license.Values.OrderBy(Function(x) x.Order) Select lv.Name & " " & lv.Value


        For Each lv As String In ienumVals
            Dim strVal As String = String.Format(strFormat, TOKEN_VALUE, lv)
            ls.Add(strVal)
        Next

        ' The blank separator comes only after at least one value line.
        If ienumVals.Any Then
            ls.Add("")
        End If

        ls.Add(strChecksum)
        ls.Add("")

        ls.Add("++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++")
        ls.Add("")

        Return ls.ToArray
    End Function


    Private Function GetTok(strLine As String, strToken As String) As String
        ' The token may appear anywhere in the line, and the rest after it is trimmed. An empty
        ' result means "not this token", so a token with a blank value falls through to later
        ' checks and leaves its field unchanged.
        Dim int1 As Integer = strLine.IndexOf(strToken)
        If int1 >= 0 Then
            Return strLine.Substring(int1 + strToken.Length).Trim
        End If

        Return String.Empty
    End Function

    <Extension>
    Public Function LoadLicenseFromPAK(license As License, astrLines As String()) As String
        ' Single-valued tokens are collected in one pass, and each line goes to the first token
        ' that matches in the check order below. A later line overwrites an earlier one. Text
        ' fields are set on the License at once, but format, dates and users are buffered as
        ' strings and parsed after the loop. On an early error return, the License is left partly
        ' updated.
        Dim strValidationError As String = String.Empty

        Dim strCreated = String.Empty
        Dim strFormat As String = String.Empty
        Dim strTermination = String.Empty
        Dim strMaintTerm As String = String.Empty
        Dim strUsers As String = String.Empty

        For Each strLine As String In astrLines
            If String.IsNullOrWhiteSpace(strLine) Then
                Continue For
            End If

            Dim strTok As String = GetTok(strLine, TOKEN_CHECKSUM)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.Checksum = strTok
                Continue For
            End If


            strTok = GetTok(strLine, TOKEN_ISSUER)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.IssuedBy = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_TYPE)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.Type = strTok
                Continue For
            End If


            strTok = GetTok(strLine, TOKEN_PRODUCT)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.Product = strTok
                Continue For
            End If


            strTok = GetTok(strLine, TOKEN_OPTIONS)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.Options = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_LICENSED_TO)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                license.LicensedTo = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_FORMAT)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                strFormat = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_CREATED)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                strCreated = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_TERMINATION)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                strTermination = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_MAINTENANCE)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                strMaintTerm = strTok
                Continue For
            End If

            strTok = GetTok(strLine, TOKEN_USERS)
            If Not String.IsNullOrWhiteSpace(strTok) Then
                strUsers = strTok
                Continue For
            End If
        Next

        Dim intFormat As Integer

        ' A missing Format line means Format 0. If the line is present, its value must be a
        ' positive integer, so "#Format: 0" is rejected.
        If strFormat.Length = 0 Then
            license.Format = 0
        Else
            If Integer.TryParse(strFormat, intFormat) AndAlso intFormat > 0 Then
                license.Format = intFormat
            Else
                Return "Format is not valid"
            End If
        End If


        Dim dtResult As DateTime

        ' Created is required. An absent line leaves an empty string, which fails the exact-format
        ' parse.
        If ParseLicenseDate(strCreated, dtResult) Then
            license.Created = dtResult
        Else
            Return "Created-date is not valid"
        End If

        Dim dtoptResult As DateTime?

        ' The Termination line is required even when there is no end date. An absent line gives an
        ' empty string, which is not "None" and fails the parse.
        If ParseLicenseOptionalDate(strTermination, dtoptResult) Then
            license.Termination = dtoptResult
        Else
            Return "Termination-date is not valid"
        End If


        ' Below Format 2 these lines are ignored, and the License keeps whatever MaintTerm and
        ' Users it already had.
        If license.Format >= 2 Then
            If ParseLicenseOptionalDate(strMaintTerm, dtoptResult) Then
                license.MaintTerm = dtoptResult
            Else
                Return "Maintenance-Termination-date is not valid"
            End If


            Dim intResult As Integer
            If strUsers = "Unlimited" Then
                license.Users = 0

            ElseIf Integer.TryParse(strUsers, intResult) AndAlso intResult >= 0 Then
                license.Users = intResult
            Else
                Return "Users is not valid"
            End If
        End If

        ' Values are replaced, not merged. Order is taken from each line's 1-based position, so
        ' checksum order follows the PAK's line order.
        license.Values = New List(Of LicenseValue)

        Dim astrValues As String() = GetPluralToken(astrLines, TOKEN_VALUE)
        For intIdx As Integer = 0 To astrValues.Length - 1
            Dim strLine As String = astrValues(intIdx)
            ' The line is split at its first space: "#SERIAL_NUMBER ABC 12" gives the name
            ' "#SERIAL_NUMBER" and the value "ABC 12". Each value line depends on that space.
            Dim intFirstSpace As Integer = strLine.IndexOf(" "c)
            Dim strKey As String = strLine.Substring(0, intFirstSpace).Trim
            Dim strValue As String = strLine.Substring(intFirstSpace).Trim

            Dim licVal As New LicenseValue With {
                .Name = strKey,
                .Value = strValue,
                .Order = intIdx + 1
            }

            license.Values.Add(licVal)
        Next

        ' Validation runs after every field is filled in, so the checksum is rebuilt from the
        ' parsed values.
        strValidationError = license.IsValid()

        Return strValidationError
    End Function

    Private Function ParseLicenseDate(strDate As String, ByRef dtResult As DateTime) As Boolean
        ' The exact pattern with invariant month names accepts only what ToVMSDate writes, such as
        ' "05-MAR-" plus the year. The match on the month name ignores case.
        Return DateTime.TryParseExact(strDate, "dd-MMM-yyyy", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.AssumeLocal, dtResult)
    End Function

    Private Function ParseLicenseOptionalDate(strDate As String, ByRef dtResult As DateTime?) As Boolean
        ' Only the exact text "None" means no date, and it is matched with case. Any other text
        ' must parse as a date.
        If strDate = "None" Then
            dtResult = Nothing
            Return True
        End If

        Dim dt As Date = New Date
        If Not ParseLicenseDate(strDate, dt) Then
            dtResult = Nothing
            Return False
        End If

        dtResult = dt
        Return True
    End Function

    ''' <summary>
    ''' Unlike the single-token loop, this collects every line that contains the token, in input
    ''' order. Each result is the trimmed text after the token.
    ''' </summary>
    Private Function GetPluralToken(astrLines As String(), strToken As String) As String()
        Dim lsResult As New List(Of String)
        For Each strLine As String In astrLines
            Dim intPos As Integer = strLine.IndexOf(strToken)
            If intPos >= 0 Then
                lsResult.Add(strLine.Substring(intPos + strToken.Length).Trim)
            End If

        Next

        Return lsResult.ToArray
    End Function


End Module
