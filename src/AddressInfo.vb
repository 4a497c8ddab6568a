''' <summary>
''' Holds a postal address as plain strings and builds display lines by joining its fields with
''' fixed separators. Both constructors first set every field except CountryName to empty text and
''' CountryCode to "US". The entity constructor then copies the entity's address fields over those
''' defaults. CountryName is set by neither constructor, so it stays Nothing until assigned.
''' </summary>
Public Class AddressInfo
    Public Property AddressLine1() As String
    Public Property AddressLine2() As String

    Public ReadOnly Property AddressLines1and2() As String
        Get
            ' The two lines are joined with one space, so an empty AddressLine2 leaves a trailing
            ' space, e.g. "12 Main St ".
            Return String.Format("{0} {1}", _
                AddressLine1, _
                AddressLine2)
        End Get
    End Property

    Public Property City() As String
    Public Property StateOrProvince() As String
    Public Property PostalCode() As String
    Public Property CountryCode() As String

    Public Property CountryName() As String

    Public ReadOnly Property CityStateZip() As String
        Get
            ' CountryCode sits between state and postal code, e.g. "Austin", "TX", "US", "78701"
            ' gives "Austin, TX, US, 78701".
            Return String.Format("{0}, {1}, {2}, {3}", _
                City, _
                StateOrProvince, _
                CountryCode, _
                PostalCode)
        End Get
    End Property

    Public ReadOnly Property CityProvincePostal() As String
        Get
            ' Same as CityStateZip but without the country code.
            Return String.Format("{0}, {1}, {2}", _
                City, _
                StateOrProvince, _
                PostalCode)
        End Get
    End Property

    Public Sub New()
        AddressLine1 = String.Empty
        AddressLine2 = String.Empty
        City = String.Empty
        StateOrProvince = String.Empty
        PostalCode = String.Empty
        CountryCode = "US"
    End Sub

    Public Sub New(ByVal be As LanraNix.TaxSoftware.Model.BusinessEntity)
        AddressLine1 = String.Empty
        AddressLine2 = String.Empty
        City = String.Empty
        StateOrProvince = String.Empty
        PostalCode = String.Empty
        CountryCode = "US"
        ' With no entity, the defaults above are kept; otherwise all six fields, CountryCode
        ' included, take the entity's values.
        If be IsNot Nothing Then
            AddressLine1 = be.AddressStreetLine1
            AddressLine2 = be.AddressStreetLine2
            City = be.AddressCity
            StateOrProvince = be.AddressStateOrProvince
            PostalCode = be.AddressPostalCode
            CountryCode = be.AddressCountryCode
        End If
    End Sub
End Class
