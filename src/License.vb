Imports System.ComponentModel.DataAnnotations
''' <summary>
''' Describes a product licence. Fields marked Required are checked by DataAnnotations validation,
''' while Termination, MaintTerm, Options and Values may be left empty.
''' </summary>
Public Class License
  ''' <summary>
  ''' Gets or sets the type.
  ''' </summary>
  ''' <value>The type.</value>
  <Required()> _
  Public Property Type() As String
  ''' <summary>
  ''' Gets or sets the format.
  ''' </summary>
  ''' <value>The format.</value>
  <Required()> _
  Public Property Format() As Integer
  ''' <summary>
  ''' Gets or sets the product.
  ''' </summary>
  ''' <value>The product.</value>
  <Required()> _
  Public Property Product() As String
  ''' <summary>
  ''' Gets or sets the issued by.
  ''' </summary>
  ''' <value>The issued by.</value>
  <Required()> _
  Public Property IssuedBy() As String
  ''' <summary>
  ''' Gets or sets the created.
  ''' </summary>
  ''' <value>The created.</value>
  <Required()> _
  Public Property Created() As Date
  ''' <summary>
  ''' Gets or sets the termination.
  ''' </summary>
  ''' <value>The termination.</value>
  Public Property Termination() As DateTime?
  ''' <summary>
  ''' Gets the termination as string.
  ''' </summary>
  ''' <value>The termination as string.</value>
  Public ReadOnly Property TerminationAsString() As String
    Get
      Return Me.Termination.ToVMSDate()
    End Get
  End Property
  ''' <summary>
  ''' Gets or sets the maint term.
  ''' </summary>
  ''' <value>The maint term.</value>
  Public Property MaintTerm() As DateTime?
  ''' <summary>
  ''' Gets the maint term as string.
  ''' </summary>
  ''' <value>The maint term as string.</value>
  Public ReadOnly Property MaintTermAsString() As String
    Get
      Return Me.MaintTerm.ToVMSDate()
    End Get
  End Property
  ''' <summary>
  ''' Gets or sets the users.
  ''' </summary>
  ''' <value>The users.</value>
  <Required()> _
  Public Property Users() As Integer
  ''' <summary>
  ''' Gets the users as string.
  ''' </summary>
  ''' <value>The users as string.</value>
  Public ReadOnly Property UsersAsString() As String
    Get
      Return Me.UsersToText()
    End Get
  End Property
  ''' <summary>
  ''' Gets or sets the licensed to.
  ''' </summary>
  ''' <value>The licensed to.</value>
  <Required()> _
  Public Property LicensedTo() As String
  ''' <summary>
  ''' Gets or sets the options.
  ''' </summary>
  ''' <value>The options.</value>
  Public Property Options() As String
  ''' <summary>
  ''' Gets or sets the checksum.
  ''' </summary>
  ''' <value>The checksum.</value>
  <Required()> _
  Public Property Checksum() As String
  ''' <summary>
  ''' Gets or sets the values.
  ''' </summary>
  ''' <value>The values.</value>
  Public Property Values() As IList(Of LicenseValue)

  ''' <summary>
  ''' Creates an expired trial license.
  ''' </summary>
  ''' <param name="licInfo">The lic info.</param>
  ''' <returns></returns>
  Protected Friend Shared Function CreateExpiredTrialLicense(licInfo As String) As License
    Dim dtDr As Int32
    ' Without a numeric LicRel, the maintenance term is ten years before today.
    Dim dt As Date = Date.Today.AddYears(-10)
    If Int32.TryParse(AppConfig.LicRel, dtDr) Then
      ' MaintTerm is 1 February 1998 plus (LicRel − 4) days, so LicRel "100" gives 96 days later,
      ' 8 May 1998. A value outside the Date range makes AddDays throw.
      Dim a As New Date(1998, 2, 1) : dt = a.AddDays(dtDr - 4)
    End If
    ' Termination lies ten years in the past, so the licence is expired as soon as it is created.
    Dim lic As New License() With {
          .Format = 2,
          .Type = "Base",
          .IssuedBy = "JALREMEX AG",
          .Product = "Jalremex Self-Service Password Reset",
          .LicensedTo = licInfo,
          .Options = "Trial",
          .Created = Date.Today,
          .Termination = Date.Today.AddYears(-10),
          .MaintTerm = dt,
          .Values = New List(Of LicenseValue)()
          }
    ' A new braced, upper-case GUID on every call, so two calls give different IDs and checksums.
    Dim v As New LicenseValue With {.Name = "#INSTALLATION_ID",
                         .Value = System.Guid.NewGuid().ToString("B").ToUpperInvariant
                        }
    lic.Values.Add(v)
    ' Set last, so every field and value it may read already holds its final content.
    lic.Checksum = lic.CalculateChecksum()

    Return lic
  End Function
End Class
