' Holds the fields that business-entity view models share: tax id, contact data, person and
' company names, and an address kept in one AddressInfo object. Subclasses must implement GetData
' and Update, which override members of _BaseVM, and also GetIrsForms. The flat address properties
' read and write straight through to EntityAddress, so the two views stay in step. Display
' properties such as TaxIdAndEntityName are rebuilt from the current fields on every read, and
' nothing is cached.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.LookUps
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public MustInherit Class BaseBusinessEntityVm
    Inherits _BaseVM

    ''' <summary>
    ''' Only the constructor that takes a host sets this. The parameterless constructor leaves it
    ''' Nothing, so subclasses that read it must allow for that.
    ''' </summary>
    Protected CurrMdiHostVm As MdiHostVM

    Public MustOverride Overrides Function GetData(Id As Integer) As String
    Public MustOverride Overrides Function Update() As Dictionary(Of String, String)

    Public MustOverride Function GetIrsForms() As String

    Public Sub New()

    End Sub

    Public Sub New(currentMdiHostVm As MdiHostVM)
        CurrMdiHostVm = currentMdiHostVm
    End Sub

    Public Property reload As Integer = 0
    Public Property Id As Integer
    Public Property BusinessEntityId As Integer

    Public Property BusinessEntityType As BusinessEntityType
    Public Property ContactEmail As String = String.Empty
    Public Property Fax As String = String.Empty
    Public Property ContactPerson As String = String.Empty
    Public Property checkSave As String = String.Empty

    Public Property TaxIdentificationType As TaxIdentificationType
    Public Property TaxId As String = String.Empty
    Public Property IsTaxIdSsn As Boolean

    Public Property Email As String = String.Empty

    Public Property EntityName1 As String = String.Empty
    Public Property EntityName2 As String = String.Empty
    Public Property Description As String = String.Empty

    ''' <summary>
    ''' Created up front so the delegating address properties below have an object to read and write
    ''' from the start.
    ''' </summary>
    Public Property EntityAddress As AddressInfo = New AddressInfo

    Public Property OfficeLocationCode As String = String.Empty

    Public Property Phone As PhoneNumberVM = New PhoneNumberVM

    ''' <summary>
    ''' String properties start as String.Empty rather than Nothing. The name getters below rely on
    ''' this when they read PersonNameMiddle.Length, as long as callers never assign Nothing.
    ''' </summary>
    Public Property PersonNameFirst As String = String.Empty
    Public Property PersonNameLast As String = String.Empty
    Public Property PersonNameMiddle As String = String.Empty
    Public Property PersonNameSuffix As String = String.Empty
    Public Property ParentCompany As String = String.Empty

    ''' <summary>The address parts are those of EntityAddress, which the validators and the forms read.</summary>
    Public Property AddressLine1 As String
        Get
            Return EntityAddress.AddressLine1
        End Get
        Set(value As String)
            EntityAddress.AddressLine1 = value
        End Set
    End Property
    Public Property AddressLine2 As String
        Get
            Return EntityAddress.AddressLine2
        End Get
        Set(value As String)
            EntityAddress.AddressLine2 = value
        End Set
    End Property
    Public Property City As String
        Get
            Return EntityAddress.City
        End Get
        Set(value As String)
            EntityAddress.City = value
        End Set
    End Property
    Public Property CountryCode As String
        Get
            Return EntityAddress.CountryCode
        End Get
        Set(value As String)
            EntityAddress.CountryCode = value
        End Set
    End Property
    Public Property StateOrProvince As String
        Get
            Return EntityAddress.StateOrProvince
        End Get
        Set(value As String)
            EntityAddress.StateOrProvince = value
        End Set
    End Property
    Public Property PostalCode As String
        Get
            Return EntityAddress.PostalCode
        End Get
        Set(value As String)
            EntityAddress.PostalCode = value
        End Set
    End Property


    Public ReadOnly Property AddressLines1And2 As String
        Get
            Return EntityAddress.AddressLines1and2
        End Get
    End Property

    Public ReadOnly Property CityStateZip As String
        Get
            Return EntityAddress.CityStateZip
        End Get
    End Property

    Public Property ControlId As String = String.Empty
    ''' <summary>
    ''' Starts empty. Each key is a form type and holds the form view models of that type.
    ''' </summary>
    Public Property DictOfIrsForms As Dictionary(Of IrsFormType, IEnumerable(Of BaseIrsFormVm)) = New Dictionary(Of IrsFormType, IEnumerable(Of BaseIrsFormVm))

    Public ReadOnly Property TaxIdFormatted As String
        Get
            ' IsTaxIdSsn is passed as the flag that chooses which tax-id format StringUtil
            ' applies.
            Return StringUtil.GetFormattedTaxId(TaxId, IsTaxIdSsn)
        End Get
    End Property

    ''' <summary>
    ''' The person's name as First M Last Suffix if a first name is given,
    ''' otherwise the Company Name.
    ''' </summary>
    Public ReadOnly Property CompanyNameOrLastFirstMiddle As String
        Get

            If PersonNameFirst IsNot Nothing AndAlso PersonNameFirst.Trim.Length > 0 Then
                ' The middle name shrinks to its first letter, and blank parts keep their
                ' separating spaces. Ana, Beth, Cruz, Jr gives "Ana B Cruz Jr", while an empty
                ' middle gives "Ana  Cruz Jr". A first name of only spaces counts as absent
                ' because of the Trim.
                Return String.Format("{0} {1} {2} {3}", PersonNameFirst, If(PersonNameMiddle.Length >= 1, PersonNameMiddle.Substring(0, 1), String.Empty), PersonNameLast, PersonNameSuffix)
            ElseIf EntityName2 IsNot Nothing AndAlso EntityName2.Trim.Length > 0 Then
                ' The company name is read from EntityName2, not EntityName1. If both the first
                ' name and EntityName2 are blank, the result is empty.
                Return String.Format("{0}", EntityName2)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TaxIdAndEntityName As String
        Get
            ' The two labels are joined even when the name is empty, so a missing name leaves a
            ' trailing " - ".
            Return String.Format("{0} - {1}", TaxIdFormatted, CompanyNameOrLastFirstMiddle)
        End Get
    End Property

    Public ReadOnly Property AllName As String
        Get
            ' Same layout as the person branch above, but with no first-name check, so with every
            ' part empty the result is three spaces.
            Return String.Format("{0} {1} {2} {3}", PersonNameFirst, If(PersonNameMiddle.Length >= 1, PersonNameMiddle.Substring(0, 1), String.Empty), PersonNameLast, PersonNameSuffix)
        End Get
    End Property

    ''' <summary>
    ''' The Company Name if both a Company Name and a person's first name are given.
    ''' </summary>
    Public ReadOnly Property AvailableCompanyName As String
        Get
            ' When both names are filled, CompanyNameOrLastFirstMiddle shows the person's name, so
            ' this supplies the company name it drops.
            If EntityName2 IsNot Nothing AndAlso EntityName2.Trim.Length > 0 AndAlso Not (PersonNameFirst Is Nothing) AndAlso PersonNameFirst.Trim.Length > 0 Then
                Return String.Format("{0}", EntityName2)
            Else
                Return String.Empty
            End If
        End Get
    End Property

End Class
